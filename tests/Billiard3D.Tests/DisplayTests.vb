Imports System.Drawing
Imports SlimDX.DirectInput

''' <summary>
''' The scoreboard, the bitmap text, GraphClass's buttons and the options' text and file.
''' </summary>
Public Class DisplayTests

    <Fact>
    Public Sub ScoreboardShowsNamesPowerAndTheStatsOfTheGameThenTheWinner()
        SetShot(1, 0, Up(1, 15), 255)
        Game.NamesPlayer(0) = "Ugo"
        ' Player 1 is made a CPU of level 4, and the scoreboard is expected to show it as "CPU
        ' (Livello 4)" in place of a name.
        DirectCast(GetV("TypePlayer"), Short())(1) = 1
        DirectCast(GetV("LivelloCPU"), Short())(1) = 4
        DirectCast(GetV("PuntiGiocatore"), Long())(0) = 23
        DirectCast(GetV("FalliGiocatore"), Integer())(1) = 2
        DirectCast(GetV("PowerShotGiocatore"), Long())(0) = 80
        DirectCast(GetV("ballst"), Short())(1) = 0
        Try
            Dim drawn As String() = Traced(AddressOf Game.DrawGame)
            Assert.Equal("Ugo", Text(drawn, 2, 654, 0, 512))
            Assert.Equal("CPU (Livello 4)", Text(drawn, 2, 654, 512))
            Assert.Equal("80%", Text(drawn, 2, 618))
            Assert.Equal("Punti23Falli0Partite0", Text(drawn, 2, 683, 0, 512))
            Assert.Equal("Punti0Falli2Partite0", Text(drawn, 2, 683, 512))
            ' With GiocatoreWinner still 255, nothing may sit on the banner row. In a sprite trace
            ' line, " 220 scale" can only be the y value 220, because the stub writes x, y and
            ' then scale.
            Assert.DoesNotContain(drawn, Function(l) l.Contains(" at 512 ") Or l.Contains(" 220 scale"))

            ' The banner blinks: it shows while bit 64 of the frame counter is set.
            SetV("GiocatoreWinner", 1)
            ' Set to 63 rather than 64: the assertions below expect the banner, so they rely on
            ' the draw stepping the counter to 64 before bit 64 is tested.
            SetV("CounterWin", 63)
            drawn = Traced(AddressOf Game.DrawGame)
            Assert.StartsWith("Il vincitore", Text(drawn, 5, 220))
            Assert.Equal("CPU (Livello 4)", Text(drawn, 5, 300))

            ' 10 is no player's index and is expected to draw "PARITA'". The counter is set back
            ' to 63 because the previous draw may have moved it on.
            SetV("GiocatoreWinner", 10)
            SetV("CounterWin", 63)
            Assert.Equal("PARITA'", Text(Traced(AddressOf Game.DrawGame), 5, 250))
        Finally
            DirectCast(GetV("TypePlayer"), Short())(1) = 0
            ' The other tests read these shared arrays and fields, so the CPU type and the
            ' no-winner value 255 are put back even when an assertion fails.
            SetV("GiocatoreWinner", 255)
        End Try
    End Sub

    <Fact>
    Public Sub BitmapTextDrawsEachGlyphWithTheFontMetricsAndLenStringMatchesIt()
        Prepare()
        Dim w As Byte() = DirectCast(GetV("ChrW"), Byte())
        Dim h As Byte() = DirectCast(GetV("ChrH"), Byte())
        Dim widths As Byte(,) = DirectCast(GetV("LrgC"), Byte(,))
        ' Cells are character code minus 32, with 32 cells to a row: "A" (65) gives cell 33 at row
        ' 1, column 1, and "b" (98) gives cell 66 at row 2, column 2. The source rectangle is
        ' therefore column × w(2), row × h(2), with width LrgC(cell, 2). The second glyph starts
        ' at 100 plus the first one's width.
        Dim drawn As String() = Traced(Sub() DrawString("Ab", 100, 200, 2, Color.Red))

        ' "A" is cell 33 (row 1, column 1) and "b" cell 66 (row 2, column 2), drawn side by side.
        Assert.Equal({String.Format("sprite 2.png {0} {1} {2} {1} at 100 200 scale 1 1 color FFFF0000", w(2), h(2), widths(33, 2)),
                      String.Format("sprite 2.png {0} {1} {2} {3} at {4} 200 scale 1 1 color FFFF0000", 2 * w(2), 2 * h(2), widths(66, 2), h(2), 100 + widths(33, 2))},
                     drawn)
        ' LenString sums the same per-glyph widths, so it matches the drawn advance. An empty
        ' string measures 0 for any size.
        Assert.Equal(widths(33, 2) + widths(66, 2), CInt(LenString("Ab", 2)))
        Assert.Equal(0, CInt(LenString("", 5)))
    End Sub

    <Fact>
    Public Sub GraphClassButtonsAreHoveredClickedAndCaptioned()
        Prepare()
        Dim gc As New GraphClass(s0, New SlimDX.Direct3D9.Texture(2) {}, DirectCast(GetV("SpriteText"), SlimDX.Direct3D9.Texture()))
        gc.SetChrs(Perc2 & "chrs.dat")
        gc.CreaObj(5, "OK", 2, 100, 100, 200, 40, Color.White, Color.Red, Color.Gray)
        gc.CreaObj(3, "uno due tre", 1, 400, 100, 80, 60, Color.White, Color.Red, Color.Gray)
        ' A size the font tables lack: its caption is left out, and the program goes on.
        gc.CreaObj(3, "OK", 6, 700, 100, 90, 60, Color.White, Color.Red, Color.Gray)
        ' From the assertions, GetSelect gives the hovered and the clicked button, numbered from 1
        ' in order of creation, with 0 meaning none.
        Dim onId, clickId As Short
        Dim down() As Boolean = {True, False, False}
        Dim up() As Boolean = {False, False, False}

        ' A bevelled button clicks on the release over the button the press began on.
        gc.CheckMouse(150, 120, 0, down, down)
        gc.GetSelect(onId, clickId)
        Assert.Equal({1S, 0S}, {onId, clickId})
        gc.CheckMouse(150, 120, 0, up, up)
        gc.GetSelect(onId, clickId)
        Assert.Equal({1S, 1S}, {onId, clickId})
        ' Pressed on it, released elsewhere: no click; the border is outside.
        gc.CheckMouse(150, 120, 0, down, down)
        ' x 100 is the first button's left edge. The edge counts as outside, so the release is not
        ' over the button and nothing is hovered.
        gc.CheckMouse(100, 120, 0, up, up)
        gc.GetSelect(onId, clickId)
        Assert.Equal({0S, 0S}, {onId, clickId})
        ' A release with no press before it gives no click, even over the button.
        gc.CheckMouse(150, 120, 0, up, up)
        gc.GetSelect(onId, clickId)
        Assert.Equal(0S, clickId)
        ' Another kind clicks on the press.
        gc.CheckMouse(450, 120, 0, down, down)
        gc.GetSelect(onId, clickId)
        Assert.Equal({2S, 2S}, {onId, clickId})

        ' Captions are centred; a hovered one takes the second colour; a long one is wrapped.
        Dim drawn As String() = Traced(AddressOf gc.DrawObjects)
        Dim okLine As String = drawn.First(Function(l) l.StartsWith("sprite 2.png"))
        ' The first button's centre is (100 + 200/2, 100 + 40/2) = (200, 120). The caption starts
        ' half its measured width left of 200 and 11 above 120, which is the row 109 read next.
        Assert.EndsWith(String.Format("at {0} {1} scale 1 1 color FFFFFFFF", 200 - LenString("OK", 2) \ 2, 120 - 11), okLine)
        Assert.Equal("OK", Text(drawn, 2, 109))
        ' Split on spaces, field 8 of a sprite line is the screen y ("sprite", file, four source
        ' values, "at", x, y). The distinct y values of the size-1 glyphs are the caption's
        ' wrapped rows.
        Dim rows = (From l In drawn Where l.StartsWith("sprite 1.png") Select CInt(l.Split(" "c)(8))).Distinct().ToArray()
        Assert.Equal(New String() {"uno due", "tre"}, rows.Select(Function(y) Text(drawn, 1, y).Replace("  ", " ")).ToArray())
        ' The mouse was last at (450, 120), over the second button, so its caption is drawn in the
        ' second colour, red (FFFF0000).
        Assert.Contains(drawn, Function(l) l.StartsWith("sprite 1.png") And l.EndsWith("FFFF0000"))
    End Sub

    <Fact>
    Public Sub TypingEditsANameWithShiftDigitsAndBackspace()
        Dim name As String = "ab"
        Try
            KeyboardStateNow(Key.Backspace) = True
            KeyToString(name)
            KeyboardStateNow(Key.Backspace) = False
            KeyboardStateOld(Key.LeftShift) = True
            KeyboardStateNow(Key.C) = True
            KeyToString(name)
            KeyboardStateOld(Key.LeftShift) = False
            KeyboardStateNow(Key.C) = False
            For Each k As Key In {Key.D, Key.D7, Key.NumberPad3, Key.Space, Key.F1, Key.Return}
                KeyboardStateNow(k) = True
                KeyToString(name)
                KeyboardStateNow(k) = False
            Next
            ' Traced with Caps Lock off: Backspace turns "ab" into "a"; C with LeftShift held in
            ' KeyboardStateOld adds "C"; D adds "d"; D7 and NumberPad3 add "7" and "3"; Space adds
            ' " "; F1 and Return add nothing. Caps Lock inverts only the two letters.
            Assert.Equal(If(My.Computer.Keyboard.CapsLock, "acD73 ", "aCd73 "), name)
        Finally
            ' Both key tables are shared by all tests and hold 256 entries, so they are cleared
            ' and no key stays down for the next test.
            Array.Clear(KeyboardStateNow, 0, 256)
            Array.Clear(KeyboardStateOld, 0, 256)
        End Try
    End Sub

    <Fact>
    Public Sub OptionsFileGivesBackWhatWasSavedAndADamagedOneKeepsWhatWasRead()
        Prepare()
        Dim saved As String = Perc2
        ' The options are written to a fresh temporary folder. Perc2 needs a trailing "/" because
        ' file names are appended to it directly.
        Perc2 = IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName()) & "/"
        IO.Directory.CreateDirectory(Perc2)
        Try
            Game.NamesPlayer = {"Ada", Nothing, "x", Nothing}
            SetV("TypePlayer", New Short() {0, 1})
            SetV("LivelloCPU", New Short() {0, 5})
            SetV("SelGame", 2)
            Game.SaveOptions()
            ' One-element arrays and changed values make the assertions after LoadOptions prove
            ' that every value came from the file, including the length of 4 and the Nothing
            ' entries.
            Game.NamesPlayer = {"?"}
            SetV("TypePlayer", New Short() {1, 1})
            SetV("SelGame", 0)
            Game.LoadOptions()
            Assert.Equal({"Ada", Nothing, "x", Nothing}, Game.NamesPlayer)
            Assert.Equal(New Short() {0, 1}, DirectCast(GetV("TypePlayer"), Short()))
            Assert.Equal(New Short() {0, 5}, DirectCast(GetV("LivelloCPU"), Short()))
            Assert.Equal(2, CInt(GetV("SelGame")))

            ' Cut after the names: they are taken, the rest stays as it was.
            Dim data As Byte() = IO.File.ReadAllBytes(Perc2 & "opzioni.dat")
            IO.File.WriteAllBytes(Perc2 & "opzioni.dat", data.Take(19).ToArray())
            Game.NamesPlayer = {"?"}
            ' {1, 0} differs from the saved {0, 1}, so finding it unchanged shows that the cut
            ' file left TypePlayer unread.
            SetV("TypePlayer", New Short() {1, 0})
            Game.LoadOptions()
            Assert.Equal({"Ada", Nothing, "x", Nothing}, Game.NamesPlayer)
            Assert.Equal(New Short() {1, 0}, DirectCast(GetV("TypePlayer"), Short()))

            IO.File.Delete(Perc2 & "opzioni.dat")
            ' FileNotFoundException is an IOException, which is what Form1_Shown catches on a
            ' first run with no options file.
            Assert.Throws(Of IO.FileNotFoundException)(Sub() Game.LoadOptions())
        Finally
            ' The folder is deleted and Perc2 and the shared option values are reset to empty
            ' defaults, so other tests do not see this test's data.
            IO.Directory.Delete(Perc2, True)
            Perc2 = saved
            Game.NamesPlayer = New String(3) {}
            SetV("TypePlayer", New Short(1) {})
            SetV("LivelloCPU", New Short(1) {})
            SetV("SelGame", 0)
        End Try
    End Sub

End Class
