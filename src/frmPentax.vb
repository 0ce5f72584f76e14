' Pauses the clock timer while the form lacks focus, resumes it on activation only if focus loss
' stopped it, and ends the program on close.
Partial Public Class frmPentax

    Public Sub New()
	MyBase.New()

	  'This call is required by the Windows Form Designer.
	  InitializeComponent()

    End Sub

    ''' <summary>
    ''' End halts the whole application, not just this form.
    ''' </summary>
    Private Sub frmPentax_Closed(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Closed
	End
    End Sub

    ''' <summary>
    ''' True only while a timer stopped by focus loss awaits restart, so an already idle timer stays
    ''' stopped.
    ''' </summary>
    Private FlagSuspended As Boolean = False
    Private Sub frmPentax_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.LostFocus

	If tmrClock.Enabled Then
	    FlagSuspended = True
	    tmrClock.Stop()
	End If
    End Sub

    Private Sub frmPentax_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Activated
	If FlagSuspended Then
	    FlagSuspended = False
	    tmrClock.Start()
	End If
    End Sub
End Class
