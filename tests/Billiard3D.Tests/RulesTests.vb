''' <summary>
''' NextShoot's rules for each game, from what a shot left on the table.
''' </summary>
Public Class RulesTests

    Private Shared Function Turn() As Integer
        Return CInt(GetV("TurnoGiocatore"))
    End Function

    Private Shared Function Winner() As Integer
        Return CInt(GetV("GiocatoreWinner"))
    End Function

    Private Shared Function Fouls() As Integer()
        Return DirectCast(GetV("FalliGiocatore"), Integer())
    End Function

    ''' <summary>
    ''' Points is the live array too, which lets tests seed scores before a shot.
    ''' </summary>
    Private Shared Function Points() As Long()
        Return DirectCast(GetV("PuntiGiocatore"), Long())
    End Function

    <Fact>
    Public Sub NineBallWrongFirstBallIsAFoulThatBringsTheNineBackAndPassesTheTurn()
        ' The 1 is the lowest ball up, so touching the 3 first is a foul. The potted 9 returns to
        ' x -61, the spot the rack gives the 1.
        SetShot(0, 0, Up(1, 9), 3, 9)
        Run("NextShoot")
        Assert.Equal(1, Turn())
        Assert.Equal(1, Fouls()(0))
        Assert.Equal(0, Game.b(9).InBuca)
        Assert.Equal(-61.0F, Game.b(9).x)
    End Sub

    <Fact>
    Public Sub NineBallPottedCueBallIsAFoulAndComesBackInHand()
        ' Player 1 pots the cue ball (0 in the potted list) after a legal first touch on the 1.
        SetShot(0, 1, Up(1, 9), 1, 0)
        Run("NextShoot")
        Assert.Equal(0, Turn())
        Assert.Equal(1, Fouls()(1))
        Assert.Equal(0, Game.b(0).InBuca)
        Assert.Equal({61.0F, 0.0F}, {Game.b(0).x, Game.b(0).y})
        Assert.True(CBool(GetV("PosCueBall")))
        ' Prepare runs only once and the fields are static, so PosCueBall is cleared to keep it
        ' from leaking into later tests.
        SetV("PosCueBall", False)
    End Sub

    <Fact>
    Public Sub NineBallThirdFoulInARowLoses()
        ' The 255 means no ball was touched. With two fouls already on record, this is player 0's
        ' third.
        SetShot(0, 0, Up(1, 9), 255)
        Fouls()(0) = 2
        Run("NextShoot")
        Assert.Equal(1, Winner())
    End Sub

    <Fact>
    Public Sub NineBallLegalPotKeepsTheTurnAndClearsTheFouls()
        SetShot(0, 0, Up(1, 9), 1, 4)
        Fouls()(0) = 2
        Run("NextShoot")
        Assert.Equal(0, Turn())
        Assert.Equal(0, Fouls()(0))
        ' A Winner of 255 means nobody has won yet.
        Assert.Equal(255, Winner())
        Assert.Equal(4, DirectCast(GetV("BilieImbucateGioc"), Integer(,))(0, 0))
    End Sub

    <Fact>
    Public Sub NineBallLegalHitWithoutAPotPassesTheTurn()
        SetShot(0, 0, Up(1, 9), 100)
        ' Tocco1 of 100 marks a cushion as the first contact, as the cushion test shows. Tocco2 is
        ' then the 1, so the hit is legal.
        Game.b(0).Tocco2 = 1
        Run("NextShoot")
        Assert.Equal(1, Turn())
        Assert.Equal(0, Fouls()(0))
    End Sub

    <Fact>
    Public Sub NineBallNinePottedLegallyWins()
        SetShot(0, 1, {5, 9}, 5, 9)
        Run("NextShoot")
        Assert.Equal(1, Winner())
    End Sub

    <Fact>
    Public Sub FifteenBallLegalPotScoresTheBallsNumbersAndOverSixtyWins()
        ' The points come to 50 + 3 + 12 = 65, which is over sixty, so player 0 wins and keeps the
        ' turn.
        SetShot(1, 0, Up(3, 15), 3, 3, 12)
        Points()(0) = 50
        Run("NextShoot")
        Assert.Equal(65, Points()(0))
        Assert.Equal(0, Turn())
        Assert.Equal(0, Winner())
    End Sub

    <Fact>
    Public Sub FifteenBallSixtyAllIsADraw()
        ' Player 1 pots the 14, so 46 + 14 = 60 against 60. A Winner of 10 marks the draw.
        SetShot(1, 1, {14, 15}, 14, 14)
        Points()(0) = 60
        Points()(1) = 46
        Run("NextShoot")
        Assert.Equal(10, Winner())
    End Sub

    <Fact>
    Public Sub FifteenBallFoulPutsThePottedBallsBack()
        ' The 2 is the lowest ball up, so touching the 7 first is a foul. Both potted balls come
        ' back and no points are scored.
        SetShot(1, 0, Up(2, 15), 7, 2, 7)
        Run("NextShoot")
        Assert.Equal(0L, Points()(0))
        Assert.Equal(1, Turn())
        Assert.Equal(1, Fouls()(0))
        Assert.Equal({0, 0}, {Game.b(2).InBuca, Game.b(7).InBuca})
        Assert.Equal(-61.0F, Game.b(7).x)
    End Sub

    <Fact>
    Public Sub EightBallFirstPotOnAnOpenTableGivesTheGroups()
        SetShot(2, 1, Up(1, 15), 0)
        Assert.Equal(-1, CInt(GetV("Gioc1PM")))
        ' Before this, Gioc1PM is -1, meaning the table is open.
        Run("BiliaInBuca", 3, 2)
        ' Player 1 potted the 3, so player 1 has 1 to 7 and player 0 has 9 to 15.
        Assert.Equal(1, CInt(GetV("Gioc1PM")))
        Assert.Equal(3, DirectCast(GetV("BilieImbucateGioc"), Integer(,))(1, 0))
        Run("TargetBall")
        Assert.Equal(23, DirectCast(GetV("BiliaDaColpireGioc"), Integer())(1))
    End Sub

    <Fact>
    Public Sub EightBallWrongGroupPassesTheTurn()
        ' Player 0 has 1 to 7: hitting the 12 first passes the turn, even with a pot of their own.
        SetShot(2, 0, Up(1, 15), 12, 2)
        ' These settings must come after SetShot. SetShot restarts the match and sets BallsToTarg
        ' from TargetBall on an open table.
        SetV("Gioc1PM", 0)
        SetV("BallsToTarg", 23)
        Run("NextShoot")
        Assert.Equal(1, Turn())

        ' Potting one of the opponent's balls passes it too.
        SetShot(2, 0, Up(1, 15), 2, 2, 12)
        SetV("Gioc1PM", 0)
        SetV("BallsToTarg", 23)
        Run("NextShoot")
        Assert.Equal(1, Turn())

        ' A pot from the own group keeps it.
        SetShot(2, 0, Up(1, 15), 2, 2)
        SetV("Gioc1PM", 0)
        SetV("BallsToTarg", 23)
        Run("NextShoot")
        Assert.Equal(0, Turn())
    End Sub

    <Fact>
    Public Sub EightBallEightAfterTheGroupWinsAndEarlyLoses()
        ' Only the 8, 9 and 10 are up, and the 9 and 10 are then marked down, so player 1's group
        ' is cleared before the 8.
        SetShot(2, 1, {8, 9, 10}, 8, 8)
        SetV("Gioc1PM", 0)
        SetV("BallsToTarg", 8)
        Game.b(9).InBuca = 1 : Game.b(10).InBuca = 1
        ' Player 1 has 9 to 15, all down, and pots the 8.
        Run("NextShoot")
        Assert.Equal(1, Winner())

        ' Player 0 still has balls of their own up when the 8 drops, so the match goes to player
        ' 1.
        SetShot(2, 0, Up(1, 15), 8, 8)
        SetV("Gioc1PM", 0)
        SetV("BallsToTarg", 23)
        Run("NextShoot")
        Assert.Equal(1, Winner())
    End Sub

End Class
