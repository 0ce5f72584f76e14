''' <summary>
''' Runs a falling-pentomino game on a Windows form. Main shows an intro, then loops rounds in which
''' timer ticks drop the active piece one row while key presses move, rotate or mirror it. All state
''' lives in module fields shared by the event handlers and the busy loops, which pump messages
''' through AspettaUnAttimo so that KeyPress and Tick can set TastoAttivo and timerClick. Every move
''' follows one order: change the candidate shape in PENN or the position in PezzoAttivoBx/By, then
''' call Verifica, which either restores from PENNOLD and the Box/Boy fields or erases, commits and
''' redraws. Drawing goes to an offscreen bitmap through grPic, and picScreen.Invalidate shows it.
''' </summary>
Module mainPentax
  ' Dimensioni e caratteristiche dei pezzi
  Private Const LARG As Integer = 12
  Private Const ALTE As Integer = 24
  Private Const QX As Integer = 16
  Private Const QY As Integer = 16
  Private Const OX As Integer = 100
  Private Const OY As Integer = 436
  Private Const PUNTILIMITE As Integer = 28
  Private Const PREMIOINIZIALE As Integer = 0
  Private Const PREMIOFINALE As Integer = 29
  ''' <summary>
  ''' Cell offsets for the 12 pieces, five (dx, dy) pairs each, with dy growing upward on screen.
  ''' Rotation and mirroring rewrite these entries in place, so a piece keeps its last orientation
  ''' the next time it is drawn or spawned.
  ''' </summary>
  Private PENN(,,) As Integer = _
  {{{-1, 1}, {0, 1}, {1, 1}, {-1, 0}, {-1, -1}}, _
   {{0, 0}, {-2, 0}, {-1, 0}, {1, 0}, {2, 0}}, _
   {{0, 0}, {-1, 1}, {-1, 0}, {1, 0}, {1, 1}}, _
   {{0, 0}, {-1, 1}, {-1, 0}, {0, -1}, {1, -1}}, _
   {{0, 0}, {-1, 1}, {-1, 0}, {1, 0}, {2, 0}}, _
   {{0, 0}, {-2, 0}, {-1, 0}, {0, -1}, {1, -1}}, _
   {{0, 0}, {-1, 0}, {0, 1}, {0, -1}, {1, 0}}, _
   {{0, 0}, {-1, 0}, {1, 0}, {0, -1}, {1, -1}}, _
   {{0, 0}, {-1, 0}, {0, 1}, {1, 0}, {2, 0}}, _
   {{0, 0}, {-1, -1}, {-1, 0}, {0, 1}, {1, 0}}, _
   {{0, 0}, {-1, -1}, {0, -1}, {1, -1}, {0, 1}}, _
   {{0, 0}, {-1, -1}, {-1, 0}, {1, 0}, {1, 1}}}
  ''' <summary>
  ''' Holds the last accepted shape of each piece. Verifica copies it back into PENN to undo a
  ''' rejected move, and CancellaPezzo uses it to erase the piece where it was last drawn.
  ''' </summary>
  Private PENNOLD(,,) As Integer
  ''' <summary>
  ''' Packed colors, one per piece index, which DisegnaQuad splits into three base-256 digits. Any
  ''' nonzero value stored in CASELLA marks an occupied cell.
  ''' </summary>
  Private COLPEZ() As Integer = {&H901, &HD05, &H406, &H307, &H708, _
                                 &H909, &HA02, &HB0B, &HC0C, &HD0D, &HE0E, &HF03}
  ''' <summary>
  ''' Board indexed (column, row). Columns 1..LARG and rows 1..ALTE are playable, while column 0,
  ''' column LARG + 1 and row 0 are filled as walls by PreparaPartita so that collision checks see
  ''' them as occupied.
  ''' </summary>
  Private CASELLA(LARG + 1, ALTE) As Integer
  Private FlagBasta As Boolean
  ''' <summary>
  ''' Set by Verifica when the last move was rejected; after a timer drop this means the piece has
  ''' landed.
  ''' </summary>
  Private FlagVerif As Boolean
  Private WithEvents winTimer As System.Windows.Forms.Timer
  Private WithEvents winPentax As frmPentax
  Private FlagStrong As Boolean = False
  Private FlagDebug As Boolean = False
  Private FlagBaro As Boolean = False
  ''' <summary>
  ''' Attesa is the drop delay in tenths of a second for the round, and AttesaAttiva is the delay in
  ''' use for the current piece; with Attesa 3 the timer fires every 300 ms. Punti counts cleared
  ''' rows shown to the player, and Premio counts them toward ending the round.
  ''' </summary>
  Private Punti As Integer, Attesa As Integer, AttesaAttiva As Integer, Premio As Integer
  Private TastoAttivo As Char
  ''' <summary>
  ''' Index into PENN of the falling piece, or -1 while none is in play; while it is -1, InKey
  ''' ignores keys and Main spawns a new piece.
  ''' </summary>
  Private PezzoAttivo As Integer = -1
  ''' <summary>
  ''' PezzoAttivoBx/By is the candidate origin cell; PezzoAttivoBox/Boy is the last accepted one,
  ''' used for undo and erasing.
  ''' </summary>
  Private PezzoAttivoBx As Integer
  Private PezzoAttivoBy As Integer
  Private PezzoAttivoBox As Integer
  Private PezzoAttivoBoy As Integer

  ' Dimensioni dello schermo grafico
  Private Const PXPIC As Integer = 380
  Private Const PYPIC As Integer = 48
  Private picScreen As PictureBox
  Private grPic As Graphics

  ' Gestione del timer
  Private timerClick As Boolean

  ' Gestione input
  Private FlagMossa As Boolean

  ''' <summary>
  ''' Uppercases the key so lower-case letters match the checks elsewhere, and always stores it even
  ''' when no piece is active, which is how the intro and end prompts read keys. A move runs only
  ''' with a piece in play, at most once per tick because only Main clears FlagMossa after a tick,
  ''' and never while a tick is pending. The guard also blocks a nested move when DoEvents inside
  ''' AspettaUnAttimo re-enters this handler.
  ''' </summary>
  Public Sub InKey(ByVal sender As Object, ByVal e As KeyPressEventArgs) Handles winPentax.KeyPress
    TastoAttivo = Char.ToUpper(e.KeyChar)
    If ((PezzoAttivo >= 0) And (Not FlagMossa) And (Not timerClick)) Then
      FlagMossa = True
      Call GetInput()
      Call Verifica()
      picScreen.Invalidate()
      Call AspettaUnAttimo()
    End If
  End Sub

  ''' <summary>
  ''' Only raises a flag; the drop itself runs in Main's loop, so it never overlaps a move being
  ''' processed.
  ''' </summary>
  Public Sub clickTimer(ByVal sender As Object, ByVal e As EventArgs) Handles winTimer.Tick
    timerClick = True
  End Sub

  ''' <summary>
  ''' DoEvents lets the form deliver KeyPress, Tick and paint messages to the polling loops, and the
  ''' short sleep keeps them from spinning the processor.
  ''' </summary>
  Public Sub AspettaUnAttimo()
    System.Windows.Forms.Application.DoEvents()
    System.Threading.Thread.Sleep(10)
  End Sub

  ''' <summary>
  ''' Builds the offscreen bitmap, shows the intro, then plays rounds until the player declines.
  ''' Each tick spawns a piece if none is active, moves it down one row and verifies; a rejected
  ''' drop or the quit flag locks the piece, clears full rows and frees the slot, and FlagBasta
  ''' stops the timer and ends the round.
  ''' </summary>
  <STAThread()> _
  Public Sub Main()
    winPentax = New frmPentax()
    winPentax.Show()
    Randomize()
    ' Clone gives PENNOLD its own array of the same values, so PENN can hold an unverified move
    ' while PENNOLD keeps the accepted one.
    PENNOLD = PENN.Clone()
    Attesa = 3
    Punti = 0
    picScreen = winPentax.picScreen
    winTimer = winPentax.tmrClock
    Dim gr1 As Graphics = picScreen.CreateGraphics()
    ' The bitmap is created to match the picture box's device; grPic draws on it, and assigning it
    ' as Image lets Invalidate repaint the box from it.
    Dim bmp1 As New Bitmap(picScreen.Width, picScreen.Height, gr1)
    gr1.Dispose()
    grPic = Graphics.FromImage(bmp1)
    winPentax.picScreen.Image = bmp1
    ' Parte il gioco
    Call Presentazione()
    Do
      Call PreparaPartita()
      Call Schema()
      AttesaAttiva = Attesa
      winTimer.Interval = AttesaAttiva * 100
      PezzoAttivo = -1
      winTimer.Start()
      Do
        Call AspettaUnAttimo()
        If timerClick Then
          If (PezzoAttivo = -1) Then Call ArrivaPezzo()
          ' Gravity is handled as one more move: Verifica either accepts it or restores the
          ' previous row and sets FlagVerif.
          PezzoAttivoBy = PezzoAttivoBy - 1
          Call Verifica()
          If (FlagVerif) Or (FlagBasta) Then
            Call Posiziona()
            Call Righecomplete()
            PezzoAttivo = -1
          End If
          If (FlagBasta) Then
            winTimer.Stop()
            Exit Do
          End If
          picScreen.Invalidate()
          ' Clearing both flags here re-enables InKey for the next interval.
          timerClick = False
          FlagMossa = False
        End If
      Loop
    Loop While ChiediSeContinua()
    winPentax.Close()
    grPic.Dispose()
  End Sub

  ''' <summary>
  ''' Polls until Enter (True) or Esc (False). The static TastoTemp remembers the previous key, so
  ''' typing 2 then 3 sets FlagStrong and P sets FlagDebug, each marked by a colored dot that Schema
  ''' redraws later.
  ''' </summary>
  Public Function AttendiINVIOperIniziare() As Boolean
    Static TastoTemp As Char = Chr(0)
    Do
      Call AspettaUnAttimo()
      If TastoTemp = "2"c And TastoAttivo = "3"c Then
        FlagStrong = True
        Dim brush1 As New SolidBrush(GetDOSColor(12))
        grPic.FillEllipse(brush1, 10, 10, 10, 10)
        brush1.Dispose()
        picScreen.Invalidate()
      End If

      If TastoAttivo = "P"c Then
        FlagDebug = True
        Dim brush1 As New SolidBrush(GetDOSColor(10))
        grPic.FillEllipse(brush1, 30, 10, 10, 10)
        brush1.Dispose()
        picScreen.Invalidate()
      End If

      If TastoAttivo = Chr(13) Then
        TastoAttivo = Chr(0)
        Return True
      ElseIf TastoAttivo = Chr(27) Then
        TastoAttivo = Chr(0)
        Return False
      ElseIf TastoAttivo <> Chr(0) Then
        TastoTemp = TastoAttivo
        TastoAttivo = Chr(0)
      End If
    Loop
  End Function

  ''' <summary>
  ''' Advances the caller's row by 20 pixels and returns it, so the call can be used inline as the y
  ''' argument: the first line is drawn at 0, the next at 20, then at 40.
  ''' </summary>
  Public Function AddHRow(ByRef rw As Integer) As Integer
    rw = rw + 20
    Return rw
  End Function

  ''' <summary>
  ''' Draws the instructions and a preview of all 12 pieces, then waits; Esc here closes the form
  ''' and ends the program.
  ''' </summary>
  Public Sub Presentazione()
    Dim rw As Integer = 0
    Dim font1 As New Font(FontFamily.GenericMonospace, 10)
    Dim brush1 As Brush = Brushes.White
    grPic.DrawString("         PENTAX!!!", font1, brush1, 0, rw)
    grPic.DrawString("======================================", font1, brush1, 0, AddHRow(rw))
    grPic.DrawString("PENTAX è un gioco per campioni del TETRIS,", font1, brush1, 0, AddHRow(rw))
    grPic.DrawString("le regole sono le solite solo che i pezzi", font1, brush1, 0, AddHRow(rw))
    grPic.DrawString("che cascano non sono i 5 tetramini (+ 2 ", font1, brush1, 0, AddHRow(rw))
    grPic.DrawString("simmetrici) ma i 12 pentamini che vedete a", font1, brush1, 0, AddHRow(rw))
    grPic.DrawString("lato. Siccome 12 pezzi sono già abbastanza,", font1, brush1, 0, AddHRow(rw))
    grPic.DrawString("tra i tasti di INPUT ce n'è uno che opera ", font1, brush1, 0, AddHRow(rw))
    grPic.DrawString("lo specchiamento.", font1, brush1, 0, AddHRow(rw))
    grPic.DrawString("Riuscire a completare le file è parecchio", font1, brush1, 0, AddHRow(rw))
    grPic.DrawString("più incasinato, la prima volta è già un ", font1, brush1, 0, AddHRow(rw))
    grPic.DrawString("bel risultato se completate una riga!", font1, brush1, 0, AddHRow(rw))
    grPic.DrawString("Buon divertimento!", font1, brush1, 0, AddHRow(rw))
    grPic.DrawString("========================================", font1, brush1, 0, AddHRow(rw))
    grPic.DrawString("", font1, brush1, 0, AddHRow(rw))
    grPic.DrawString("per muovere usa il tastierino numerico:", font1, brush1, 0, AddHRow(rw))
    grPic.DrawString("8 per ruotare", font1, brush1, 0, AddHRow(rw))
    grPic.DrawString("4 per spostare a sinistra", font1, brush1, 0, AddHRow(rw))
    grPic.DrawString("6 per spostare a destra", font1, brush1, 0, AddHRow(rw))
    grPic.DrawString("5 per specchiare", font1, brush1, 0, AddHRow(rw))
    grPic.DrawString("2 per la caduta veloce", font1, brush1, 0, AddHRow(rw))
    grPic.DrawString("", font1, brush1, 0, AddHRow(rw))
    grPic.DrawString("-- PREMERE INVIO PER CONTINUARE --", font1, brush1, 0, AddHRow(rw))
    grPic.DrawString("(C) Ing.Rossi & Verdi - email: autori@esempio.example", font1, brush1, 0, AddHRow(rw))
    font1.Dispose()
    Dim xm, ym As Integer
    Dim npz As Integer
    For npz = 0 To 11
      ' Lays the pieces out three per row. For npz 4, Int(4/3) is 1, so ym is 10 and xm is (4 + 1
      ' - 3) * 6 + 12 = 24; DisegnaPezzo turns these board coordinates into pixels.
      ym = 5 * (Int(npz / 3)) + 5
      xm = (npz + 1 - Int(npz / 3) * 3) * 6 + 12
      Call DisegnaPezzo(npz, xm, ym)
    Next npz
    picScreen.Invalidate()
    If Not AttendiINVIOperIniziare() Then
      winPentax.Close()
      grPic.Dispose()
      System.Windows.Forms.Application.DoEvents()
      End
    End If
  End Sub

  ''' <summary>
  ''' Picks a random piece and places its origin at column Int(13/2) = 6, row 22. It sets the old
  ''' position equal to the new one so the first Verifica has a valid place to erase.
  ''' </summary>
  Public Sub ArrivaPezzo()
    Dim i As Integer, npz As Integer, nrot As Integer
    PezzoAttivo = Int(Rnd() * 12)
    PezzoAttivoBx = Int(13 / 2)
    PezzoAttivoBy = 22
    PezzoAttivoBox = PezzoAttivoBx
    PezzoAttivoBoy = PezzoAttivoBy
    AttesaAttiva = Attesa
    winTimer.Interval = AttesaAttiva * 100
    ' Orientamento casuale di partenza
    nrot = Int(Rnd() * 4)
    For i = 1 To nrot
      ' ruota di 90 gradi
      For npz = 0 To 4
        ' A quarter turn maps (dx, dy) to (-dy, dx), so offset (1, 0) becomes (0, 1).
        PENN(PezzoAttivo, npz, 0) = -PENNOLD(PezzoAttivo, npz, 1)
        PENN(PezzoAttivo, npz, 1) = PENNOLD(PezzoAttivo, npz, 0)
      Next npz
      For npz = 0 To 4
        PENNOLD(PezzoAttivo, npz, 0) = PENN(PezzoAttivo, npz, 0)
        PENNOLD(PezzoAttivo, npz, 1) = PENN(PezzoAttivo, npz, 1)
      Next npz
    Next i
    ' Mirror index casuale (1 o 0)
    nrot = Int(Rnd() * 2)
    For i = 1 To nrot
      For npz = 0 To 4
        PENN(PezzoAttivo, npz, 0) = -PENNOLD(PezzoAttivo, npz, 0)
      Next npz
      For npz = 0 To 4
        PENNOLD(PezzoAttivo, npz, 0) = PENN(PezzoAttivo, npz, 0)
      Next npz
    Next i
  End Sub

  ''' <summary>
  ''' Each cell's x runs from OX + (Bx - 1 + dx) * QX + 1 to QX - 2 pixels further, and y is flipped
  ''' so higher rows sit higher on screen. With Bx 6 and dx 0 the cell spans x 181 to 195; with By
  ''' 22 and dy 0 it spans y 83 to 69.
  ''' </summary>
  Public Sub DisegnaPezzo(ByVal Pezzo As Integer, ByVal Bx As Integer, ByVal By As Integer)
    Dim npz As Integer
    Dim x1 As Integer, x2 As Integer
    Dim y1 As Integer, y2 As Integer
    For npz = 0 To 4
      x1 = OX + ((Bx - 1) * QX) + PENN(Pezzo, npz, 0) * QX + 1
      x2 = OX + ((Bx - 1) * QX) + PENN(Pezzo, npz, 0) * QX + QX - 1
      y1 = OY - (By * QY + PENN(Pezzo, npz, 1) * QY + 1)
      y2 = OY - (By * QY + PENN(Pezzo, npz, 1) * QY + QY - 1)
      Call DisegnaQuad(x1, y1, x2, y2, COLPEZ(Pezzo))
    Next npz
  End Sub

  ''' <summary>
  ''' Uses the same geometry as DisegnaPezzo but reads PENNOLD and draws color 0, so it clears the
  ''' cells the piece last occupied even after PENN has changed.
  ''' </summary>
  Public Sub CancellaPezzo(ByVal Pezzo As Integer, ByVal Box As Integer, ByVal Boy As Integer)
    Dim npz As Integer
    Dim x1 As Integer, x2 As Integer
    Dim y1 As Integer, y2 As Integer
    For npz = 0 To 4
      x1 = OX + ((Box - 1) * QX) + PENNOLD(Pezzo, npz, 0) * QX + 1
      x2 = OX + ((Box - 1) * QX) + PENNOLD(Pezzo, npz, 0) * QX + QX - 1
      y1 = OY - (Boy * QY + PENNOLD(Pezzo, npz, 1) * QY + 1)
      y2 = OY - (Boy * QY + PENNOLD(Pezzo, npz, 1) * QY + QY - 1)
      Call DisegnaQuad(x1, y1, x2, y2, 0)
    Next npz
  End Sub

  ''' <summary>
  ''' Reads tricol as three base-256 digits: the highest selects the border color, the middle the
  ''' outer fill and the lowest the inner fill, so &amp;H0F0102 gives border 15, outer fill 1 and
  ''' inner fill 2. Sizes come from absolute differences, so corners may be passed in either
  ''' vertical order, and the inner square is inset 2 pixels on each side.
  ''' </summary>
  Public Sub DisegnaQuad(ByVal x1 As Integer, ByVal y1 As Integer, ByVal x2 As Integer, ByVal y2 As Integer, ByVal tricol As Integer)
    Dim col1 As Integer, col2 As Integer, col3 As Integer
    col1 = tricol \ 256 \ 256
    col2 = tricol \ 256 Mod 256
    col3 = tricol Mod 256
    Dim brush1 As New SolidBrush(GetDOSColor(col2))
    Dim brush2 As New SolidBrush(GetDOSColor(col3))
    Dim pen1 As New Pen(GetDOSColor(col1))
    grPic.FillRectangle(brush1, x1, y1, Math.Abs(x2 - x1) + 1, Math.Abs(y1 - y2) + 1)
    grPic.DrawRectangle(pen1, x1, y1, Math.Abs(x2 - x1) + 1, Math.Abs(y1 - y2) + 1)
    grPic.FillRectangle(brush2, x1 + 2, y1 + 2, Math.Abs(x2 - x1) + 1 - 4, Math.Abs(y1 - y2) + 1 - 4)
    grPic.DrawRectangle(pen1, x1 + 2, y1 + 2, Math.Abs(x2 - x1) + 1 - 4, Math.Abs(y1 - y2) + 1 - 4)
    brush1.Dispose()
    brush2.Dispose()
    pen1.Dispose()
  End Sub

  Public Function GetDOSColor(ByVal b As Integer) As System.Drawing.Color
    Select Case b
      Case 0 : Return System.Drawing.Color.FromArgb(0, 0, 0)
      Case 1 : Return System.Drawing.Color.FromArgb(0, 0, 170)
      Case 2 : Return System.Drawing.Color.FromArgb(0, 170, 0)
      Case 3 : Return System.Drawing.Color.FromArgb(0, 170, 170)
      Case 4 : Return System.Drawing.Color.FromArgb(170, 0, 0)
      Case 5 : Return System.Drawing.Color.FromArgb(170, 0, 170)
      Case 6 : Return System.Drawing.Color.FromArgb(170, 85, 0)
      Case 7 : Return System.Drawing.Color.FromArgb(170, 170, 170)
      Case 8 : Return System.Drawing.Color.FromArgb(85, 85, 85)
      Case 9 : Return System.Drawing.Color.FromArgb(85, 85, 255)
      Case 10 : Return System.Drawing.Color.FromArgb(85, 255, 85)
      Case 11 : Return System.Drawing.Color.FromArgb(85, 255, 255)
      Case 12 : Return System.Drawing.Color.FromArgb(255, 85, 85)
      Case 13 : Return System.Drawing.Color.FromArgb(255, 85, 255)
      Case 14 : Return System.Drawing.Color.FromArgb(255, 255, 85)
      Case 15 : Return System.Drawing.Color.FromArgb(255, 255, 255)
    End Select
    Return Nothing
  End Function

  Public Sub PreparaPartita()
    Dim x As Integer, y As Integer
    For x = 0 To LARG + 1
      ' 240 * 4096 is &HF0000, which DisegnaQuad draws with border 15 and black fills. Because the
      ' value is nonzero, it stops Verifica and counts in Righecomplete.
      CASELLA(x, 0) = 240 * 4096
    Next x
    For y = 1 To ALTE
      For x = 1 To LARG
        CASELLA(x, y) = 0
      Next x
      CASELLA(0, y) = 240 * 4096
      CASELLA(LARG + 1, y) = 240 * 4096
    Next y
    FlagBasta = False
    ' When FlagBaro is set, score, prize count and speed all carry over unchanged into the next
    ' round.
    If Not FlagBaro Then
      ' This is tested before Punti is reset. The speed rises only when a round ends with more than
      ' PUNTILIMITE rows, as a full round of PREMIOFINALE rows does.
      If Punti > PUNTILIMITE And Attesa > 1 Then Attesa = Attesa - 1
      Punti = 0
      Premio = 0
    End If
  End Sub

  ''' <summary>
  ''' Clears the bitmap and redraws every board cell, walls included, with the same cell geometry as
  ''' DisegnaPezzo, then restores the mode dots.
  ''' </summary>
  Public Sub Schema()
    grPic.Clear(GetDOSColor(0))
    Dim x1 As Integer, x2 As Integer
    Dim y1 As Integer, y2 As Integer
    Dim x As Integer, y As Integer
    For y = 0 To ALTE
      For x = 0 To LARG + 1
        x1 = OX + ((x - 1) * QX) + 1
        x2 = OX + (x * QX) - 1
        y1 = OY - (y * QY) - 1
        y2 = OY - ((y + 1) * QY) + 1
        Call DisegnaQuad(x1, y1, x2, y2, CASELLA(x, y))
      Next x
    Next y
    If FlagDebug Then
      Dim brush1 As New SolidBrush(GetDOSColor(10))
      grPic.FillEllipse(brush1, 30, 10, 10, 10)
      brush1.Dispose()
    End If
    If FlagStrong Then
      Dim brush1 As New SolidBrush(GetDOSColor(12))
      grPic.FillEllipse(brush1, 10, 10, 10, 10)
      brush1.Dispose()
    End If
    picScreen.Invalidate()
  End Sub

  ''' <summary>
  ''' Changes only the candidate shape, the position or the timer, and Verifica decides whether the
  ''' change stands. In debug mode 8 moves the piece up, while 7 and 9 rotate it in opposite
  ''' directions. Key 2 drops fast with a 50 ms interval until ArrivaPezzo restores the delay for
  ''' the next piece, and Esc sets FlagBasta so Main locks the piece and ends the round on the next
  ''' tick.
  ''' </summary>
  Public Sub GetInput()
    Dim i As Integer
    Select Case TastoAttivo
      Case "8"c
        If FlagDebug Then
          PezzoAttivoBy = PezzoAttivoBy + 1
        Else
          ' ruota di 90 gradi
          For i = 0 To 4
            PENN(PezzoAttivo, i, 0) = -PENNOLD(PezzoAttivo, i, 1)
            PENN(PezzoAttivo, i, 1) = PENNOLD(PezzoAttivo, i, 0)
          Next i
        End If
      Case "7"c
        If FlagDebug Then
          ' ruota di 90 gradi
          For i = 0 To 4
            PENN(PezzoAttivo, i, 0) = -PENNOLD(PezzoAttivo, i, 1)
            PENN(PezzoAttivo, i, 1) = PENNOLD(PezzoAttivo, i, 0)
          Next i
        End If
      Case "9"c
        If FlagDebug Then
          ' ruota di 90 gradi nel verso opposto
          For i = 0 To 4
            PENN(PezzoAttivo, i, 1) = -PENNOLD(PezzoAttivo, i, 0)
            PENN(PezzoAttivo, i, 0) = PENNOLD(PezzoAttivo, i, 1)
          Next i
        End If
      Case "5"c
        ' mirror index
        For i = 0 To 4
          ' Mirroring negates only dx, which flips the piece left to right.
          PENN(PezzoAttivo, i, 0) = -PENNOLD(PezzoAttivo, i, 0)
        Next i
      Case "4"c
        PezzoAttivoBx = PezzoAttivoBx - 1
      Case "6"c
        PezzoAttivoBx = PezzoAttivoBx + 1
      Case "2"c
        AttesaAttiva = 0
        winTimer.Interval = 50
      Case Chr(27)
        FlagBasta = True
    End Select
    TastoAttivo = Chr(0)
  End Sub

  ''' <summary>
  ''' Each of the five cells must lie within columns 1..LARG, above row 0 and on an empty cell; for
  ''' the straight piece (dx -2..2) at column 2, one cell lands in column 0, so the move is
  ''' rejected. A rejection restores position and shape from the old fields. An acceptance erases
  ''' the old drawing before committing, because CancellaPezzo reads the old fields.
  ''' </summary>
  Public Sub Verifica()
    Dim x As Integer, y As Integer, i As Integer
    FlagVerif = False
    For i = 0 To 4
      x = PezzoAttivoBx + PENN(PezzoAttivo, i, 0)
      y = PezzoAttivoBy + PENN(PezzoAttivo, i, 1)
      If (x < 1) OrElse (x > LARG) OrElse (y < 1) Then
        FlagVerif = True
      ElseIf CASELLA(x, y) <> 0 Then
        FlagVerif = True
      End If
    Next i
    If FlagVerif Then ' imposto le coordinate precedenti come concluse
      PezzoAttivoBx = PezzoAttivoBox
      PezzoAttivoBy = PezzoAttivoBoy
      For i = 0 To 4
        PENN(PezzoAttivo, i, 0) = PENNOLD(PezzoAttivo, i, 0)
        PENN(PezzoAttivo, i, 1) = PENNOLD(PezzoAttivo, i, 1)
      Next i
    Else ' la mossa è accettata
      Call CancellaPezzo(PezzoAttivo, PezzoAttivoBox, PezzoAttivoBoy)
      PezzoAttivoBox = PezzoAttivoBx
      PezzoAttivoBoy = PezzoAttivoBy
      For i = 0 To 4
        PENNOLD(PezzoAttivo, i, 0) = PENN(PezzoAttivo, i, 0)
        PENNOLD(PezzoAttivo, i, 1) = PENN(PezzoAttivo, i, 1)
      Next i
      Call DisegnaPezzo(PezzoAttivo, PezzoAttivoBx, PezzoAttivoBy)
    End If
  End Sub

  ''' <summary>
  ''' Runs after Verifica has restored the last accepted position, so the piece is written where it
  ''' rests. A piece that locks with its origin at row 18 or higher ends the round.
  ''' </summary>
  Private Sub Posiziona()
    Dim i As Integer
    For i = 0 To 4
      CASELLA(PezzoAttivoBx + PENN(PezzoAttivo, i, 0), PezzoAttivoBy + PENN(PezzoAttivo, i, 1)) = COLPEZ(PezzoAttivo)
    Next i
    If (PezzoAttivoBy >= 18) Then FlagBasta = True
  End Sub

  ''' <summary>
  ''' Scans up from the bottom row. After a clear, y is stepped back so the same index, which now
  ''' holds the row that fell into it, is tested again; the scan stops at the first empty row or
  ''' past the top.
  ''' </summary>
  Private Sub Righecomplete()
    Dim x As Integer, y As Integer, xcont As Integer
    y = 1
    Do
      xcont = 0
      For x = 1 To LARG
        If (CASELLA(x, y) <> 0) Then xcont = xcont + 1
      Next x
      If xcont = LARG Then
        Punti = Punti + 1
        Call Cancellariga(y)
        y = y - 1
      End If
      y = y + 1
    Loop Until xcont = 0 Or y > ALTE
  End Sub

  ''' <summary>
  ''' Copies each row from riga upward one row down, redrawing each shifted cell and emptying the
  ''' one above it. It then updates the score line and ends the round when Premio reaches
  ''' PREMIOFINALE.
  ''' </summary>
  Private Sub Cancellariga(ByVal riga As Integer)
    Dim x As Integer, y As Integer, xPic1 As Integer, xPic2 As Integer, yPic1 As Integer, yPic2 As Integer
    For y = riga To 22 ' alte - 1
      For x = 1 To LARG
        CASELLA(x, y) = CASELLA(x, y + 1)
        xPic1 = OX + ((x - 1) * QX) + 1
        xPic2 = OX + ((x - 1) * QX) + QX - 1
        yPic1 = OY - (y * QY + 1)
        yPic2 = OY - (y * QY + QY - 1)
        Call DisegnaQuad(xPic1, yPic1, xPic2, yPic2, CASELLA(x, y))
        CASELLA(x, y + 1) = 0
      Next x
    Next y
    If PezzoAttivoBy >= riga Then PezzoAttivoBy = PezzoAttivoBy - 1
    Premio = Premio + 1
    Dim font1 As New Font(FontFamily.GenericMonospace, 10)
    Dim brush1 As Brush = Brushes.Black
    Dim xn As Integer = PXPIC
    Dim yn As Integer = 450
    Dim msg1 As String = "Righe completate: " & Punti.ToString
    ' The width of the black background assumes no character is wider than the font height, so the
    ' old count is covered before the new text is drawn.
    Dim r1 As Rectangle = New Rectangle(xn, yn, _
                                        (msg1.Length * font1.GetHeight), _
                                        (font1.GetHeight))
    grPic.FillRectangle(brush1, r1)
    brush1 = Brushes.White
    grPic.DrawString(msg1, font1, brush1, xn, yn)
    font1.Dispose()
    picScreen.Invalidate()
    If Premio = PREMIOFINALE Then FlagBasta = True
  End Sub

  ''' <summary>
  ''' Draws the result over the board and waits: S continues, N or Esc quits, and B sets FlagBaro
  ''' and keeps waiting. Every other key is discarded.
  ''' </summary>
  Private Function ChiediSeContinua() As Boolean
    Dim font1 As New Font(FontFamily.GenericMonospace, 10)
    Dim brush1 As Brush = Brushes.White
    Dim rw As Integer = 0
    TastoAttivo = Chr(0)
    grPic.DrawString("HAI COMPLETATO " & Punti.ToString & " RIGHE!", font1, brush1, 0, rw)
    grPic.DrawString("Vuoi giocare ancora? (Premi s o n):", font1, brush1, 0, AddHRow(rw))
    font1.Dispose()
    picScreen.Invalidate()
    Do
      Call AspettaUnAttimo()
      If TastoAttivo = "S"c Then
        TastoAttivo = Chr(0)
        Return True
      ElseIf TastoAttivo = "N"c Or TastoAttivo = Chr(27) Then
        TastoAttivo = Chr(0)
        Return False
      ElseIf TastoAttivo = "B"c Then
        FlagBaro = True
      End If
      TastoAttivo = Chr(0)
    Loop
  End Function

End Module
