''' <summary>
''' The program as a player meets it: started from its folder, driven by mouse and keys.
''' </summary>
Public Class ProgramTests

    ''' <summary>
    ''' Text joins the font-5 glyphs drawn at height 202 from left to right. The frame counts as the
    ''' menu only when that row spells this entry.
    ''' </summary>
    Private Shared Function Menu(ByVal f As String()) As Boolean
        Return Text(f, 5, 202) = "GIOCA"
    End Function

    ''' <summary>
    ''' Each ball is one mesh line in the trace. The count of these lines is the number of balls
    ''' drawn, and comparing the lines compares their positions.
    ''' </summary>
    Private Shared Function Balls(ByVal f As String()) As String()
        Return f.Where(Function(l) l.StartsWith("mesh bilia.x")).ToArray()
    End Function

    ''' <summary>
    ''' The player whose power bar the scoreboard shows.
    ''' </summary>
    Private Shared Function OnTurn(ByVal f As String()) As Integer
        ' The whole sprite line must match, rectangle, position and colour included. Any other
        ' line, even one pixel off, reads as player 0.
        Return If(f.Contains("sprite Tile00.png 0 94 345 31 at 629 614 scale 1 1 color FFFFFFFF"), 1, 0)
    End Function

    ''' <summary>
    ''' Starts the program and, from the menu, a match; returns its first frame.
    ''' </summary>
    Private Shared Function StartMatch(ByVal game As GameProcess) As String()
        game.Start()
        game.Click(512, 230)
        ' The match is on once a frame draws any ball mesh. The default 30-second wait covers the
        ' menu click and the rack.
        Return game.WaitFrame(Function(f) Balls(f).Length > 0)
    End Function

    ''' <summary>
    ''' Waits for the balls to stop after a shot: the stick gone and two frames alike.
    ''' </summary>
    Private Shared Function AtRest(ByVal game As GameProcess) As String()
        ' The lambda captures last and updates it on every frame it tests, so each frame is
        ' compared with the one just before it.
        Dim last As String() = {}
        Return game.WaitFrame(Function(f)
                                  ' The stick mesh must also be gone. Otherwise the frames of the
                                  ' cue stroke, before the ball moves, would pass as rest.
                                  Dim same As Boolean = Balls(f).SequenceEqual(last) And Not f.Any(Function(l) l.StartsWith("mesh stecca.x"))
                                  ' This is updated whether or not the frame passes, so the next
                                  ' frame is always compared with this one.
                                  last = Balls(f)
                                  Return same
                              End Function)
    End Function

    <Fact>
    Public Sub StartShowsTheTitleThenTheMenuFrameAfterFrameAndEsciEndsIt()
        ' Dispose kills the program if it still runs and deletes the copied folder, even when an
        ' assertion throws.
        Using game As New GameProcess()
            Assert.Contains(game.Start(), Function(l) l.StartsWith("sprite Titolo.png "))
            game.WaitFrame(AddressOf Menu)
            ' Frames is the number from the last "present" line read. More than 20 new frames in
            ' one second shows the menu is redrawn continuously, not only on input.
            Dim n As Integer = game.Frames
            Assert.True(game.FramesAfter(1) > n + 20)
            ' A test that is always true returns the next new frame, so the menu is still up after
            ' that second.
            Assert.True(Menu(game.WaitFrame(Function(f) True)))
            ' Ended waits up to ten seconds for the process to exit after the click on the menu's
            ' last entry.
            game.Click(512, 490)
            Assert.True(game.Ended(10))
        End Using
    End Sub

    <Fact>
    Public Sub MenuOpensTheOptionsAndStartsAMatchOfTheChosenGame()
        Using game As New GameProcess()
            game.Start()
            game.Click(512, 360)
            ' Waiting for the options title makes sure the next clicks land on that screen and not
            ' on the menu.
            game.WaitFrame(Function(f) Text(f, 2, 11) = "SELEZIONARE I NOMI E LA MODALITA' DEI GIOCATORI")
            game.Click(500, 390)
            game.Click(512, 740)
            game.WaitFrame(AddressOf Menu)
            game.Click(512, 230)
            ' Fifteen-ball: the cue ball and fifteen, with the scoreboard for points.
            Dim table As String() = game.WaitFrame(Function(f) Balls(f).Length > 0)
            ' The count is 16: the cue ball plus fifteen.
            Assert.Equal(16, Balls(table).Length)
            ' Mesh 0 is the cue ball at table position (61, 0), drawn at height 2.86.
            Assert.Contains("mesh bilia.x 0 at 61 2.86 0", table)
            ' Only glyphs with x below 512 are read, so just the left half of the scoreboard row
            ' at 683 counts.
            Assert.StartsWith("Punti", Text(table, 2, 683, 0, 512))
        End Using
    End Sub

    <Fact>
    Public Sub OptionsAreTypedSavedAndLoadedAtTheNextStart()
        Using game As New GameProcess()
            game.Start()
            game.Click(512, 360)
            ' This click selects the name field. The keys then type B, o, 2 and x, and BackSpace
            ' removes the x.
            game.Click(200, 150)
            For Each k As String In {"shift+b", "o", "2", "x", "BackSpace"}
                game.Key(k)
            Next
            ' While the field is being edited, it ends in the cursor glyph "_". The x0 of 420
            ' keeps the glyphs to the right of the field out.
            game.WaitFrame(Function(f) Text(f, 5, 126, 0, 420) = "Bo2_")
            game.Click(645, 150)
            game.Click(500, 465)
            game.Click(512, 740)
            game.WaitFrame(AddressOf Menu)
            ' The constructor skips opzioni.dat when it copies the data folders, so the file here
            ' can only have been written by this run.
            Assert.True(IO.File.Exists(IO.Path.Combine(game.Folder, "dati", "opzioni.dat")))
            game.Key("Escape")
            Assert.True(game.Ended(10))

            ' Start clears the trace and the counters but reuses the same folder, so the saved
            ' options are read back.
            game.Start()
            game.Click(512, 360)
            ' There is no trailing "_", because the field is no longer being edited after the
            ' reload.
            Dim o As String() = game.WaitFrame(Function(f) Text(f, 5, 126, 0, 420) = "Bo2")
            ' Player 1 is CPU level 2; eight-ball is the chosen game.
            Assert.Contains("sprite c.png 180 0 70 60 at 610 126 scale 1 1 color FFFFFFFF", o)
            ' The two c.png cells on row 126 differ in their source rectangle and in alpha (46
            ' against FF). That difference is how the chosen mode shows.
            Assert.Contains("sprite c.png 0 0 90 60 at 420 126 scale 1 1 color 46FFFFFF", o)
            Assert.Contains("sprite gioc.png 0 0 1024 80 at 0 426 scale 1 1 color FFB8860B", o)
        End Using
    End Sub

    <Fact>
    Public Sub HumanAimsSetsThePowerAndShoots()
        Using game As New GameProcess()
            StartMatch(game)
            game.Click(1000, 200)
            Dim aim As String = game.WaitFrame(Function(f) f.Any(Function(l) l.StartsWith("line FFFAFAFA"))).First(Function(l) l.StartsWith("line"))
            game.Key("ctrl+Left")
            game.WaitFrame(Function(f) f.Any(Function(l) l.StartsWith("line FFFAFAFA") And l <> aim))
            game.Key("shift+Right")
            ' Val reads the leading number and ignores the "%", so any power above 80 passes.
            game.WaitFrame(Function(f) Val(Text(f, 2, 618, 300, 400)) > 80)
            ' Clicking the bar at x 75 sets player 0's power to the 5% waited for next.
            game.Click(75, 630)
            Dim before As String() = Balls(game.WaitFrame(Function(f) Text(f, 2, 618, 300, 400) = "5%"))

            game.Key("space")
            game.WaitFrame(Function(f) f.Any(Function(l) l.StartsWith("mesh stecca.x")))
            Dim after As String() = AtRest(game)
            ' The first mesh line is the cue ball's. Only it may change, while every other ball
            ' must stay where it was.
            Assert.NotEqual(before(0), Balls(after)(0))
            Assert.Equal(before.Skip(1), Balls(after).Skip(1))
            ' The cue ball touched nothing: one foul, and the turn passes.
            Assert.Equal(1, OnTurn(after))
            Assert.Equal("Falli1Partite0", Text(after, 2, 683, 0, 512))
        End Using
    End Sub

    <Fact>
    Public Sub CpuShootsOnItsTurnAndPlayGoesOn()
        Using game As New GameProcess()
            game.Start()
            game.Click(512, 360)
            game.Click(535, 80)
            game.Click(512, 740)
            game.WaitFrame(AddressOf Menu)
            game.Click(512, 230)
            Dim rack As String() = Balls(game.WaitFrame(Function(f) Balls(f).Length > 0))
            game.WaitFrame(Function(f) f.Any(Function(l) l.StartsWith("mesh stecca.x")))
            ' No input is sent after the match starts, so the stick comes from the CPU. Ten meshes
            ' in positions unlike the rack show its shot moved balls.
            game.WaitFrame(Function(f) Balls(f).Length = 10 And Not Balls(f).SequenceEqual(rack))
        End Using
    End Sub

    <Fact>
    Public Sub ThreeFoulsLoseAndTheShootInputReturnsToTheMenu()
        Using game As New GameProcess()
            StartMatch(game)
            ' The aim goes to y 296, the cue ball's screen height.
            game.Click(1000, 296)
            ' Players alternate, so player 0 shoots at 0, 2 and 4. Each shot must pass the turn,
            ' and player 0's third foul ends the match.
            For shot As Integer = 0 To 4
                Dim player As Integer = shot Mod 2
                game.Click(If(player = 0, 75, 654), 630)
                ' Player 1's bar is clicked at x 654, and its percentage is read between x 900 and
                ' 1000.
                game.WaitFrame(Function(f) Text(f, 2, 618, If(player = 0, 300, 900), If(player = 0, 400, 1000)) = "5%")
                ' Player 0 shoots with space, and player 1 with a right click (button 3).
                If player = 0 Then game.Key("space") Else game.Click(1000, 296, 3)
                game.WaitFrame(Function(f) f.Any(Function(l) l.StartsWith("mesh stecca.x")))
                Assert.Equal(1 - player, OnTurn(AtRest(game)))
            Next
            game.WaitFrame(Function(f) Text(f, 5, 220).StartsWith("Il vincitore"))
            game.Key("space")
            game.WaitFrame(Function(f) f.Any(Function(l) l.StartsWith("sprite Titolo.png ")))
            game.WaitFrame(AddressOf Menu)
        End Using
    End Sub

    <Fact>
    Public Sub TShowsTheShotLineAndHoldsTheFrameUntilTAgain()
        Using game As New GameProcess()
            StartMatch(game)
            game.Key("t")
            ' The line of aim, from the cue ball to the aim point 200 units (729.5 pixels) away.
            game.WaitFrame(Function(f) f.Any(Function(l)
                                                 Dim p As String() = l.Split(" "c)
                                                 ' The start point must read exactly 734.4975,296,
                                                 ' that is 512 + 61 × 3.6475 for the cue ball at x
                                                 ' 61.
                                                 If p.Length <> 4 OrElse p(2) <> "734.4975,296" Then Return False
                                                 Dim xy As String() = p(3).Split(","c)
                                                 ' The expected length is 200 × 3.6475 = 729.5
                                                 ' pixels, with half a pixel of tolerance.
                                                 Return Math.Abs(Math.Sqrt((Val(xy(0)) - 734.4975) ^ 2 + (Val(xy(1)) - 296) ^ 2) - 729.5) < 0.5
                                             End Function))
            Dim n As Integer = game.Frames
            ' While the frame is held, no "present" lines arrive, so the count stays at n.
            Assert.Equal(n, game.FramesAfter(1))
            game.Key("t")
            Assert.True(game.FramesAfter(1) > n + 20)
        End Using
    End Sub

    <Fact>
    Public Sub F12SavesTheScreen()
        Using game As New GameProcess()
            game.Start()
            game.Key("F12")
            Dim shot As String = IO.Path.Combine(game.Folder, "ScreenShot", "Biliardo.png")
            Dim size As Drawing.Size
            ' The loop polls up to 50 times, 100 ms apart, so it waits about five seconds for the
            ' file.
            For i As Integer = 1 To 50
                Threading.Thread.Sleep(100)
                Try
                    ' Using releases the image file before Dispose deletes the folder.
                    Using img As New Drawing.Bitmap(shot)
                        size = img.Size
                    End Using
                    ' An ArgumentException from the Bitmap constructor sends the loop round again.
                    ' Any other exception fails the test.
                    Exit For
                Catch ex As ArgumentException
                End Try
            Next
            ' If the file never loads, size keeps its default of 0 by 0 and this assertion fails.
            Assert.Equal(New Drawing.Size(1024, 768), size)
        End Using
    End Sub

    <Fact>
    Public Sub EscapeEndsTheProgramAtOnce()
        Using game As New GameProcess()
            StartMatch(game)
            game.Key("Escape")
            ' Escape in the middle of a match must end the process within five seconds, with no
            ' return to the menu.
            Assert.True(game.Ended(5))
        End Using
    End Sub

End Class
