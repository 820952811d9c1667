''' <summary>
''' The rack, the physics, the aiming trace, the cue ball in hand and the CPU's shot.
''' </summary>
Public Class PlayTests

    Private Shared Function MoveBalls() As Single
        Return CSng(Run("MoveBalls"))
    End Function

    ''' <summary>
    ''' A nine-ball table with only the given balls up, all at rest, and the cue ball at (x, y).
    ''' </summary>
    Private Shared Sub Table(ByVal x As Single, ByVal y As Single, ByVal ParamArray up() As Integer)
        SetShot(0, 0, up, 255)
        Run("ResetTocchi")
        Game.b(0).x = x
        Game.b(0).y = y
        SetV("PosCueBall", False)
        SetV("IsDrawStecca", False)
    End Sub

    <Fact>
    Public Sub NewMatchRacksTheChosenGame()
        Prepare()
        For i As Integer = 0 To 21
            Game.b(i).InBuca = 0
        Next
        For kind As Integer = 0 To 2
            SetV("SelGame", kind)
            SetV("TurnoGiocatore", 1)
            Game.NuovaPartita()
            Dim last As Integer = If(kind = 0, 9, 15)
            Assert.Equal(last, CInt(GetV("NumBalls")))
            Assert.Equal(0, CInt(GetV("TurnoGiocatore")))
            Assert.Equal({61.0F, 0.0F}, {Game.b(0).x, Game.b(0).y})
            ' The 1 at the apex in nine-ball and fifteen-ball.
            If kind <> 2 Then Assert.Equal({-61.0F, 0.0F}, {Game.b(1).x, Game.b(1).y})
            ' The centre of the third row: the 9 in nine-ball, the 8 in eight-ball.
            If kind <> 1 Then Assert.Equal({-71.0F, 0.0F}, {Game.b(If(kind = 0, 9, 8)).x, Game.b(If(kind = 0, 9, 8)).y})
            ' Rows of 1, 2, 3... balls, each 5 further back.
            Dim rows = From i In Enumerable.Range(1, last) Group By x = Game.b(i).x Into Count() Order By x Descending Select Count
            Assert.Equal(If(kind = 0, {1, 2, 3, 2, 1}, {1, 2, 3, 4, 5}), rows.ToArray())
            Assert.All(Enumerable.Range(0, last + 1), Sub(i) Assert.Equal(0, Game.b(i).InBuca))
        Next
        Assert.Equal(-1, CInt(GetV("Gioc1PM")))
    End Sub

    <Fact>
    Public Sub FrictionBringsALoneBallToRest()
        Table(-60, 0)
        Game.b(0).Vx = 0.5
        Dim frames As Integer
        Do While MoveBalls() > 0
            frames += 1
        Loop
        ' 0.0009 less per substep, two substeps a frame: (0.5 - 0.02) / 0.0018 frames, about 267,
        ' over 0.5² / 0.0018 units, about 139.
        Assert.InRange(frames, 260, 275)
        Assert.InRange(Game.b(0).x, 75.0F, 82.0F)
        Assert.Equal(0.0F, Game.b(0).Vx)
        ' Along y alone, friction works against the motion and pushes it nowhere sideways.
        Table(0, -25)
        Game.b(0).Vy = 0.3
        Do While MoveBalls() > 0
        Loop
        Assert.InRange(Game.b(0).y, 20.0F, 26.0F)
        Assert.InRange(Game.b(0).x, -0.001F, 0.001F)
    End Sub

    <Fact>
    Public Sub ACushionReflectsTheBallAndIsCounted()
        Table(110, 0)
        Game.b(0).Vx = 1.5
        For i As Integer = 1 To 10
            MoveBalls()
        Next
        Assert.True(Game.b(0).Vx < 0)
        Assert.True(Game.b(0).x <= 119.14F)
        Assert.Equal(100, Game.b(0).Tocco1)
        Assert.Equal(1, Game.b(0).SpondeTot)
    End Sub

    <Fact>
    Public Sub ABallReachingAPocketIsPocketedAndSinks()
        Table(0, 0, 3)
        Game.b(3).x = -115
        Game.b(3).y = 52
        Game.b(3).Vx = -1
        Game.b(3).Vy = 1
        For i As Integer = 1 To 10
            MoveBalls()
        Next
        Assert.Equal(1, Game.b(3).InBuca)
        Assert.Equal({0.0F, 0.0F}, {Game.b(3).Vx, Game.b(3).Vy})
        For i As Integer = 1 To 20
            Run("SetZBilia", CShort(3))
        Next
        Assert.Equal({-2000.0F, -9.0F}, {Game.b(3).x, Game.b(3).z})
    End Sub

    <Fact>
    Public Sub TwoEqualBallsExchangeTheirSpeedsAlongTheLine()
        Table(0, 0, 1)
        Game.b(1).x = 5.7
        Game.b(0).Vx = 1.2
        MoveBalls()
        Assert.InRange(Game.b(0).Vx, -0.01F, 0.01F)
        Assert.InRange(Game.b(1).Vx, 1.18F, 1.2F)
        Assert.Equal(1, Game.b(0).Tocco1)
        Assert.Equal(0, Game.b(1).Tocco1)
        ' Centres on the same x: the line of centres is the y axis.
        Table(10, 0, 1)
        Game.b(1).x = 10
        Game.b(1).y = 5.7
        Game.b(0).Vy = 1.2
        MoveBalls()
        Assert.InRange(Game.b(0).Vy, -0.01F, 0.01F)
        Assert.InRange(Game.b(1).Vy, 1.18F, 1.2F)
    End Sub

    <Fact>
    Public Sub AimingTraceFollowsTheShotAndLeavesTheBallsAsTheyWere()
        DirectCast(GetV("PowerShotGiocatore"), Long())(0) = 80
        Table(61, 0, 1)
        Game.b(1).x = -61
        SetV("XPt", -20) : SetV("YPt", 0)
        Dim before As ObjectB() = DirectCast(Game.b.Clone(), ObjectB())
        Run("MakePreTiro")

        Assert.Equal(before, Game.b)
        Assert.False(CBool(GetV("PreTiro")))
        Assert.Equal(1, CInt(DirectCast(GetV("ballst"), Short())(1)))
        ' A full hit: no cut.
        Assert.InRange(CSng(GetV("CollAng2")), -0.01F, 0.01F)
        Dim lineB = DirectCast(GetV("DrawLinesB"), SlimDX.Vector2())
        Dim line1 = DirectCast(GetV("DrawLines1"), SlimDX.Vector2())
        Assert.Equal(512 + 61 * 3.6475F, lineB(0).X, 3)
        Assert.True(lineB.Length >= 2 And line1.Length >= 2)
        ' The cue ball stops where it met the 1; the 1 goes on toward the left cushion.
        Assert.InRange(lineB(1).X, 512 - 58 * 3.6475F, 512 - 55 * 3.6475F)
        Assert.Equal(512 - 61 * 3.6475F, line1(0).X, 3)
        Assert.True(line1(1).X < line1(0).X)

        ' A thin cut shows on the scoreboard with its percentage.
        SetV("YPt", 3.5)
        Run("MakePreTiro")
        Dim cut As Single = CSng(GetV("CollAng2"))
        Assert.InRange(Math.Abs(Math.Sin(cut)), 0.3, 0.99)
        Dim drawn As String() = Traced(Sub() Run("DrawTabellini"))
        Assert.Contains(drawn, Function(l) l.StartsWith("sprite BILIA1.bmp "))
        Assert.Equal(CInt((1 - Math.Abs(Math.Sin(cut))) * 100) & "%", Text(drawn, 2, 618))
    End Sub

    <Fact>
    Public Sub AimingTraceOfAMissOrAPotChangesNoScore()
        SetShot(2, 0, {3}, 255)
        Run("ResetTocchi")
        Game.b(3).x = -115 : Game.b(3).y = 50
        Game.b(0).x = -100 : Game.b(0).y = 35
        ' Aimed away from the 3: no ball is touched, and there is no line for one.
        SetV("XPt", 0) : SetV("YPt", 0)
        Run("MakePreTiro")
        Assert.Equal(0, CInt(DirectCast(GetV("ballst"), Short())(1)))
        Assert.Single(DirectCast(GetV("DrawLines1"), SlimDX.Vector2()))

        ' Aimed through the 3 into the corner pocket: the trace pots it, the game does not.
        SetV("XPt", -130) : SetV("YPt", 65)
        Run("MakePreTiro")
        Assert.Equal(3, CInt(DirectCast(GetV("ballst"), Short())(1)))
        Assert.Equal(-1, CInt(GetV("Gioc1PM")))
        Assert.Equal(0, DirectCast(GetV("BilieImbucateGioc"), Integer(,))(0, 0))
        Assert.Equal(0, Game.b(3).InBuca)
    End Sub

    <Fact>
    Public Sub CueBallInHandIsPlacedThenConfirmedThenShot()
        SetShot(0, 0, Up(1, 9), 2, 0)
        Run("NextShoot")
        Assert.True(CBool(GetV("PosCueBall")))
        Try
            KeyboardStateOld(118) = True
            Run("MovePuntatore")
            Assert.Equal(62.0F, Game.b(0).x)
            KeyboardStateOld(118) = False

            BMouseO(0) = True
            XMouse = 512 + 40 * 3.6475 : YMouse = 296
            Run("MovePuntatore")
            Assert.Equal(40.0F, Game.b(0).x, 1)
        Finally
            KeyboardStateOld(118) = False
            BMouseO(0) = False
        End Try

        Run("TiroGiocatore")
        Assert.False(CBool(GetV("PosCueBall")))
        Assert.False(CBool(GetV("IsDrawStecca")))
        Run("TiroGiocatore")
        Assert.True(CBool(GetV("IsDrawStecca")))
        Assert.NotEqual(0.0F, Game.b(0).Vx)
    End Sub

    <Fact>
    Public Sub CpuPicksAShotThatHitsItsTargetFirstAndStartsIt()
        Table(-95, 25, 1, 5)
        SetV("TiroApertura", False)
        Game.b(1).x = -112 : Game.b(1).y = 45
        Game.b(5).x = 60 : Game.b(5).y = -30
        DirectCast(GetV("LivelloCPU"), Short())(0) = 5
        Game.TiroCPU()

        Assert.True(CBool(GetV("IsDrawStecca")))
        Assert.False(CBool(GetV("IsTiroCPU")))
        Dim speed As Single = CSng(Math.Sqrt(Game.b(0).Vx ^ 2 + Game.b(0).Vy ^ 2))
        Assert.Equal(speed * 50, CSng(DirectCast(GetV("PowerShotGiocatore"), Long())(0)), 0)
        Do While MoveBalls() > 0
        Loop
        Assert.Equal(1, If(Game.b(0).Tocco1 = 100, Game.b(0).Tocco2, Game.b(0).Tocco1))
    End Sub

End Class
