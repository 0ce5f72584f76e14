''' <summary>
''' One test a job of the game, through the running program. The intro shows only once, so the
''' tests run in the order they are written, its own first.
''' </summary>
<TestCaseOrderer("Pentax.Tests.InWrittenOrder", "Pentax.Tests")>
Public Class GameTests
  Public Sub New()
    Game.Start()
  End Sub

  <Fact> Public Sub IntroTogglesLightTheirDotsAndSetTheirFlags()
    ' "3" counts only right after "2".
    Press("3"c)
    Assert.False(Field("FlagStrong"))
    Press("2"c)
    Press("3"c)
    Assert.True(Field("FlagStrong"))
    Assert.Equal(mainPentax.GetDOSColor(12).ToArgb(), Screen().GetPixel(15, 15).ToArgb())
    Press("p"c)
    Assert.True(Field("FlagDebug"))
    Assert.Equal(mainPentax.GetDOSColor(10).ToArgb(), Screen().GetPixel(35, 15).ToArgb())
    SetField("FlagStrong", False)
    SetField("FlagDebug", False)
  End Sub

  <Fact> Public Sub OpensOnTheIntro_EnterStartsARound_EscThereOrClosingEndsTheProgram()
    Assert.Equal("Pentax", Window.Text)
    Dim intro As Bitmap = Screen()
    Assert.True(HasText(intro, New Rectangle(0, 0, 300, 20)))
    ' The twelve previews, five squares each, right of the text: count the squares' centres.
    Dim squares As Integer = 0
    For column As Integer = 17 To 32
      For row As Integer = 3 To 22
        Dim centre As Color = intro.GetPixel(108 + 16 * (column - 1), 442 - 16 * row)
        If centre.A = 255 AndAlso centre.ToArgb() <> Color.Black.ToArgb() Then squares += 1
      Next
    Next
    Assert.Equal(60, squares)

    ' Esc at the intro makes it answer False, on which Presentazione ends the program.
    Dim answer As IAsyncResult = Window.BeginInvoke(New Func(Of Boolean)(AddressOf mainPentax.AttendiINVIOperIniziare))
    Press(Chr(27))
    Assert.True(answer.AsyncWaitHandle.WaitOne(10000))
    Assert.False(Window.EndInvoke(answer))
    ' Closing the window ends the program, here Pentax.exe started anew.
    Dim closed As New Child()
    Assert.True(closed.EndsOnClose())

    LeaveIntro()
    Assert.True(WaitFor(Function() Field("PezzoAttivo") >= 0))
    Assert.Equal(300, Window.tmrClock.Interval)
    Assert.False(HasText(Screen(), New Rectangle(0, 0, 300, 20)))
  End Sub

  <Fact> Public Sub ARoundDrawsTheWellAndItsPiecesFallToRestOneAfterAnother()
    NewRound()
    Dim well As Bitmap = Screen()
    Assert.Equal(Color.White.ToArgb(), well.GetPixel(85, 435).ToArgb())
    Assert.Equal(Color.White.ToArgb(), well.GetPixel(293, 51).ToArgb())
    Assert.False(HasText(well, New Rectangle(0, 0, 300, 40)))
    ' The piece came in at column 6, row 22, and the same tick moved it down one.
    Assert.InRange(Of Integer)(Field("PezzoAttivo"), 0, 11)
    Assert.Equal(6, Field("PezzoAttivoBox"))
    Assert.Equal(21, Field("PezzoAttivoBoy"))
    Tick()
    Assert.Equal(20, Field("PezzoAttivoBoy"))
    ' The first rests on the floor, the second on the first, and each time the next comes in.
    For Each cells As Integer In {5, 10}
      Press("2"c)
      Dim resting As Integer = cells
      Assert.True(WaitFor(Function() Settled() = resting AndAlso Field("PezzoAttivo") >= 0))
      Assert.Equal(21, Field("PezzoAttivoBoy"))
    Next
    Assert.Contains(Enumerable.Range(1, 12).Select(Function(x) Board()(x, 1)), Function(cell) cell <> 0)
  End Sub

  <Fact> Public Sub MovesShiftTurnMirrorAndDrop_OneATick_AndAreRefusedIntoWallsAndSettledCells()
    NewRound()
    Press("4"c)
    Assert.Equal(5, Field("PezzoAttivoBox"))
    Press("6"c)
    Assert.Equal(5, Field("PezzoAttivoBox"))
    Tick()
    Press("6"c)
    Assert.Equal(6, Field("PezzoAttivoBox"))

    Dim before As Point() = Shape()
    Tick()
    Press("8"c)
    Assert.Equal(before.Select(Function(c) New Point(-c.Y, c.X)), Shape())
    Tick()
    Press("5"c)
    Assert.Equal(before.Select(Function(c) New Point(c.Y, c.X)), Shape())

    ' With the debug keys on, 8 moves up, 7 turns and 9 turns back.
    SetField("FlagDebug", True)
    before = Shape()
    Tick()
    Dim row As Integer = Field("PezzoAttivoBoy")
    Press("8"c)
    Assert.Equal(row + 1, Field("PezzoAttivoBoy"))
    Tick()
    Press("7"c)
    Assert.Equal(before.Select(Function(c) New Point(-c.Y, c.X)), Shape())
    Tick()
    Press("9"c)
    Assert.Equal(before, Shape())
    SetField("FlagDebug", False)

    ' Left until the wall refuses, then right into a settled cell: the piece stays as it was.
    For moves As Integer = 1 To 6
      Tick()
      Press("4"c)
    Next
    Dim column As Integer = Field("PezzoAttivoBox")
    before = Shape()
    Assert.Equal(1, column + before.Min(Function(c) c.X))
    Tick()
    Dim right As Point = before.OrderBy(Function(c) c.X).Last()
    Fill(column + right.X + 1, column + right.X + 1, Field("PezzoAttivoBoy") + right.Y, Field("PezzoAttivoBoy") + right.Y)
    Press("6"c)
    Assert.Equal(column, Field("PezzoAttivoBox"))
    Assert.Equal(before, Shape())

    Tick()
    Press("2"c)
    Assert.Equal(50, Window.tmrClock.Interval)
    Assert.True(WaitFor(Function() Window.tmrClock.Interval = 60000))
  End Sub

  <Fact> Public Sub FullRowsAreRemovedAndCounted_AndTheTwentyNinthEndsTheRound()
    NewRound()
    Fill(1, 12, 1, 2)
    Fill(1, 1, 3, 3, 7)
    Press("2"c)
    Assert.True(WaitFor(Function() Field("Punti") = 2 AndAlso Field("PezzoAttivo") >= 0))
    Assert.Equal(7, Board()(1, 1))
    Assert.True(HasText(Screen(), New Rectangle(380, 450, 200, 14)))

    SetField("Premio", 28)
    Fill(1, 12, 1, 1)
    Press("2"c)
    Assert.True(WaitFor(AddressOf AtPrompt))
    Assert.Equal(3, Field("Punti"))
  End Sub

  <Fact> Public Sub ARoundEndsOnAPieceRestingHighOrOnEsc_SStartsAfresh_BCarriesTheCount_NOrEscQuits()
    ' Resting with its anchor at row 17 lets the round go on; at row 18 it ends it.
    NewRound()
    StackFor(17)
    Dim cells As Integer = Settled()
    While Settled() = cells
      Tick()
    End While
    Assert.False(Field("FlagBasta"))
    Fill(1, 12, 1, 24, 0)
    Tick()
    StackFor(18)
    cells = Settled()
    While Settled() = cells
      Tick()
    End While
    Assert.True(AtPrompt())
    Assert.True(HasText(Screen(), New Rectangle(0, 0, 300, 36)))

    SetField("Punti", 5)
    NewRound()
    Assert.Equal(0, Field("Punti"))
    Press(Chr(27))
    Tick()
    Assert.True(AtPrompt())

    ' 29 rows would otherwise speed the next round up and be reset.
    SetField("Punti", 29)
    Press("B"c)
    Press("S"c)
    Assert.True(WaitFor(Function() Window.tmrClock.Enabled))
    Assert.Equal(29, Field("Punti"))
    Assert.Equal(600, Field("Attesa"))
    SetField("FlagBaro", False)

    EndRound()
    Dim asks As MethodInfo = GetType(mainPentax).GetMethod("ChiediSeContinua", BindingFlags.NonPublic Or BindingFlags.Static)
    For Each key As Char In {"n"c, Chr(27)}
      Dim answer As IAsyncResult = Window.BeginInvoke(New Func(Of Object)(Function() asks.Invoke(Nothing, Nothing)))
      Press(key)
      Assert.True(answer.AsyncWaitHandle.WaitOne(10000))
      Assert.False(Window.EndInvoke(answer))
    Next
  End Sub

  <Fact> Public Sub ARoundEndingWithMoreThanTwentyEightRowsMakesTheNextFaster_DownToATenth()
    For Each speed As Integer() In {New Integer() {3, 29, 2}, New Integer() {3, 28, 3}, New Integer() {1, 29, 1}}
      EndRound()
      SetField("Punti", speed(1))
      NewRound(speed(0))
      Assert.Equal(speed(2), Field("Attesa"))
      Assert.Equal(speed(2) * 100, Window.tmrClock.Interval)
    Next
  End Sub

  <Fact> Public Sub LosingFocusPausesARunningClockAndActivationRestartsIt()
    NewRound()
    RaiseFormEvent("OnLostFocus")
    Assert.False(Window.tmrClock.Enabled)
    RaiseFormEvent("OnActivated")
    Assert.True(Window.tmrClock.Enabled)
    ' A clock stopped otherwise, as at the end-of-round prompt, stays stopped.
    EndRound()
    RaiseFormEvent("OnLostFocus")
    RaiseFormEvent("OnActivated")
    Assert.False(Window.tmrClock.Enabled)
  End Sub
End Class

''' <summary>
''' Orders a class's tests as they are written.
''' </summary>
Public Class InWrittenOrder
  Implements Xunit.Sdk.ITestCaseOrderer

  Public Function OrderTestCases(Of TTestCase As Xunit.Abstractions.ITestCase)(ByVal testCases As IEnumerable(Of TTestCase)) As IEnumerable(Of TTestCase) Implements Xunit.Sdk.ITestCaseOrderer.OrderTestCases
    Return testCases.OrderBy(Function(c) CType(c.TestMethod.Method, Xunit.Abstractions.IReflectionMethodInfo).MethodInfo.MetadataToken)
  End Function
End Class
