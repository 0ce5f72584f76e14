Partial Public Class frmPentax
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
	If disposing Then
	    If Not (components Is Nothing) Then
		components.Dispose()
	    End If
	End If
	MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Friend WithEvents picScreen As System.Windows.Forms.PictureBox
    Friend WithEvents tmrClock As System.Windows.Forms.Timer
    Friend WithEvents picSharry As System.Windows.Forms.PictureBox
    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(frmPentax))
        Me.picScreen = New System.Windows.Forms.PictureBox
        Me.tmrClock = New System.Windows.Forms.Timer(Me.components)
        Me.picSharry = New System.Windows.Forms.PictureBox
        Me.SuspendLayout()
        '
        'picScreen
        '
        Me.picScreen.BackColor = System.Drawing.Color.Black
        Me.picScreen.Location = New System.Drawing.Point(8, 8)
        Me.picScreen.Name = "picScreen"
        Me.picScreen.Size = New System.Drawing.Size(640, 480)
        Me.picScreen.TabIndex = 0
        Me.picScreen.TabStop = False
        '
        'picSharry
        '
        Me.picSharry.Image = CType(resources.GetObject("picSharry.Image"), System.Drawing.Image)
        Me.picSharry.Location = New System.Drawing.Point(32, 24)
        Me.picSharry.Name = "picSharry"
        Me.picSharry.Size = New System.Drawing.Size(88, 40)
        Me.picSharry.TabIndex = 1
        Me.picSharry.TabStop = False
        Me.picSharry.Visible = False
        '
        'frmPentax
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(656, 496)
        Me.Controls.Add(Me.picSharry)
        Me.Controls.Add(Me.picScreen)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.KeyPreview = True
        Me.MaximizeBox = False
        Me.Name = "frmPentax"
        Me.Text = "Pentax"
        Me.ResumeLayout(False)

    End Sub

End Class
