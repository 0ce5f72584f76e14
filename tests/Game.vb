''' <summary>
''' Runs the real mainPentax.Main once, on its own STA thread, and drives it as a player does: keys
''' go through the form's KeyPress handler and ticks through the clock's Tick handler, both on the
''' game's thread. State is read and, where a test needs a given board, set by reflection.
''' </summary>
Public Module Game
  Public Window As frmPentax
  Private AtIntro As Boolean = True

  Public Sub Start()
    Static thread As Threading.Thread
    If thread IsNot Nothing Then Return
    thread = New Threading.Thread(AddressOf mainPentax.Main)
    thread.SetApartmentState(Threading.ApartmentState.STA)
    thread.IsBackground = True
    thread.Start()
    Assert.True(WaitFor(Function() Field("grPic") IsNot Nothing, 60))
    Window = Field("_winPentax")
    ' Once grPic is set, the game thread next answers when the intro is drawn and waits for keys.
    Field("PezzoAttivo")
  End Sub

  Public Function WaitFor(ByVal condition As Func(Of Boolean), Optional ByVal seconds As Integer = 10) As Boolean
    Dim until As Date = Date.Now.AddSeconds(seconds)
    Do
      If condition() Then Return True
      Threading.Thread.Sleep(20)
    Loop While Date.Now < until
    Return condition()
  End Function

  Public Sub OnGame(ByVal action As Action)
    Window.Invoke(action)
  End Sub

  Public Function Field(ByVal name As String) As Object
    Dim info As FieldInfo = GetType(mainPentax).GetField(name, BindingFlags.NonPublic Or BindingFlags.Static)
    If Window Is Nothing Then Return info.GetValue(Nothing)
    Return Window.Invoke(New Func(Of Object)(Function() info.GetValue(Nothing)))
  End Function

  Public Sub SetField(ByVal name As String, ByVal value As Object)
    OnGame(Sub() GetType(mainPentax).GetField(name, BindingFlags.NonPublic Or BindingFlags.Static).SetValue(Nothing, value))
  End Sub

  ''' <summary>
  ''' With the clock stopped, at the intro and the end-of-round prompt, a loop reads the key: wait
  ''' until it has taken it.
  ''' </summary>
  Public Sub Press(ByVal key As Char)
    OnGame(Sub() mainPentax.InKey(Window, New KeyPressEventArgs(key)))
    If Not Window.tmrClock.Enabled Then Assert.True(WaitFor(Function() Field("TastoAttivo") = Chr(0)))
  End Sub

  Public Sub Tick()
    OnGame(Sub() mainPentax.clickTimer(Nothing, EventArgs.Empty))
    ' A tick that ends the round stops the clock and leaves its flag raised.
    Assert.True(WaitFor(Function() Not (Field("timerClick") AndAlso Window.tmrClock.Enabled)))
  End Sub

  Public Sub LeaveIntro()
    Press(Chr(13))
    AtIntro = False
  End Sub

  Public Function AtPrompt() As Boolean
    Return Field("FlagBasta") AndAlso Field("PezzoAttivo") = -1 AndAlso Not Window.tmrClock.Enabled
  End Function

  ''' <summary>
  ''' Esc, then a tick, until the end-of-round prompt shows.
  ''' </summary>
  Public Sub EndRound()
    Assert.True(WaitFor(Function()
                          If Field("PezzoAttivo") >= 0 Then Press(Chr(27))
                          Tick()
                          Return AtPrompt()
                        End Function))
  End Sub

  ''' <summary>
  ''' Starts a round from the intro, the prompt or play, and brings its first piece in with one tick.
  ''' The fall delay, in tenths of a second, is long by default so that only the test's ticks move
  ''' the piece.
  ''' </summary>
  Public Sub NewRound(Optional ByVal attesa As Integer = 600)
    SetField("Attesa", attesa)
    If AtIntro Then
      LeaveIntro()
    Else
      If Not AtPrompt() Then EndRound()
      Press("S"c)
    End If
    Assert.True(WaitFor(Function() Window.tmrClock.Enabled AndAlso Not Field("timerClick")))
    If Field("PezzoAttivo") < 0 Then Tick()
  End Sub

  Public Function Board() As Integer(,)
    Return Field("CASELLA")
  End Function

  Public Sub Fill(ByVal x1 As Integer, ByVal x2 As Integer, ByVal y1 As Integer, ByVal y2 As Integer, Optional ByVal value As Integer = 1)
    Dim cells As Integer(,) = Board()
    OnGame(Sub()
             For y As Integer = y1 To y2
               For x As Integer = x1 To x2
                 cells(x, y) = value
               Next
             Next
           End Sub)
  End Sub

  ''' <summary>
  ''' Clears the well, then fills columns 2 to 12 just so high that the falling piece, dropped
  ''' straight down, comes to rest with its anchor at the given row.
  ''' </summary>
  Public Sub StackFor(ByVal anchor As Integer)
    Fill(1, 12, 1, 24, 0)
    Fill(2, 12, 1, anchor - 1 + Shape().Min(Function(c) c.Y))
  End Sub

  Public Function Settled() As Integer
    Dim cells As Integer(,) = Board()
    Dim n As Integer = 0
    For y As Integer = 1 To 24
      For x As Integer = 1 To 12
        If cells(x, y) <> 0 Then n += 1
      Next
    Next
    Return n
  End Function

  ''' <summary>
  ''' The falling piece's last accepted shape, as offsets from its anchor.
  ''' </summary>
  Public Function Shape() As Point()
    Dim offsets As Integer(,,) = Field("PENNOLD")
    Dim p As Integer = Field("PezzoAttivo")
    Return Enumerable.Range(0, 5).Select(Function(i) New Point(offsets(p, i, 0), offsets(p, i, 1))).ToArray()
  End Function

  Public Function Screen() As Bitmap
    Return Window.Invoke(New Func(Of Object)(Function() New Bitmap(Window.picScreen.Image)))
  End Function

  ''' <summary>
  ''' Text is drawn in white, smoothed at its edges.
  ''' </summary>
  Public Function HasText(ByVal shot As Bitmap, ByVal area As Rectangle) As Boolean
    For y As Integer = area.Top To area.Bottom - 1
      For x As Integer = area.Left To area.Right - 1
        If shot.GetPixel(x, y).A > 128 AndAlso shot.GetPixel(x, y).GetBrightness() > 0.5 Then Return True
      Next
    Next
    Return False
  End Function

  Public Sub RaiseFormEvent(ByVal method As String)
    OnGame(Sub() Window.GetType().GetMethod(method, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(Window, {EventArgs.Empty}))
  End Sub
End Module

''' <summary>
''' Pentax.exe started as a child process on the same display, for a job that ends the program.
''' </summary>
Public Class Child
  Private ReadOnly Process As Process
  Private ReadOnly Window As String

  Public Sub New()
    Dim before As String() = Windows()
    ' The tests run from a shadow copy: the program is started from where it was built.
    Process = Process.Start(New ProcessStartInfo("mono", """" & New Uri(GetType(mainPentax).Assembly.CodeBase).LocalPath & """") With {.UseShellExecute = False})
    Assert.True(Game.WaitFor(Function() Windows().Except(before).Any(), 60))
    Window = Windows().Except(before).First()
  End Sub

  ''' <summary>
  ''' Sends what a window manager sends when the user closes the window, WM_DELETE_WINDOW, every
  ''' half second until the program ends, for half a minute at most; true if it ends with code 0.
  ''' </summary>
  Public Function EndsOnClose() As Boolean
    Dim display As IntPtr = XOpenDisplay(IntPtr.Zero)
    Dim message As New XClientMessageEvent With {
      .type = 33, .window = New IntPtr(CLng(Window)), .format = 32,
      .message_type = XInternAtom(display, "WM_PROTOCOLS", False),
      .data0 = XInternAtom(display, "WM_DELETE_WINDOW", False)}
    Dim ended As Boolean = Game.WaitFor(Function()
                                          XSendEvent(display, message.window, False, IntPtr.Zero, message)
                                          XFlush(display)
                                          Return Process.WaitForExit(500)
                                        End Function, 30)
    XCloseDisplay(display)
    If Not ended Then Process.Kill()
    Return ended AndAlso Process.ExitCode = 0
  End Function

  Private Shared Function Windows() As String()
    Return Xdotool("search --name ^Pentax$").Split(vbLf)
  End Function

  Private Shared Function Xdotool(ByVal arguments As String) As String
    Dim run As Process = Process.Start(New ProcessStartInfo("xdotool", arguments) With {.UseShellExecute = False, .RedirectStandardOutput = True})
    Dim output As String = run.StandardOutput.ReadToEnd().Trim()
    run.WaitForExit()
    Return output
  End Function

  <Runtime.InteropServices.StructLayout(Runtime.InteropServices.LayoutKind.Sequential, Size:=192)>
  Private Structure XClientMessageEvent
    Public type As Integer
    Public serial As IntPtr
    Public send_event As Integer
    Public display As IntPtr
    Public window As IntPtr
    Public message_type As IntPtr
    Public format As Integer
    Public data0 As IntPtr
  End Structure

  Private Declare Function XOpenDisplay Lib "libX11.so.6" (ByVal name As IntPtr) As IntPtr
  Private Declare Function XInternAtom Lib "libX11.so.6" (ByVal display As IntPtr, ByVal name As String, ByVal onlyIfExists As Boolean) As IntPtr
  Private Declare Function XSendEvent Lib "libX11.so.6" (ByVal display As IntPtr, ByVal window As IntPtr, ByVal propagate As Boolean, ByVal mask As IntPtr, ByRef message As XClientMessageEvent) As Integer
  Private Declare Function XFlush Lib "libX11.so.6" (ByVal display As IntPtr) As Integer
  Private Declare Function XCloseDisplay Lib "libX11.so.6" (ByVal display As IntPtr) As Integer
End Class
