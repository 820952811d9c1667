' Runs a two-player billiards game drawn with Direct3D 9 through SlimDX, plus an options screen
' saved to a binary file and an image browser with a crop preview. LoopGame is the frame loop: it
' reads input, lets SetMenu, SetOptions or the table logic act on TypeScreen, steps the physics in
' MoveBalls, then draws the 3D table and the 2D overlays. MoveBalls applies friction, cushions,
' jaws and pockets (SpondeGanasciBuche) and pairwise elastic collisions (ChangeVelocities) to the
' array b; once every ball is still, NextShoot applies the rules of the selected game through
' Gioco1 to Gioco4. TiroCPU plays for the computer by running the same physics on the copy SvB
' with IsTiroCPU set, retrying random shots until one passes per-game checks, and MakePreTiro does
' the same on b with PreTiro set to draw the predicted paths. All state lives in module fields,
' and the flags IsTiroCPU, PreTiro and PosCueBall change what the shared physics helpers read,
' write and record.
Imports System.IO

Partial Module Game

    '******************************************************************************************************
    'SCREEN DATA
    '******************************************************************************************************
    Private NumScreen As Short

    Public Sprite0 As SlimDX.Direct3D9.Texture
    Public Sprite1 As SlimDX.Direct3D9.Texture
    Public SpriteCursor As SlimDX.Direct3D9.Texture

    ''' <summary>
    ''' SetImage replaces SpriteI and SpriteO, and OpenFileScreen and PlayerScreen draw them.
    ''' DrawTitolo draws SpriteTitolo. SpriteGioc is the bar drawn behind the menu and option rows.
    ''' </summary>
    Public SpriteI As SlimDX.Direct3D9.Texture
    Public SpriteO As SlimDX.Direct3D9.Texture
    Public Sprites1 As SlimDX.Direct3D9.Texture
    Public SpriteBar As SlimDX.Direct3D9.Texture
    Public SpriteGioc As SlimDX.Direct3D9.Texture
    Public SpriteC As SlimDX.Direct3D9.Texture
    Public SpriteTitolo As SlimDX.Direct3D9.Texture
    ''' <summary>
    ''' Image preview geometry set by SetImage: Wi and Hi are the file's pixel size, Ki the scale
    ''' that fits it into the 564-pixel square, Xi and Yi the fitted size, and DXi and DYi the
    ''' offsets that centre it in that square.
    ''' </summary>
    Private Xi, Yi, DXi, DYi, Wi, Hi As Short
    Private Ki As Single
    Private img As System.Drawing.Bitmap


    ''' <summary>
    ''' Crop rectangle of PlayerScreen in preview pixels (Xrs, Yrs, Wrs, Hrs, starting at 80×80),
    ''' and the size of the scaled result WRd×HRd, which LoopGame sets to 200×200.
    ''' </summary>
    Private Xrs, Yrs, Wrs, Hrs, WRd, HRd As Short

    ''' <summary>
    ''' Krs is 1/Ki and maps preview pixels back to full-size image pixels. Krd is WRd/HRd, the
    ''' width-to-height ratio PlayerScreen forces on the crop while resizing.
    ''' </summary>
    Private Krs, Krd As Single

    ''' <summary>
    ''' Drag state of the crop rectangle: which drag is under way, and the mouse offset taken when
    ''' it began.
    ''' </summary>
    Private IsMoveSelRect As Boolean
    Private IsSizeSelRect As Boolean
    Private OffSetX, OffSetY As Integer

    'PROVA CPU
    Public IsCursorVisible As Boolean


    '******************************************************************************************************
    'GAME CONSTANTS
    '******************************************************************************************************
    Const TANGE As Double = 1.5707963267949 '3.14159265358979/2
    ''' <summary>
    ''' Gravity and Mu feed HandleFriction only, where the friction force is Mu * Mass * |Gravity| =
    ''' 0.009 * Mass.
    ''' </summary>
    Const Gravity As Double = -1.8
    Const Mu As Double = 0.005

    '******************************************************************************************************
    'GAME DATA
    '******************************************************************************************************
    Private DirectoriesR(0) As String
    ''' <summary>
    ''' Path components below SelectDrive, used from index 1. Index 0 is never read, so an upper
    ''' bound of 0 means the drive root.
    ''' </summary>
    Private DirectoriesP(0) As String
    ''' <summary>
    ''' Names of the image files that ListaFiles finds in the current folder.
    ''' </summary>
    Private FilesR(0) As String

    ''' <summary>
    ''' Target code of the shot in progress, copied by MakeShoot from BiliaDaColpireGioc. NextShoot
    ''' and the Gioco rules compare it with the first ball the cue ball touched. Values are a ball
    ''' number, the group codes 23, 24 and 25 in eight-ball, or 16 and 26 in the snooker branches,
    ''' as set by TargetBall.
    ''' </summary>
    Private BallsToTarg As Integer
    ''' <summary>
    ''' Refreshed from TypePlayer at the start of every frame.
    ''' </summary>
    Private TypePlayerOnTurn As Short

    ''' <summary>
    ''' Index of the menu bar under the mouse, or -1 when there is none; DrawMenu paints that label
    ''' pink.
    ''' </summary>
    Private NMOn As Short

    ''' <summary>
    ''' Hover and edit state of the options screen. NGOn, NROn and NSOn hold the row under the mouse
    ''' (-1 when none), NGModify the player whose name is being typed, and IsOnOk whether the mouse
    ''' is on the OK bar.
    ''' </summary>
    Private IsOnOk As Boolean
    Private NGOn As Short
    Private NGModify As Short
    Private NROn As Short
    Private NLOn As Short
    Private NTOn As Short
    Private NSOn As Short

    ''' <summary>
    ''' SelRounds, SelLines and SelTime are only saved and loaded here. SelNPW is set from the three
    ''' zones near the bottom of the options screen.
    ''' </summary>
    Private SelRounds As Short
    Private NRound As Short
    Private SelLines As Short
    Private SelTime As Short
    Private LinesToWin As Short
    Private RoundsToEnd As Short
    Private SelNPW As Short

    ''' <summary>
    ''' Eight-ball groups, seen from player 0's side: -1 while the table is open, 0 when player 0
    ''' owns balls 1 to 7, 1 when player 0 owns 9 to 15. Code that needs the group of the player on
    ''' turn takes Gioc1PM Xor 1 on player 1's turn.
    ''' </summary>
    Private Gioc1PM As Integer
    ''' <summary>
    ''' Snooker-branch state. IsRed is True when a red is on, IsFcolori once the reds are gone and
    ''' the colours are played in order, and NotInbuca after a tie, while the re-spotted last ball
    ''' is played off.
    ''' </summary>
    Private IsRed As Boolean
    Private IsFcolori As Boolean
    Private NotInbuca As Boolean

    'Dati Partita
    Private TurnoGiocatore As Integer
    ''' <summary>
    ''' 255 while no one has won, 0 or 1 for the winner, 10 for a draw. DrawGame blinks the result,
    ''' and the table stops taking shots while the value is below 255.
    ''' </summary>
    Private GiocatoreWinner As Integer

    Private NumeroGames As Integer

    Private FinePartita As Boolean


    Private Xmo, Ymo As Single
    Private Xm, Ym As Integer
    Private TimerSvC As Single
    ''' <summary>
    ''' Game type chosen on the options screen; 0, 1 and 2 index the three labels that DrawOptions
    ''' lists. The rule code also carries branches for 3.
    ''' </summary>
    Private SelGame As Integer
    Private MOLD As Long

    ''' <summary>
    ''' Cue position and angle used by SetPosStecca when it draws the cue.
    ''' </summary>
    Private Xst, Yst As Integer
    Private AngSt As Single
    ''' <summary>
    ''' While IsDrawStecca is True the cue stroke animates and the balls stay frozen. MakeShoot sets
    ''' it, and LoopGame clears it once DistStecca has gone below zero.
    ''' </summary>
    Private IsDrawStecca As Boolean
    ''' <summary>
    ''' DistStecca is the cue's current offset from the cue ball and IDistStecca its change per
    ''' frame. SetPosStecca adds the change and lowers it by 0.2 each frame, so the cue draws back,
    ''' comes forward, and ends the stroke when the offset turns negative.
    ''' </summary>
    Private DistStecca, IDistStecca As Single
    ''' <summary>
    ''' When False, DrawTabellini and DrawTextTab draw nothing.
    ''' </summary>
    Private DrawTabON As Boolean
    Private Suono As Boolean
    Private Pausa As Boolean

    ''' <summary>
    ''' SimShot, PreTiro and IsTiroCPU each stop BiliaInBuca from booking pots to a player. PreTiro
    ''' is on only inside MakePreTiro. IsTiroCPU makes the physics helpers read and write SvB
    ''' instead of b.
    ''' </summary>
    Private SimShot As Boolean
    Private PreTiro As Boolean
    Private IsTiroCPU As Boolean
    ''' <summary>
    ''' True from NuovaPartita until the first MakeShoot, so the computer plays a break.
    ''' </summary>
    Private TiroApertura As Boolean
    ''' <summary>
    ''' Cue ball in hand, set by NextShoot after the cue ball is potted. The arrows and the mouse
    ''' then move the cue ball, and the next shot command only clears the flag. Collisions use the
    ''' wider 3.5 radius and limits use the plain table box.
    ''' </summary>
    Private PosCueBall As Boolean
    ''' <summary>
    ''' MakeShoot sets this to 0. When the balls stop, LoopGame sets it to 1 and calls NextShoot, so
    ''' the rules run once per shot.
    ''' </summary>
    Private SeqShoot As Short
    ''' <summary>
    ''' Set by LoopGame before it starts Form1.CPUShoot. While it is set, LoopGame neither moves the
    ''' balls nor starts another computer turn.
    ''' </summary>
    Public IsCpuThinking As Boolean
    ''' <summary>
    ''' Attempt counter that TiroCPU writes at the start of each trial.
    ''' </summary>
    Public ProvaCPU As Short
    Private Inquadratura As Integer
    Private Counter2 As Short

    ''' <summary>
    ''' CounterWin runs from 0 to 127, and the winner text shows while its bit 64 is set, which is
    ''' half of each 128-frame cycle.
    ''' </summary>
    Private CounterSound As Long
    Private CounterWin As Long

    ''' <summary>
    ''' Highest ball index in play, 9 or 15, set by PrepBalls. MoveBalls, DrawBalls and the physics
    ''' loops in TiroCPU stop at this index.
    ''' </summary>
    Private NumBalls As Short

    ''' <summary>
    ''' Indices of the pair handed to ChangeVelocities: Bx1 for its first argument, Bx2 for its
    ''' second. The balls arrive ByRef without their indices, so these tell it whose touch logs to
    ''' update and whether the cue ball met ballst(1).
    ''' </summary>
    Private Bx1, Bx2 As Short
    ''' <summary>
    ''' Aim data. APt is the shot angle in table units and (XPt, YPt) a point 200 units from the cue
    ''' ball along it. VelTiroGiocatore uses only the direction from the cue ball to that point.
    ''' </summary>
    Private XPt, YPt, APt As Single
    ''' <summary>
    ''' Aim step per frame in radians; power steps are this value times 10000.
    ''' </summary>
    Private VelMov As Single
    ''' <summary>
    ''' Set to False whenever aim or power changes. LoopGame then runs MakePreTiro once and sets it
    ''' True, so the costly prediction is not redone every frame.
    ''' </summary>
    Private IsPreDir As Boolean

    ''' <summary>
    ''' CollAng stays 0 until a prediction pass records the first contact between the cue ball and
    ''' ballst(1). CollAng2 is then the angle between the cue ball's heading and the line of
    ''' centres, 0 for a full hit, and DrawTabellini turns it into a percentage.
    ''' </summary>
    Private CollAng As Single
    Private CollAng2 As Single

    '******************************************************************************************************
    'CAMERAS
    '******************************************************************************************************
    Public projection, lookAt As SlimDX.Matrix

    '******************************************************************************************************
    'MESHES MODELS
    '******************************************************************************************************
    Public quadro As SlimDX.Direct3D9.Mesh
    ''' <summary>
    ''' Meshes and textures drawn by Draw3d, DrawBalls and DrawStecca.
    ''' </summary>
    Public bilia2 As SlimDX.Direct3D9.Mesh
    Public Stecca As SlimDX.Direct3D9.Mesh
    Public PavTapp As SlimDX.Direct3D9.Mesh
    Public Tex1, Tex1a, Tex1b, Tex1c As SlimDX.Direct3D9.Texture
    Public Pavimento, SottoTav As SlimDX.Direct3D9.Texture
    Public PartP1 As SlimDX.Direct3D9.Texture

    '******************************************************************************************************
    'OBJECT GAME n 22
    '******************************************************************************************************
    Public b(26) As ObjectB
    ''' <summary>
    ''' Scratch copy of b on which TiroCPU simulates trial shots.
    ''' </summary>
    Private SvB(26) As ObjectB

    Private IdxBall(36) As Integer
    ''' <summary>
    ''' Which balls were on the table when TiroCPU started, so its checks count only the balls that
    ''' its trial shot potted.
    ''' </summary>
    Private BInGioco(26) As Boolean

    ''' <summary>
    ''' Texture for each ball index, used by DrawBalls and by the cut preview on the scoreboard.
    ''' </summary>
    Public TexBall(22) As SlimDX.Direct3D9.Texture

    Private x As Single

    ''' <summary>
    ''' Which balls were on the table when MakeShoot struck the current shot. BallsInGame(i) And
    ''' b(i).InBuca &gt; 0 therefore means ball i fell on this shot.
    ''' </summary>
    Private BallsInGame(26) As Boolean

    ''' <summary>
    ''' Per player, 0 for a human and 1 for the computer; set on the options screen.
    ''' </summary>
    Private TypePlayer(1) As Short
    'GIOCATORI
    '------------------------------------------
    Private PowerShotGiocatore(1) As Long


    '2000 = 40 * 50
    Private KPowShot As Short = 50
    ''' <summary>
    ''' Points and current break per player. NextGioc zeroes both breaks at each change of turn.
    ''' </summary>
    Private PuntiGiocatore(1), BreakGiocatore(1) As Long
    ''' <summary>
    ''' Consecutive fouls per player in games 0 and 1. A legal hit resets the count, and NextShoot
    ''' gives the game to the other player once a count passes 2.
    ''' </summary>
    Private FalliGiocatore(1) As Integer
    Private PartiteGiocatore(1) As Integer

    ''' <summary>
    ''' Computer strength from 1 to 5. TiroCPU turns it into 5, 10, 20, 50 or 100 tries per search
    ''' stage.
    ''' </summary>
    Private LivelloCPU(1) As Short

    'STATISTICHE
    Private ColorPlayer(3) As System.Drawing.Color
    ''' <summary>
    ''' LoadOptions can replace this array with one of the length stored in the file.
    ''' </summary>
    Public NamesPlayer(3) As String

    '------------------------------------------
    'Numero di bilie incamerate dai vari giocatori
    Private BilieImbucateGioc(1, 22) As Integer
    ''' <summary>
    ''' Snooker pots per player: slot 0 counts reds, and slots 1 to 6 count balls 16 to 21.
    ''' </summary>
    Private BilieImbSnookGioc(1, 6) As Integer
    ''' <summary>
    ''' Target code of each player as set by TargetBall. The player not on turn gets 0, which the
    ''' scoreboard skips.
    ''' </summary>
    Private BiliaDaColpireGioc(1) As Integer
    Private XBuca(6), YBuca(6) As Integer
    Private XGan(12), YGan(12) As Integer
    '------------------------------------------

    Private ballst(3) As Short
    Private yprova As Single
    '------------------------------------------
    Private prova As Boolean

    ''' <summary>
    ''' Predicted path of the cue ball and of the first object ball, in screen pixels, filled by
    ''' MakePreTiro. A one-element array means nothing is drawn.
    ''' </summary>
    Private DrawLinesB(0) As SlimDX.Vector2
    Private DrawLines1(0) As SlimDX.Vector2
    ''' <summary>
    ''' SaveFoto stores the JPEG byte count here.
    ''' </summary>
    Private Errm As String

    ''' <summary>
    ''' The crop captured by SaveFoto, which PlayerScreen shows under the large preview.
    ''' </summary>
    Public SpriteProva As SlimDX.Direct3D9.Texture


    ''' <summary>
    ''' Table parts and room walls drawn by Draw3d.
    ''' </summary>
    Public pmesh(5), parete(3) As SlimDX.Direct3D9.Mesh

    ''' <summary>
    ''' Sets colours and defaults, then enters LoopGame. LoopGame never returns, because the process
    ''' ends from inside it.
    ''' </summary>
    Public Sub StartGame()
        ColorPlayer(0) = Color.Red
        ColorPlayer(1) = Color.Blue
        TypeScreen = 0 ' START
        Counter2 = 768
        DrawTabON = True
        Suono = True
        ' A starting power of 80 gives a cue-ball speed of 80/50 = 1.6 table units per physics
        ' step.
        PowerShotGiocatore(0) = 80
        PowerShotGiocatore(1) = 80

        LoopGame()

    End Sub


    '******************************************************************************************************
    'RESET ALL ON NEW GAME
    '******************************************************************************************************
    Public Sub NuovaPartita()
        PartiteGiocatore(0) = 0
        PartiteGiocatore(1) = 0
        NumeroGames = 0
        FinePartita = False

        TurnoGiocatore = 0

        PuntiGiocatore(0) = 0
        PuntiGiocatore(1) = 0

        BreakGiocatore(0) = 0
        BreakGiocatore(1) = 0

        FalliGiocatore(0) = 0
        FalliGiocatore(1) = 0

        ' 255 is the no-winner value tested by DrawGame, LoopGame and DrawPreTiro.
        GiocatoreWinner = 255

        For Idx As Integer = 0 To 1
            For Ct As Integer = 0 To 22
                BilieImbucateGioc(Idx, Ct) = 0
            Next

            For Ct As Integer = 0 To 6
                BilieImbSnookGioc(Idx, Ct) = 0
            Next
        Next

        For In1 As Integer = 0 To NumBalls

            b(In1).InBuca = 0

        Next

        ' PrepBalls also sets NumBalls for the chosen game.
        If SelGame = 0 Then PrepBalls1()
        If SelGame = 1 Then PrepBalls2()
        If SelGame = 2 Then PrepBalls3()

        ' Gives the balls a random rolling state so resting balls show varied faces. ResetTocchi
        ' then stops all balls and clears their touch logs.
        RotRandBalls()
        ResetTocchi()

        TiroApertura = True

        ' Aims along the negative x direction, from the cue ball at (61, 0) toward the rack at x =
        ' -61.
        APt = Math.PI
        XPt = -20
        YPt = 0

        ' SeqShoot 1 keeps NextShoot from running before the first shot.
        SeqShoot = 1
        Inquadratura = 1
    End Sub

    Private Sub NascondiCursore()
        IsCursorVisible = False

    End Sub
    Public Sub VisualizzaCursore()

        IsCursorVisible = True

    End Sub


    ''' <summary>
    ''' Draws the blinking winner banner above the scoreboard. GiocatoreWinner 10 shows the draw
    ''' text instead of a name.
    ''' </summary>
    Public Sub DrawGame()
        Dim ll As Short
        Dim Strn As String

        If GiocatoreWinner < 255 Then

            ' Wraps at 128, so the test below holds on 64 of every 128 frames.
            CounterWin = (CounterWin + 1) And 127

            If (CounterWin And 64) = 64 Then
                If GiocatoreWinner = 10 Then
                    ' LenString's width is halved and subtracted from 512, which centres the text
                    ' on the 1024-pixel screen.
                    ll = LenString("PARITA'", 5)
                    DrawString("PARITA'", 512 - ll / 2, 250, 5, Color.White)

                Else
                    ll = LenString("Il vincitore è", 5)
                    DrawString("Il vincitore è", 512 - ll / 2, 220, 5, Color.White)

                    ' A human is shown by name, the computer by its level.
                    If TypePlayer(GiocatoreWinner) = 0 Then
                        Strn = NamesPlayer(GiocatoreWinner)
                    Else
                        Strn = "CPU (Livello " & LivelloCPU(GiocatoreWinner) & ")"
                    End If
                    ll = LenString(Strn, 5)
                    DrawString(Strn, 512 - ll / 2, 300, 5, Color.White)
                End If
            End If
        End If


        DrawTabellini()
        DrawTextTab()

    End Sub

    Public Sub DrawTitolo()
        Dim StartX As Short

        ' Counter2 is forced to -5001 and then lowered by 8 to -5009, so both tests below hold on
        ' the first call. The title therefore switches to the menu at once with the cursor shown,
        ' and StartX clamps to 0 so the picture is drawn unshifted.
        Counter2 = -5001

        Counter2 -= 8

        If Counter2 < -2000 Then
            If KeyboardStateNow(SlimDX.DirectInput.Key.Space) Or Counter2 < -5000 Then
                TypeScreen = 1
                VisualizzaCursore()
            End If
        End If
        StartX = Counter2

        If StartX < 0 Then StartX = 0

        PutText(SpriteTitolo, 30, StartX, 0, 0, 1024, 768, System.Drawing.Color.White)

    End Sub

    '******************************************************************************************************
    'DRAW MENU
    '******************************************************************************************************
    Public Sub DrawMenu()

        ' Three bars 130 pixels apart from y = 190, each 80 pixels tall. SetMenu tests the same
        ' geometry, so the two must change together. Any drawing exception ends the program
        ' through EndProg.
        Dim Mn() As String = {"GIOCA", "OPZIONI", "ESCI"}
        Dim colore() As Drawing.Color = {Color.FromArgb(20, 240, 20), Color.FromArgb(40, 180, 250), Color.FromArgb(240, 20, 20)}

        Try
            For cc As Integer = 0 To 2

                Dim yy As Short = cc * 130 + 190
                Dim colo As Drawing.Color = colore(cc)
                PutText(SpriteGioc, 180, yy, 0, 0, 312, 80, colo)
                PutText(SpriteGioc, 420, yy, 612, 0, 1024, 80, colo)

                Dim Strn As String = Mn(cc)
                Dim Lwd As Short = LenString(Strn, 5)
                Dim colx As Color = Color.White
                ' NMOn, set by SetMenu in this frame, marks the hovered bar.
                If NMOn = cc Then colx = Color.DeepPink
                DrawString(Strn, 512 - Lwd / 2, yy + 12, 5, colx)
            Next

        Catch ex As Exception
            EndProg()
        End Try
    End Sub

    ''' <summary>
    ''' Hit-tests the three menu bars and acts on a click. Play starts a new game and opens the
    ''' table, Options opens that screen, and Exit calls EndProg.
    ''' </summary>
    Public Sub SetMenu()
        Dim xx As Short = XMouse
        Dim yy As Short = YMouse
        Dim click As Boolean = BMouseN(0)

        ' Reset every frame, so DrawMenu highlights nothing when the mouse is off the bars.
        NMOn = -1

        For ct As Integer = 0 To 2

            Dim ly As Short = ct * 130 + 190

            ' The bars span x 185 to 825 and y from ly + 1 to ly + 79; for the second bar ly is
            ' 320.
            If xx > 184 AndAlso xx < 826 AndAlso yy > ly AndAlso yy < ly + 80 Then

                NMOn = ct

                If click Then
                    Select Case ct
                        Case 0
                            ' NuovaPartita must run before the screen switches, so that the first
                            ' table frame sees a fresh layout.
                            NuovaPartita()
                            TypePlayerOnTurn = 0
                            TypeScreen = 3
                            VisualizzaCursore()
                        Case 1
                            TypeScreen = 2
                        Case 2
                            EndProg()
                    End Select


                End If

            End If
        Next


    End Sub


    ''' <summary>
    ''' Draws the options screen. There are two player rows 74 pixels apart from y = 40, each with a
    ''' name, a human button and five computer levels; three game rows from y = 278; and the OK bar
    ''' at y = 722. SetOptions hit-tests the same positions.
    ''' </summary>
    Public Sub DrawOptions()
        Dim opz As Color = Color.FromArgb(255, 255, 255, 255)
        Dim opz1 As Color = Color.FromArgb(70, 255, 255, 255)
        Dim colx As Color

        Dim Strn As String
        Dim MSg() As String = {"Molto facile", "Facile", "Intermedio", "Difficile", "Esperto"}
        Dim MSn() As String = {"PALLA 9 (vince la 9)", "PALLA 15 (Partita a punti)", "PALLA 8 (Mezze e Piene)"}
        Dim MSL() As String = {"5 liv.", "10 liv.", "15 liv.", "20 liv."}
        Dim MST() As String = {"3 min.", "5 min.", "10 min.", "20 min."}
        Dim MSR() As String = {"25 linee", "50 linee", "100 linee", "200 linee"}


        PutText(SpriteBar, 0, 0, 0, 0, 1024, 45, Color.DarkCyan)

        Strn = "SELEZIONARE I NOMI E LA MODALITA' DEI GIOCATORI"

        Dim Ln As Short = LenString(Strn, 2)

        DrawString(Strn, 512 - Ln / 2, 11, 2, Color.White)

        For NGx As Integer = 0 To 1

            Dim yy As Short = NGx * 74 + 40
            PutText(SpriteGioc, 0, yy, 0, 0, 1024, 80, ColorPlayer(NGx))

            If NGModify = NGx Then
                ' The row being edited passes its name to KeyToString every frame, and an
                ' underscore is added below to mark it.
                KeyToString(NamesPlayer(NGx))
            End If

            Strn = NamesPlayer(NGx)

            If NGModify = NGx Then Strn &= "_"

            If NGOn = NGx Then
                colx = Color.Red
            Else
                colx = Color.White
            End If
            DrawString(Strn, 26, yy + 12, 5, colx)

            Dim tp As Short = TypePlayer(NGx)

            ' The selected mode is drawn fully opaque and the others at alpha 70. A level button
            ' is lit only when the player is the computer at that level.
            If tp = 0 Then
                colx = opz
            Else
                colx = opz1
            End If

            PutText(SpriteC, 420, yy + 12, 0, 0, 90, 60, colx)

            For CT As Integer = 0 To 4

                If tp = 1 And LivelloCPU(NGx) = CT + 1 Then
                    colx = opz

                Else
                    colx = opz1
                End If
                ' Level buttons sit 110 pixels apart from x = 500, so level 3 (CT = 2) is at x =
                ' 720.
                PutText(SpriteC, 500 + CT * 110, yy + 12, 180, 0, 250, 60, colx)
                DrawString(MSg(CT), 500 + CT * 110, yy + 50, 1, colx)
            Next
        Next

        PutText(SpriteBar, 0, 238, 0, 0, 1024, 45, Color.DarkCyan)

        Strn = "SELEZIONARE IL TIPO DI PARTITA"

        Ln = LenString(Strn, 2)

        DrawString(Strn, 512 - Ln / 2, 249, 2, Color.White)

        For NRx As Integer = 0 To 2

            Dim yy As Short = NRx * 74 + 278
            ' The chosen game row is gold with white text and the others are grey; the hovered
            ' row's text turns red.
            If SelGame = NRx Then
                colx = Drawing.Color.DarkGoldenrod
            Else
                colx = Drawing.Color.FromArgb(255, 80, 80, 80)
            End If
            PutText(SpriteGioc, 0, yy, 0, 0, 1024, 80, colx)

            Strn = MSn(NRx)

            If SelGame = NRx Then
                colx = Drawing.Color.White
            Else
                colx = Drawing.Color.FromArgb(255, 90, 90, 90)
            End If

            If NROn = NRx Then colx = Color.Red

            DrawString(Strn, 26, yy + 12, 5, colx)
        Next

        PutText(SpriteBar, 0, 722, 0, 0, 1024, 50, Color.DarkCyan)

        Strn = "OK"

        Ln = LenString(Strn, 2)

        If IsOnOk Then
            colx = Color.Red
        Else
            colx = Color.White
        End If

        DrawString(Strn, 512 - Ln / 2, 733, 2, colx)

    End Sub

    ''' <summary>
    ''' Reads the mouse against the options layout that DrawOptions draws. Clicking a name row
    ''' starts editing it; the human button or a level button sets TypePlayer and LivelloCPU; a game
    ''' row sets SelGame. OK saves the options and returns to the menu.
    ''' </summary>
    Public Sub SetOptions()
        Dim xx As Short = XMouse
        Dim xxc As Short
        Dim yy As Short = YMouse
        Dim ly As Short
        Dim click As Boolean = BMouseN(0)

        ' Hover indexes are recomputed every frame. NGModify is not, so the last clicked name
        ' stays in edit.
        NGOn = -1

        For NGx As Integer = 0 To 1

            ly = NGx * 74 + 40

            If xx > 6 AndAlso xx < 418 AndAlso yy > ly AndAlso yy < ly + 72 Then
                NGOn = NGx
                If click Then
                    NGModify = CShort(NGx)

                End If
            End If

            If click Then
                ' The human button covers x 421 to 499 within the row.
                If xx > 420 AndAlso xx < 500 AndAlso yy > ly + 12 AndAlso yy < ly + 72 Then
                    TypePlayer(NGx) = 0
                End If
            End If

            For CT As Integer = 0 To 4
                If click Then
                    xxc = CShort(500 + CT * 110)
                    ' Level buttons are 70 pixels wide and start at 500 + CT*110. A click at x =
                    ' 740 in the first row (y 53 to 111) makes player 0 the computer at level 3.
                    If xx > xxc AndAlso xx < xxc + 70 AndAlso yy > ly + 12 AndAlso yy < ly + 72 Then
                        TypePlayer(NGx) = 1
                        LivelloCPU(NGx) = CShort(CT + 1)
                    End If


                End If
            Next
        Next


        NROn = -1
        For NRx As Integer = 0 To 2

            ly = NRx * 74 + 278

            ' Only the middle 42 pixels of each game row respond.
            If xx > 10 AndAlso xx < 1014 AndAlso yy > ly + 20 AndAlso yy < ly + 62 Then
                NROn = NRx

                If click Then
                    SelGame = NRx

                End If
            End If
        Next

        NSOn = -1
        For SCo As Integer = 0 To 2

            ' The three zones are 506 pixels wide but start 340 apart, so they overlap. Where two
            ' match, the later one wins because the loop keeps overwriting NSOn: at x = 400 both
            ' zone 0 and zone 1 match, and 1 is kept.
            xxc = CShort(SCo * 340)

            If xx > xxc AndAlso xx < xxc + 506 AndAlso yy > 644 AndAlso yy < 714 Then
                NSOn = CShort(SCo)

                If click Then
                    SelNPW = CShort(SCo)
                End If
            End If

        Next

        If xx > 6 AndAlso xx < 1018 AndAlso yy > 722 AndAlso yy < 764 Then
            IsOnOk = True

            If click Then
                ' The options are written to disk before the screen is left.
                SaveOptions()
                TypeScreen = 1
            End If
        Else
            IsOnOk = False
        End If
    End Sub


    '******************************************************************************************************
    'LOOP GAME
    '******************************************************************************************************
    Private Sub LoopGame()

        ' LoopGame has no exit: the process ends inside it, by End on Escape or through EndProg.
        ' ms1 and ms2 time each frame, and fps counts frames per second of TickCount.
        Dim ms1, ms2 As Long
        Dim fps, fps1 As Single
        Dim Dd As Single
        Dim IsShotLine As Boolean
        Dim mess As SlimDX.Result
        Dim sw As New Stopwatch

        Secondi = 0

        ' The input devices are acquired here once, and again after the device is recreated.
        Tastiera.Acquire()
        IlMouse.Acquire()

        ' Crop output size for PlayerScreen is 200×200, so Krd is 1 and crops stay square.
        Wrs = 80
        Hrs = 80
        WRd = 200
        HRd = 200
        Krd = WRd / HRd

        x = 0


        ' Starting at 1 keeps the shot branches from running before MoveBalls has measured the
        ' table once.
        Dim InMotion As Single = 1
        ' Minimum frame time in milliseconds, used by the wait at the end of each frame.
        Dim xC As Short = 10

        Do
            ' Start on a running Stopwatch has no effect, so elapsed time keeps growing and each
            ' frame measures from ms1.
            sw.Start()
            ms1 = sw.ElapsedMilliseconds()
            ' Once a second, fps takes the frame count of the past second and the count restarts.
            If (Environment.TickCount - Dd) >= 1000 Then
                Dd = Environment.TickCount
                fps = fps1
                fps1 = 0
            End If
            fps1 += 1
            Device.Clear(SlimDX.Direct3D9.ClearFlags.Target Or SlimDX.Direct3D9.ClearFlags.ZBuffer, Drawing.Color.DarkBlue, 1.0F, 0)
            Device.BeginScene()

            DrawSfondo()

            ' The type of the player on turn: 0 for a person, 1 for the computer.
            TypePlayerOnTurn = TypePlayer(TurnoGiocatore)


            ' Input is read before any screen logic, so this frame's handlers and drawing see it.
            ReadKeyboard()
            ReadMouse()
            ReadKeyJoy4Players()

            ' Handles input for the current screen. Drawing follows in the second Select below,
            ' after the table logic.
            Select Case TypeScreen
                Case 0 'Title
                Case 1 'Menu
                    SetMenu()
                Case 2 'Options
                    SetOptions()
                Case 3 'Game
                    ' T shows the aim line this frame, and the end of the frame then waits on T.
                    If TypePlayerOnTurn = 0 AndAlso KeyboardStateNow(SlimDX.DirectInput.Key.T) Then
                        IsShotLine = True
                    End If
            End Select



            If False Then
                If KeyboardStateOld(SlimDX.DirectInput.Key.S) Then

                    lookAt = SlimDX.Matrix.LookAtLH(
                     New SlimDX.Vector3(180, 100, 0),
                      New SlimDX.Vector3(80, 0, 0),
                       New SlimDX.Vector3(0, 1, 0))
                    Device.SetTransform(SlimDX.Direct3D9.TransformState.View, lookAt)
                    xC = 100
                Else
                    xC = 10
                End If

                If KeyboardStateNow(SlimDX.DirectInput.Key.V) Then

                    lookAt = SlimDX.Matrix.LookAtLH(
                         New SlimDX.Vector3(0, 390, 0),
                          New SlimDX.Vector3(0, 0, 0),
                           New SlimDX.Vector3(0, 0, 1))
                    Device.SetTransform(SlimDX.Direct3D9.TransformState.View, lookAt)

                End If

                If KeyboardStateOld(SlimDX.DirectInput.Key.C) Then

                    lookAt = SlimDX.Matrix.LookAtLH(
                         New SlimDX.Vector3(b(0).x, 10, b(0).y),
                          New SlimDX.Vector3(XPt, 2, YPt),
                           New SlimDX.Vector3(0, 1, 0))
                    Device.SetTransform(SlimDX.Direct3D9.TransformState.View, lookAt)

                End If
            End If

            ' Escape ends the process at once through End, without the disposal that EndProg does.
            If KeyboardStateNow(SlimDX.DirectInput.Key.Escape) Then
                End
            End If

            ' The screenshot is taken after Present, later in this frame.
            If KeyboardStateNow(SlimDX.DirectInput.Key.F12) Then IsSaveScreenShot = True

            If TypeScreen = 3 Then
                ' A negative offset marks the end of the cue stroke. The cue stops being drawn
                ' and, from this frame on, MoveBalls moves the balls with the velocity MakeShoot
                ' gave.
                If DistStecca < 0 Then
                    DistStecca = 0
                    IsDrawStecca = False
                End If

                ' Nothing is aimed or shot while the stroke animates.
                If IsDrawStecca Then
                Else
                    If TypePlayerOnTurn = 0 Then
                        MovePuntatore()
                    End If

                    ' After a result, Space or mouse button 1 leaves the table for the title
                    ' screen.
                    If GiocatoreWinner < 255 Then
                        If KeyboardStateNow(SlimDX.DirectInput.Key.Space) Or BMouseN(1) Then
                            TypeScreen = 0
                        End If
                    End If



                    ' A shot may start only when every ball is still and no one has won.
                    If InMotion = 0 And GiocatoreWinner = 255 Then
                        If TypePlayerOnTurn = 0 Then
                            'PROVA PER EULERO
                            If KeyboardStateNow(SlimDX.DirectInput.Key.Space) Or BMouseN(1) Then
                                TiroGiocatore()
                            End If
                        End If


                        ' The computer's turn runs on Form1.CPUShoot through RunWorkerAsync. The
                        ' flag keeps later frames from starting it again.
                        If TypePlayerOnTurn = 1 Then
                            If Not IsCpuThinking Then
                                IsCpuThinking = True
                                Form1.CPUShoot.RunWorkerAsync()
                            End If
                        End If
                    End If
                End If

                ' MoveBalls is skipped while the computer thinks, because with IsTiroCPU set the
                ' shared helpers would work on SvB. Setting InMotion to 1 keeps the shot and rules
                ' branches idle until then.
                If Not IsDrawStecca Then
                    If Not IsCpuThinking Then
                        InMotion = MoveBalls()
                    Else
                        InMotion = 1
                    End If
                End If

                ' Potted balls sink one step each frame through SetZBilia; balls still on the
                ' table are kept at height 0.
                For In1 As Integer = 0 To NumBalls
                    If b(In1).InBuca > 0 Then
                        SetZBilia(CShort(In1))
                    Else
                        b(In1).z = 0
                    End If
                Next

                ' SeqShoot 0 means a shot was struck and not yet judged. Setting it to 1 before
                ' NextShoot makes the rules run once, when the balls come to rest.
                If Not IsDrawStecca And InMotion = 0 And SeqShoot = 0 Then


                    SeqShoot = 1
                    NextShoot()
                End If

                Draw3d()
            End If

            s0.Begin(SlimDX.Direct3D9.SpriteFlags.AlphaBlend)

            Select Case TypeScreen
                Case 0 'Title
                    DrawTitolo()
                Case 1 'Menu
                    DrawMenu()
                Case 2 'Options
                    DrawOptions()
                Case 3 'Game
                    DrawGame()
            End Select

            ' The cursor is drawn after the screen's own drawing, so it sits above it.
            If IsCursorVisible Then
                PutText(SpriteCursor, XMouse, YMouse, 0, 0, 32, 42, Color.White)

            End If

            s0.End()
            If TypeScreen = 3 Then

                ' The line drawings follow s0.End.
                If IsShotLine Then
                    ShotLine()
                End If

                ' The prediction is recomputed only after aim or power changed, since MakePreTiro
                ' runs the whole shot through the physics twice.
                If Not IsPreDir Then
                    IsPreDir = True
                    MakePreTiro()

                End If

                ' The predicted paths show only while the balls are still.
                If InMotion = 0 AndAlso IsPreDir Then
                    DrawPreTiro()
                End If
            End If

            Device.EndScene()

            Dim ris As SlimDX.Result = Device.Present()

            ' Lost device: wait, pumping messages, until it can be reset. On DeviceNotReset,
            ' release the old device, create a new one, rebuild its state with SetDevice and
            ' reacquire input, retrying until creation succeeds.
            If ris = SlimDX.Direct3D9.ResultCode.DeviceLost Then

                IsPause = True

                While True
                    mess = Device.TestCooperativeLevel()

                    ' TestCooperativeLevel keeps returning DeviceLost until the device can be
                    ' reset; any other result ends the wait.
                    If mess <> SlimDX.Direct3D9.ResultCode.DeviceLost Then Exit While

                    Application.DoEvents()

                End While

                If mess = SlimDX.Direct3D9.ResultCode.DeviceNotReset Then

                    Device.Dispose()
                    While True
                        Try
                            Device = New SlimDX.Direct3D9.Device(direct3D, 0, SlimDX.Direct3D9.DeviceType.Hardware, Form1.Handle, SlimDX.Direct3D9.CreateFlags.MixedVertexProcessing, presentParams)

                            SetDevice()
                            Tastiera.Acquire()
                            IlMouse.Acquire()

                        Catch ex As Exception
                            Application.DoEvents()
                            Continue While
                        End Try

                        Exit While
                    End While
                End If

            End If

            If IsSaveScreenShot Then
                IsSaveScreenShot = False
                SaveScreenShot()
            End If

            ' Pads the frame to xC milliseconds while keeping Windows messages flowing. With a
            ' shot line shown, it then waits until T reads as down.
            While True
                Application.DoEvents()
                Try
                    ms2 = sw.ElapsedMilliseconds()
                    ' Busy-waits with DoEvents until xC milliseconds have passed since ms1. A
                    ' frame whose work took 4 ms spins about 6 ms more.
                    If ms2 - ms1 < xC Then Continue While
                Catch ex As Exception
                    End
                End Try

                ' Without a shot line, the frame ends here.
                If Not IsShotLine Then Exit While

                While True
                    Application.DoEvents()
                    ReadKeyboard()
                    If Not KeyboardStateNow(SlimDX.DirectInput.Key.T) Then Continue While
                    IsShotLine = False
                    Exit While
                End While
            End While
        Loop

    End Sub

    ''' <summary>
    ''' Copies a 1024×768 region, unfiltered, into the back buffer at the game window's offset. This
    ''' happens before any 3D or sprite drawing, so it forms the background.
    ''' </summary>
    Public Sub DrawSfondo()

        Dim rectsource As New Rectangle(0, 0, 1024, 768)
        Dim rectDest As New Rectangle(XGameWnd, YGameWnd, 1024, 768)

        Device.StretchRectangle(ff, rectsource, backB, rectDest, SlimDX.Direct3D9.TextureFilter.None)

    End Sub


    ''' <summary>
    ''' Aiming for a human player. The arrow keys turn the aim by VelMov radians per frame, 0.0001
    ''' or 0.01 with Left Control held. With Left Shift held, the same keys change power by 1 or 100
    ''' per frame, kept within 5 to 100. During cue-ball placement they move the ball one unit per
    ''' frame instead.
    ''' </summary>
    Private Sub MovePuntatore()

        ' Aim and power steps are slow unless Left Control is held.
        VelMov = 0.0001

        Dim mO As Long

        Dim Mvx, Mvy As Short

        If KeyboardStateOld(SlimDX.DirectInput.Key.LeftControl) Then
            VelMov = 0.01
        End If

        If Not PosCueBall Then
            If KeyboardStateOld(SlimDX.DirectInput.Key.LeftShift) Then
                ' Power is adjusted on a Long copy and clamped before it is stored.
                mO = PowerShotGiocatore(TurnoGiocatore)

                If KeyboardStateOld(SlimDX.DirectInput.Key.LeftArrow) Then
                    mO -= VelMov * 10000
                    IsPreDir = False
                End If

                If KeyboardStateOld(SlimDX.DirectInput.Key.RightArrow) Then
                    mO += VelMov * 10000
                    IsPreDir = False
                End If


                If mO > 100 Then mO = 100
                If mO < 5 Then mO = 5

                PowerShotGiocatore(TurnoGiocatore) = mO

            Else
                If KeyboardStateOld(SlimDX.DirectInput.Key.LeftArrow) Then
                    APt += VelMov
                    IsPreDir = False
                End If

                If KeyboardStateOld(SlimDX.DirectInput.Key.RightArrow) Then
                    APt -= VelMov
                    IsPreDir = False
                End If

                ' The aim point is rebuilt 200 units from the cue ball after every turn, so it
                ' also follows the cue ball when it moves.
                XPt = b(0).x + 200 * Math.Cos(APt)
                YPt = b(0).y + 200 * Math.Sin(APt)
            End If

        Else


            ' Mvx and Mvy start at 0 on each call. Up raises y, which GetCoordY maps upward on the
            ' 2D overlays. SpondeGanasciBuche then clamps the cue ball inside the table box.
            If KeyboardStateOld(SlimDX.DirectInput.Key.LeftArrow) Then Mvx = -1
            If KeyboardStateOld(SlimDX.DirectInput.Key.RightArrow) Then Mvx = 1

            If KeyboardStateOld(SlimDX.DirectInput.Key.UpArrow) Then Mvy = 1
            If KeyboardStateOld(SlimDX.DirectInput.Key.DownArrow) Then Mvy = -1

            b(0).x += Mvx
            b(0).y += Mvy
        End If

        If BMouseO(0) Then


            If Not PosCueBall Then
                ' Above y = 570 the mouse is on the table and sets the aim. Below it is the
                ' scoreboard with the power bars.
                If YMouse < 570 Then

                    ' dX and dy are the screen-pixel offset from the mouse to the cue ball.
                    ' GetCoordY flips y, so the slope uses -dy. Atan covers only a half turn, and
                    ' the extra π for dX < 0 picks the side. With the mouse right of the ball, dX
                    ' < 0 and APt = 2π, aiming toward +x; with the mouse left of it, APt = π. With
                    ' dX = 0, rapp stays 0 and APt is π.
                    Dim dX As Single = GetCoordX(b(0).x) - XMouse
                    Dim dy As Single = GetCoordY(b(0).y) - YMouse
                    Dim dd As Double = Math.Sqrt(dX * dX + dy * dy)


                    Dim rapp As Single
                    If dX <> 0 Then rapp = -dy / dX

                    APt = Math.Atan(rapp) + Math.PI
                    If dX < 0 Then APt += Math.PI

                    XPt = b(0).x + 200 * Math.Cos(APt)
                    YPt = b(0).y + 200 * Math.Sin(APt)

                    IsPreDir = False
                Else
                    ' Power bar of the player on turn, at x 50 or 629. A press between x + 25 and
                    ' x + 120 sets power to XMouse - 20 - x, which ranges from 5 to 100; for
                    ' player 0, a press at x 124 sets 54.
                    If YMouse > 616 And YMouse < 642 Then
                        Dim xxx As Short
                        If TurnoGiocatore = 0 Then
                            xxx = 50
                        Else
                            xxx = 629
                        End If

                        If XMouse > xxx + 24 And XMouse < xxx + 121 Then
                            PowerShotGiocatore(TurnoGiocatore) = XMouse - 20 - xxx
                            IsPreDir = False
                        End If
                    End If
                End If

            Else

                ' Inverse of GetCoordX and GetCoordY: the mouse at (512, 296) puts the cue ball at
                ' the table centre (0, 0).
                b(0).x = (XMouse - 512) / 3.6475
                b(0).y = -(YMouse - 296) / 3.6475

            End If


        End If

    End Sub



    ''' <summary>
    ''' Gives balls 0 to 21 a random rolling angle and random display-axis components between 10 and
    ''' 60, so SetPosBilia rotates each resting ball differently.
    ''' </summary>
    Private Sub RotRandBalls()

        For CT As Integer = 0 To 21
            b(CT).ang = Rnd() * Math.PI * 2
            b(CT).VxS = Rnd() * 50 + 10
            b(CT).VyS = Rnd() * 50 + 10
        Next

    End Sub

    ''' <summary>
    ''' Advances the table by two substeps per frame. Each ball not in a pocket takes friction, then
    ''' cushions, jaws and pockets, then a collision test with every other ball, and then moves by
    ''' its velocity. Returns the kinetic energy 0.5*Mass*v² summed over both substeps, which is 0
    ''' only when every ball is still; TargetBall is refreshed then.
    ''' </summary>
    Private Function MoveBalls() As Single
        Dim InMotion As Single = 0
        Dim dTime As Single


        For I As Integer = 0 To 1
            'Move, handle friction, spin, etc. all objects


            For In1 As Integer = 0 To NumBalls
                If b(In1).InBuca > 0 Then Continue For


                With b(In1)
                    HandleFriction(b(In1))


                    SpondeGanasciBuche(CShort(In1), b(In1))


                    For In2 As Integer = 0 To NumBalls
                        If b(In2).InBuca > 0 Then Continue For

                        If In1 <> In2 Then
                            'Do collision detection between this object and all other objects

                            Bx1 = CShort(In2) 'Quale bilia viene colpita
                            ' ChangeVelocities gets the balls ByRef and cannot see their indices,
                            ' so the indices are passed here.
                            Bx2 = CShort(In1) 'La bilia sul quale viene effettuato il controllo

                            ChangeVelocities(b(In2), b(In1))
                        End If
                    Next

                    'Now everything is ready to move

                    .x = .Vx + .x 'Both in pixels only for velocity
                    .y = .Vy + .y
                    ' Energy is summed after the move, from the velocity used for it.
                    InMotion += (.Vx ^ 2 + .Vy ^ 2) * 0.5 * .Mass
                    dTime = Math.Sqrt(.Vx ^ 2 + .Vy ^ 2)

                    ' Display rolling: the angle grows by a quarter of the speed, 0.4 radians per
                    ' substep at speed 1.6, and wraps past 2π.
                    .ang += dTime / 4

                    If .ang > Math.PI * 2 Then
                        .ang -= Math.PI * 2


                    End If

                End With

            Next
        Next

        ' At rest, the target codes are refreshed for the scoreboard and the next shot.
        If InMotion = 0 Then

            TargetBall()

        End If

        Return InMotion
    End Function


    ''' <summary>
    ''' Slows P by a fixed amount per call, opposite to its motion. The force is 0.009 * Mass and
    ''' ApplyForce divides by Mass again, so the speed drops by 0.0009 per call, or 0.0018 per
    ''' frame, whatever the mass. Below a speed of 0.02 the ball is stopped. A cue ball at 1.6
    ''' coasts for about 880 frames if nothing else touches it.
    ''' </summary>
    Private Sub HandleFriction(ByRef P As ObjectB)
        'Applies friction to object

        Dim Fangle, Forcee, ForceX, ForceY, MMv As Single
        MMv = Math.Sqrt(P.Vx * P.Vx + P.Vy * P.Vy)

        If MMv < 0.0 Then
            Return
        End If

        If MMv < 0.02 Then
            P.Vx = 0 : P.Vy = 0
            Return
        End If

        ' Force magnitude, split below into x and y parts by the direction of travel.
        Forcee = Mu * P.Mass * Math.Abs(Gravity)

        ' Atan of Vy/Vx loses the quadrant, so the parts are taken as absolute values and given
        ' the sign opposite to each velocity component. When Vx = 0, all the force goes on y.
        If P.Vx = 0 Then
            Fangle = Math.PI / 2
        Else

            Fangle = Math.Atan(P.Vy / P.Vx)
        End If

        ForceX = Math.Abs(Forcee * Math.Cos(Fangle))
        ForceY = Math.Abs(Forcee * Math.Sin(Fangle))

        If P.Vx > 0 Then ForceX = -ForceX
        If P.Vy > 0 Then ForceY = -ForceY

        ApplyForce(P, ForceX, ForceY, 0.1)

    End Sub


    ''' <summary>
    ''' Changes velocity by Force * Time / Mass on each axis.
    ''' </summary>
    Private Sub ApplyForce(ByRef P As ObjectB, ForceX As Single, ForceY As Single, Time_Of_Force As Single)
        'Apply a force to the object ( changes velocities )

        P.Vx = P.Vx + ForceX * Time_Of_Force / P.Mass
        P.Vy = P.Vy + ForceY * Time_Of_Force / P.Mass

    End Sub

    ''' <summary>
    ''' Resolves a possible collision between a and b as a 2D elastic impact. Nothing happens unless
    ''' the centres are closer than the two radii, 2.86 each in play or 3.5 while the cue ball is
    ''' placed. Otherwise b is first pushed out of overlap, and both velocities are turned into the
    ''' frame of the line of centres. The components along that line are exchanged by the
    ''' one-dimensional elastic formula, the tangential ones are kept, and the result is turned
    ''' back. Both balls then log each other as touched. Returns True on a collision.
    ''' </summary>
    Private Function ChangeVelocities(ByRef a As ObjectB, ByRef b As ObjectB) As Boolean
        'Collision detected and handled a and b are two sprite objects

        Dim rot, u1, v1, u2, v2 As Single
        Dim ax As Single = a.x
        Dim ay As Single = a.y
        Dim bx As Single = b.x
        Dim by As Single = b.y

        Dim distance As Single = Math.Sqrt((ax - bx) ^ 2 + (ay - by) ^ 2)

        If PosCueBall Then
            a.Radius = 3.5F
            b.Radius = 3.5F

        Else
            a.Radius = 2.86F
            b.Radius = 2.86F
        End If

        If distance >= a.Radius + b.Radius Then Return False
        'If Not detected.. then don't even waste my time!

        SeperateBalls(a, b)
        'Move to their proper places if they have sunk in

        If bx - ax <> 0 Then
            ' Atan's half-turn range is enough here: turning the axis by π flips both balls'
            ' normal components together, and the exchange gives the same result.
            rot = Math.Atan((by - ay) / (bx - ax))
            'rot is the rotation that needs to be applied to the balls (ie the collision axis)
        Else
            rot = Math.PI / 2
        End If

        'COLLAX  CALCOLO ANGOLO COLLIMAZIONE----------

        If PreTiro And CollAng = 0 Then
            ' Runs only in a prediction pass, and only the first time the cue ball, passed as a
            ' (Bx1 = 0), meets ballst(1) as b. CollAng2 then becomes the angle from the cue ball's
            ' heading to the line of centres, taken before the velocities change. A 30-degree
            ' difference gives a sine of 0.5, which the scoreboard shows as a 50% hit.
            If Bx1 = 0 And Bx2 = ballst(1) Then
                Dim Ang1 As Single
                Dim Angvx As Single
                CollAng = 1
                Ang1 = Math.Atan2(by - ay, bx - ax)
                Angvx = Math.Atan2(a.Vy, a.Vx)
                CollAng2 = Ang1 - Angvx
            End If
        End If

        '----------------------------------------------
        u1 = a.Vx
        v1 = a.Vy

        u2 = b.Vx
        v2 = b.Vy
        'si fa variare la velocità in base all'angolo (rot) di rotazione
        ax = u1 * Math.Cos(-rot) - v1 * Math.Sin(-rot)
        ay = u1 * Math.Sin(-rot) + v1 * Math.Cos(-rot)
        bx = u2 * Math.Cos(-rot) - v2 * Math.Sin(-rot)
        by = u2 * Math.Sin(-rot) + v2 * Math.Cos(-rot)

        'determina la velocità che assumono le bilie dopo l' impatto secondo le leggi della fisica
        u1 = (ax * (a.Mass - b.Mass) + bx * 2 * b.Mass) / (a.Mass + b.Mass)
        u2 = (ax * 2 * a.Mass + bx * (a.Mass - b.Mass)) / (a.Mass + b.Mass)
        v1 = ay
        v2 = by
        'ritorna ai valori originali
        ax = u1 * Math.Cos(rot) - v1 * Math.Sin(rot)
        ay = u1 * Math.Sin(rot) + v1 * Math.Cos(rot)
        bx = u2 * Math.Cos(rot) - v2 * Math.Sin(rot)
        by = u2 * Math.Sin(rot) + v2 * Math.Cos(rot)

        a.Vx = ax
        a.Vy = ay
        b.Vx = bx
        b.Vy = by

        ' Only real play updates the display spin axes.
        If Not IsTiroCPU Then
            a.VxS = ax
            a.VyS = ay
            b.VxS = bx
            b.VyS = by
        End If

        ' ToccoBall ignores consecutive repeats, so a pair that keeps touching is logged once.
        ToccoBall(Bx1, Bx2)
        ToccoBall(Bx2, Bx1)

        Return True
    End Function

    ''' <summary>
    ''' Pushes b along the line of centres until the two balls just touch; a does not move. With
    ''' radii of 2.86 and centres 5 apart, b moves 0.72 away from a. Coincident centres have no
    ''' direction, so b is shifted 1 unit in -x and the distance is measured again. While the cue
    ''' ball is being placed, b moves only if it is flagged IsWhite, so placing the cue ball cannot
    ''' push other balls.
    ''' </summary>
    Private Sub SeperateBalls(ByRef a As ObjectB, ByRef b As ObjectB)
        Dim distance, distanceX, distanceY As Single

        If PosCueBall Then
            a.Radius = 3.5F
            b.Radius = 3.5F

        Else
            a.Radius = 2.86F
            b.Radius = 2.86F
        End If

TTi:
        distanceX = b.x - a.x
        distanceY = b.y - a.y
        distance = Math.Sqrt((distanceX * distanceX) + (distanceY * distanceY))

        If distance = 0 Then
            b.x = b.x - 1
            GoTo TTi
        End If

        Dim mindistance As Single = a.Radius + b.Radius - distance

        Dim cosangle As Single = mindistance / distance * distanceX
        Dim sinangle As Single = mindistance / distance * distanceY
        'Then seperate the balls
        'This was the cause of quite a bit of weird distance bounces, since if they bounce back correctly 
        'as soon as they start intersecting ( they almost always interset directly from the preivous collisions ) 
        'then it should work without a problem.The problem in the first place is that if they are always 
        'sunk in, it makes it more likely to get stuck ( since they can push and pull eachother into each other ) 
        'giving the weird bouncing. But proper collision detection and handling makes sure that they can't push 
        'each other at all. ie : CounterDistanceX = Distance*Cos(ang)

        'Moves balls to edge of collision

        If PosCueBall AndAlso Not b.IsWhite Then Exit Sub
        b.x = b.x + cosangle
        b.y = b.y + sinangle
    End Sub

    ''' <summary>
    ''' Keeps ball P inside the table and detects pockets; cushions lie at x = ±119.14 and y =
    ''' ±55.64. While the cue ball is placed it is only clamped to that box. In play, the end
    ''' cushions act where |y| &lt; 49.1173 and the side cushions where 8.3884 &lt; |x| &lt;
    ''' 112.6173. Elsewhere the ball is tested against circles mirrored in x and y that model the
    ''' pocket jaws. Pockets 1, 3, 4 and 6 are corners and 2 and 5 the middles. P must be the same
    ''' element as b(i) or SvB(i), whichever IsTiroCPU selects.
    ''' </summary>
    Public Sub SpondeGanasciBuche(ByVal i As Short, ByRef P As ObjectB)
        Dim xb, yb As Single
        Dim Brd, Esc As Double
        Dim LimY, XLim1, XLim2 As Double
        Dim Gan1X, Gan1Y, Gan1R, Gan2X, Gan2Y, Gan2R, Gan2Lim As Double
        Dim Gan3X, Gan3Y, Gan3R, Gan4X, Gan4Y, Gan4R, Gan4Lim As Double
        Dim Gan5X, Gan5Y, Gan5R, Gan6X, Gan6Y, Gan6R, Gan6Lim As Double
        Dim BucaAX, BucaAY, BucaAR As Double
        Dim BucaCX As Integer
        Dim BucaCY, BucaCR As Double

        xb = P.x
        yb = P.y

        Brd = 119.14
        Esc = 55.64

        'BILIE
        If PosCueBall Then

            If xb < -Brd Then P.x = -Brd
            If xb > Brd Then P.x = Brd

            If yb < -Esc Then P.y = -Esc
            If yb > Esc Then P.y = Esc

        Else
            LimY = 49.1173
            XLim1 = -112.6173
            XLim2 = -8.3884

            Gan1X = -122.9239
            Gan1Y = LimY
            Gan1R = 0.9239

            Gan2X = -212.8707
            Gan2Y = -36.3707
            Gan2R = 125.025
            Gan2Lim = 51.8943

            Gan3X = XLim1
            Gan3Y = 59.4239
            Gan3R = 0.9239

            Gan4X = -27.1293
            Gan4Y = 149.3707
            Gan4R = 125.025
            Gan4Lim = -115.3943

            Gan5X = XLim2
            Gan5Y = 59.288
            Gan5R = 0.788

            Gan6X = -71.6052
            Gan6Y = 77.4102
            Gan6R = 66.5746
            Gan6Lim = 58.1968

            BucaAX = -125.8366
            BucaAY = 62.3366
            BucaAR = 9.2543

            BucaCX = 0
            BucaCY = 68.3987
            BucaCR = 9.3987

            'Lungo verticale
            If yb > -LimY And yb < LimY Then

                ' Reflecting Vx and placing the ball back on the cushion line keeps it from
                ' passing through; the touch is logged as a cushion.
                If xb < -Brd Then
                    P.Vx = -P.Vx
                    P.x = -Brd

                    ToccaSponda(i)
                End If

                If xb > Brd Then
                    P.Vx = -P.Vx
                    P.x = Brd
                    ToccaSponda(i)
                End If

            Else

                BiliaSuGan(i, Gan1X, Gan1Y, Gan1R)
                BiliaSuGan(i, Gan1X, -Gan1Y, Gan1R)

                If yb > Gan2Lim Then BiliaSuGan(i, Gan2X, Gan2Y, Gan2R)
                If yb < -Gan2Lim Then BiliaSuGan(i, Gan2X, -Gan2Y, Gan2R)

                BiliaSuGan(i, -Gan1X, Gan1Y, Gan1R)
                BiliaSuGan(i, -Gan1X, -Gan1Y, Gan1R)

                If yb > Gan2Lim Then BiliaSuGan(i, -Gan2X, Gan2Y, Gan2R)
                If yb < -Gan2Lim Then BiliaSuGan(i, -Gan2X, -Gan2Y, Gan2R)

            End If

            'Lungo orizzontale
            If (xb > XLim1 And xb < XLim2) Or (xb > -XLim2 And xb < -XLim1) Then
                If yb > Esc Then
                    P.Vy = -P.Vy
                    P.y = Esc

                    ToccaSponda(i)
                End If
                If yb < -Esc Then
                    P.Vy = -P.Vy
                    P.y = -Esc

                    ToccaSponda(i)
                End If

            Else

                BiliaSuGan(i, Gan3X, Gan3Y, Gan3R)
                If xb < Gan4Lim Then BiliaSuGan(i, Gan4X, Gan4Y, Gan4R)
                BiliaSuGan(i, Gan5X, Gan5Y, Gan5R)

                If xb > -5 And yb > Gan6Lim Then BiliaSuGan(i, Gan6X, Gan6Y, Gan6R)


                BiliaSuGan(i, -Gan3X, Gan3Y, Gan3R)
                If xb > -Gan4Lim Then BiliaSuGan(i, -Gan4X, Gan4Y, Gan4R)
                BiliaSuGan(i, -Gan5X, Gan5Y, Gan5R)

                If xb < 5 And yb > Gan6Lim Then BiliaSuGan(i, -Gan6X, Gan6Y, Gan6R)


                BiliaSuGan(i, Gan3X, -Gan3Y, Gan3R)
                If xb < Gan4Lim Then BiliaSuGan(i, Gan4X, -Gan4Y, Gan4R)
                BiliaSuGan(i, Gan5X, -Gan5Y, Gan5R)

                If xb > -5 And yb < -Gan6Lim Then BiliaSuGan(i, Gan6X, -Gan6Y, Gan6R)


                BiliaSuGan(i, -Gan3X, -Gan3Y, Gan3R)
                If xb > -Gan4Lim Then BiliaSuGan(i, -Gan4X, -Gan4Y, Gan4R)
                BiliaSuGan(i, -Gan5X, -Gan5Y, Gan5R)

                If xb < 5 And yb < -Gan6Lim Then BiliaSuGan(i, -Gan6X, -Gan6Y, Gan6R)

            End If

            ' ElseIf lets a ball fall into at most one pocket per step, and BiliaInBuca ignores
            ' balls already pocketed.
            If IsBiliaInBuca(i, BucaAX, BucaAY, BucaAR) Then
                BiliaInBuca(i, 1)
            ElseIf IsBiliaInBuca(i, BucaCX, BucaCY, BucaCR) Then
                BiliaInBuca(i, 2)
            ElseIf IsBiliaInBuca(i, -BucaAX, BucaAY, BucaAR) Then
                BiliaInBuca(i, 3)
            ElseIf IsBiliaInBuca(i, BucaAX, -BucaAY, BucaAR) Then
                BiliaInBuca(i, 4)
            ElseIf IsBiliaInBuca(i, BucaCX, -BucaCY, BucaCR) Then
                BiliaInBuca(i, 5)
            ElseIf IsBiliaInBuca(i, -BucaAX, -BucaAY, BucaAR) Then
                BiliaInBuca(i, 6)
            End If

        End If


    End Sub

    ''' <summary>
    ''' Pockets ball i in pocket Nbuca the first time it is seen inside one. The array chosen by
    ''' IsTiroCPU gets the pocket number, and the ball stops. Simulations stop there, and the cue
    ''' ball is never booked. Otherwise the pot is booked to the player on turn: snooker counts it
    ''' per colour, eight-ball settles the groups on the first pot other than the 8, and games other
    ''' than 0 and 1 append the ball to BilieImbucateGioc.
    ''' </summary>
    Private Sub BiliaInBuca(ByVal i, ByVal Nbuca)
        Dim Ctp, Ibc As Short


        If IsTiroCPU Then
            If SvB(i).InBuca > 0 Then Return
        Else
            If b(i).InBuca > 0 Then Return
        End If

        If IsTiroCPU Then
            SvB(i).InBuca = Nbuca
            SvB(i).Vx = 0
            SvB(i).Vy = 0
        Else
            b(i).InBuca = Nbuca
            b(i).Vx = 0
            b(i).Vy = 0

        End If

        If SimShot Or PreTiro Or IsTiroCPU Then Exit Sub

        If i = 0 Then Return

        If SelGame = 3 Then
            'Is Snooker
            If i > 0 And i < 16 Then
                BilieImbSnookGioc(TurnoGiocatore, 0) += 1
            Else
                BilieImbSnookGioc(TurnoGiocatore, i - 15) += 1
            End If

        Else
            If SelGame = 2 Then 'Pasqualotto
                ' The group follows the potted ball and the shooter. Ball 11 potted by player 1
                ' gives Ibc = 1, flipped to 0, so player 0 takes balls 1 to 7 and player 1 takes 9
                ' to 15.
                If Gioc1PM = -1 And i <> 8 Then

                    If i < 8 Then
                        Ibc = 0
                    Else
                        Ibc = 1
                    End If
                    If TurnoGiocatore = 1 Then Ibc = Ibc Xor 1
                    Gioc1PM = Ibc

                End If
            End If

            If SelGame = 0 Or SelGame = 1 Then
                Return
            End If

            Ctp = 0

            ' The list is 0-terminated, since ball numbers are at least 1.
            While BilieImbucateGioc(TurnoGiocatore, Ctp) > 0
                Ctp += 1
            End While

            BilieImbucateGioc(TurnoGiocatore, Ctp) = i
        End If
    End Sub

    ''' <summary>
    ''' Lowers a pocketed ball by 0.5 per frame until z = -9, which takes 18 frames, then parks it
    ''' at x = -2000, off the table.
    ''' </summary>
    Private Sub SetZBilia(ByVal i As Short)

        b(i).z -= 0.5
        If b(i).z < -9 Then
            b(i).z = -9
            b(i).x = -2000
        End If

    End Sub

    ''' <summary>
    ''' Logs a cushion touch (code 100) for ball i. Sponde counts cushions met before the first ball
    ''' contact, while the log still holds just one cushion; SpondeTot counts all of them. In real
    ''' play the display spin axis follows the new velocity.
    ''' </summary>
    Private Sub ToccaSponda(ByVal i As Short)
        If IsTiroCPU Then
            ToccoBall(i, 100)

            If SvB(i).Tocco1 = 100 And SvB(i).Tocco2 = 255 Then SvB(i).Sponde += 1
            SvB(i).SpondeTot += 1

        Else
            ToccoBall(i, 100)

            If b(i).Tocco1 = 100 And b(i).Tocco2 = 255 Then b(i).Sponde += 1
            b(i).SpondeTot += 1
            SetChangeVxy(i)
        End If

    End Sub

    ''' <summary>
    ''' Keeps the first three distinct touches of ball BL in Tocco1 to Tocco3, where 255 is empty,
    ''' 100 a cushion and any other value a ball index. A touch equal to the previous entry is
    ''' dropped, and once three entries exist all further touches are dropped. Cushion, cushion,
    ''' ball 5 gives Tocco1 = 100 and Tocco2 = 5, from which NextShoot takes 5 as the first ball
    ''' hit. Uses SvB when IsTiroCPU is set.
    ''' </summary>
    Private Sub ToccoBall(ByVal BL, ByVal TT)


        Dim ll As Integer

        If IsTiroCPU Then

            ll = SvB(BL).Tocco1

            If ll = 255 Then
                SvB(BL).Tocco1 = TT
                Exit Sub
            End If

            ll = SvB(BL).Tocco2

            If ll < 255 Then
            Else
                If TT = SvB(BL).Tocco1 Then Exit Sub

                If ll = 255 Then
                    SvB(BL).Tocco2 = TT
                    Exit Sub
                End If
            End If

            ll = SvB(BL).Tocco3

            If TT = SvB(BL).Tocco2 Then Exit Sub

            If ll = 255 Then
                SvB(BL).Tocco3 = TT
            Else

            End If
        Else

            ll = b(BL).Tocco1

            If ll = 255 Then
                b(BL).Tocco1 = TT
                Exit Sub
            End If

            ll = b(BL).Tocco2


            If ll < 255 Then
            Else
                If TT = b(BL).Tocco1 Then Exit Sub

                If ll = 255 Then
                    b(BL).Tocco2 = TT
                    Exit Sub
                End If
            End If

            ll = b(BL).Tocco3

            If TT = b(BL).Tocco2 Then Exit Sub

            If ll = 255 Then
                b(BL).Tocco3 = TT
            Else

            End If
        End If


    End Sub


    ''' <summary>
    ''' Bounces ball i off a circle of radius rag at (xpl, ypl) when the ball's centre is within rag
    ''' plus its radius. Ang is the direction from the circle's centre to the ball, which is the
    ''' normal at the contact, and Va is the direction of travel. The new heading 2*Ang - Va + π
    ''' mirrors the motion about that normal at unchanged speed. A ball right of the circle (Ang =
    ''' 0) heading down-left at 5π/4 leaves at -π/4, down-right. Uses SvB when IsTiroCPU is set.
    ''' </summary>
    Private Sub BiliaSuGan(ByVal i, ByVal xpl, ByVal ypl, ByVal rag)

        Dim ray As Object
        Dim xcomp, ycomp, lato, opp, vComp, xb, yb, rif, Ang, Va, vxb, vyb As Single


        If IsTiroCPU Then
            xb = SvB(i).x
            yb = SvB(i).y

            vxb = SvB(i).Vx
            vyb = SvB(i).Vy

        Else
            xb = b(i).x
            yb = b(i).y

            vxb = b(i).Vx
            vyb = b(i).Vy
        End If

        ray = b(i).Radius + rag
        lato = xb - xpl
        opp = yb - ypl

        If Math.Sqrt(lato ^ 2 + opp ^ 2) > ray Then Exit Sub 'Biglia non colpisce la sponda

        ' The angles come from atan with the quadrant restored. Straight up and straight down are
        ' handled apart, since the slope has no value there.
        If lato <> 0 Then Ang = opp / lato
        If lato = 0 And opp < 0 Then
            Ang = -Math.PI / 2
        ElseIf lato = 0 And opp > 0 Then
            Ang = Math.PI / 2
        Else
            If lato = 0 And opp = 0 Then Ang = 0
            Ang = Math.Atan(Ang)
            If lato < 0 Then Ang += Math.PI
        End If

        If vxb <> 0 Then Va = vyb / vxb
        If vxb = 0 And vyb < 0 Then
            Va = -Math.PI / 2
        ElseIf vxb = 0 And vyb > 0 Then
            Va = Math.PI / 2
        Else
            If vxb = 0 And vyb = 0 Then Va = 0
            Va = Math.Atan(Va)
            If vxb < 0 Then Va += Math.PI
        End If

        '*** Inizio ***
        rif = Ang * 2 - Va + Math.PI

        xcomp = Math.Cos(rif)
        ycomp = Math.Sin(rif)

        vComp = Math.Sqrt(vxb ^ 2 + vyb ^ 2)


        If IsTiroCPU Then
            SvB(i).Vx = vComp * xcomp
            SvB(i).Vy = vComp * ycomp
        Else
            b(i).Vx = vComp * xcomp
            b(i).Vy = vComp * ycomp
        End If
        '*** Fine ***

        ToccaSponda(i)

    End Sub


    ''' <summary>
    ''' Copies the velocity into the display spin axis, outside CPU simulations only.
    ''' </summary>
    Public Sub SetChangeVxy(ByVal i As Short)
        If IsTiroCPU Then Return

        b(i).VxS = b(i).Vx
        b(i).VyS = b(i).Vy

    End Sub

    ''' <summary>
    ''' True when ball i's centre is inside the pocket circle of radius rag. If the centre is within
    ''' 2.86 of the rim, it is also pulled rag - 6.3 toward the pocket's centre. In a corner pocket
    ''' (rag 9.2543), a ball 8 from the centre moves 2.9543 inward, to 5.0457. Uses SvB when
    ''' IsTiroCPU is set.
    ''' </summary>
    Private Function IsBiliaInBuca(ByVal i, ByVal xpl, ByVal ypl, ByVal rag) As Boolean
        Dim xb, yb, Dxb, Dyb, distanza, vecx, vecy, ammy As Single

        If IsTiroCPU Then
            xb = SvB(i).x
            yb = SvB(i).y

        Else
            xb = b(i).x
            yb = b(i).y

        End If
        Dxb = xb - xpl
        Dyb = yb - ypl

        distanza = Math.Sqrt(Dxb ^ 2 + Dyb ^ 2)

        If distanza < rag Then
            If distanza > rag - 2.86 Then

                ammy = rag - 6.3

                vecx = -(ammy / distanza) * Dxb
                vecy = -(ammy / distanza) * Dyb

                If IsTiroCPU Then
                    SvB(i).x += vecx
                    SvB(i).y += vecy
                Else
                    b(i).x += vecx
                    b(i).y += vecy
                End If

            End If
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Draws the table, floor, under-table and wall with emissive materials, each placed by SetPos2
    ''' before its subsets are drawn. It then draws the balls, the cue while it animates, and the
    ''' aim markers.
    ''' </summary>
    Public Sub Draw3d()
        Dim myMat As SlimDX.Direct3D9.Material

        If x > 1000 Then
            x = 0
        End If

        'Tavolo
        SetPos2(0, 0, 0, 0, 0, 0)


        myMat = New SlimDX.Direct3D9.Material
        myMat.Emissive = Drawing.Color.White
        Device.Material = myMat
        Device.SetTexture(0, Tex1b) 'file di destra
        pmesh(0).DrawSubset(0)


        'file di sinistra
        myMat.Emissive = Drawing.Color.White
        Device.Material = myMat
        Device.SetTexture(0, Tex1a)
        pmesh(1).DrawSubset(0)

        'gambe
        myMat.Emissive = Drawing.Color.Black
        Device.Material = myMat
        Device.SetTexture(0, Nothing)
        pmesh(2).DrawSubset(0)

        'scritta
        myMat.Emissive = Drawing.Color.Green
        Device.Material = myMat
        pmesh(2).DrawSubset(1)

        'manici
        myMat.Emissive = Drawing.Color.Black
        Device.Material = myMat
        pmesh(5).DrawSubset(0)

        myMat.Emissive = Drawing.Color.FromArgb(180, 180, 180)
        Device.Material = myMat
        Device.SetTexture(0, Tex1c)
        pmesh(3).DrawSubset(0)

        ' The floor and padding sit 100 units below the table origin.
        SetPos2(0, 0, 0, 0, -100, 0)

        'Pavimento
        myMat.Emissive = Drawing.Color.White
        Device.Material = myMat
        Device.SetTexture(0, Pavimento)
        PavTapp.DrawSubset(0)

        'Imbottitura
        Device.SetTexture(0, SottoTav)
        PavTapp.DrawSubset(1)

        'sotto tavolo file di sinistra
        SetPos2(0, -Math.PI / 2, 0, -360, -100, 0)

        myMat.Emissive = Drawing.Color.White
        Device.Material = myMat
        Device.SetTexture(0, Tex1a)
        parete(0).DrawSubset(0)
        Device.SetTexture(0, PartP1)
        parete(0).DrawSubset(1)


        DrawBalls()

        If IsDrawStecca Then DrawStecca()
        DrawDirez()

    End Sub


    ''' <summary>
    ''' Builds the transform as a rotation about Y by r1, then about Z by r2, then about X by r3, a
    ''' unit scale, and a translation to (x, y, z). It sets this for the meshes drawn next.
    ''' </summary>
    Public Sub SetPos2(ByVal r1, ByVal r2, ByVal r3, ByVal x, ByVal y, ByVal z)

        Dim SM, RM1, RM2, RM3, TM, RMF, MatFin As SlimDX.Matrix
        Dim Vect As SlimDX.Vector3

        SM = SlimDX.Matrix.Scaling(1, 1, 1)

        RM1 = SlimDX.Matrix.RotationX(r3)
        RM2 = SlimDX.Matrix.RotationZ(r2)

        RM3 = SlimDX.Matrix.RotationY(r1)


        Vect = New SlimDX.Vector3(x, y, z)
        TM = SlimDX.Matrix.Translation(Vect)

        RMF = SlimDX.Matrix.Multiply(SlimDX.Matrix.Multiply(SlimDX.Matrix.Multiply(RM3, RM2), RM1), SM)
        MatFin = SlimDX.Matrix.Multiply(RMF, TM)

        Device.SetTransform(0, MatFin)

    End Sub

    ''' <summary>
    ''' Places ball i. The ball is scaled to radius 2.86, given a fixed base orientation, and rolled
    ''' by its angle ang about an axis built from VxS and VyS. It is then moved to (x, z + 2.86, y),
    ''' so table y becomes world z and the ball rests on the cloth at height 0 and sinks as z drops.
    ''' With both display components at 0, no roll is applied.
    ''' </summary>
    Public Sub SetPosBilia(ByVal i As Short)

        Dim ScP, RotP, RotP2, TMP, MatFin As SlimDX.Matrix
        Dim TVe As SlimDX.Vector3
        Dim ample, Vxs, Vys As Single

        ample = b(i).ang
        Vxs = b(i).VxS
        Vys = b(i).VyS

        ScP = SlimDX.Matrix.Scaling(2.86, 2.86, 2.86)

        RotP = SlimDX.Matrix.RotationYawPitchRoll(Math.PI, 0, Math.PI / 2)

        If Vxs = 0 And Vys = 0 Then ample = 0
        RotP2 = SlimDX.Matrix.RotationAxis(New SlimDX.Vector3(0, Vys, Vxs), ample)


        TVe = New SlimDX.Vector3(b(i).x, b(i).z + 2.86, b(i).y)

        TMP = SlimDX.Matrix.Translation(TVe)

        MatFin = RotP2 * RotP * ScP * TMP

        Device.SetTransform(0, MatFin)


    End Sub

    ''' <summary>
    ''' Places the cue behind the cue ball along the aim and advances the stroke. AngSt = π - APt
    ''' turns the table angle into a world rotation about Y. The offset ds also lifts the cue by
    ''' ds/10, and the cue is tilted 0.2 radians. Each call adds IDistStecca to DistStecca and
    ''' lowers IDistStecca by 0.2. Starting from 3.727 (shot speed 1.6), the cue draws back to about
    ''' 37 units over 19 frames and passes 0 again near frame 39, which ends the stroke.
    ''' </summary>
    Public Sub SetPosStecca()
        Dim ScS, RotS, RotZ, TS, SF, MatFin As SlimDX.Matrix
        Dim TV As SlimDX.Vector3
        Dim yY, xX As Double
        Dim ds As Single
        ds = DistStecca

        AngSt = -APt + Math.PI

        Xst = CInt(b(0).x)
        Yst = CInt(b(0).y)
        xX = Math.Cos(AngSt - Math.PI / 2) * ds
        yY = Math.Sin(AngSt - Math.PI / 2) * ds
        DistStecca += IDistStecca
        IDistStecca -= 0.2

        ScS = SlimDX.Matrix.Scaling(1, 1, 1)

        RotS = SlimDX.Matrix.RotationY(AngSt)
        RotZ = SlimDX.Matrix.RotationZ(0.2)
        TV = New SlimDX.Vector3(Xst - yY, 2 + ds / 10, Yst - xX)

        TS = SlimDX.Matrix.Translation(TV)


        SF = SlimDX.Matrix.Multiply(SlimDX.Matrix.Multiply(RotZ, RotS), ScS)
        MatFin = SlimDX.Matrix.Multiply(SF, TS)
        Device.SetTransform(0, MatFin)

    End Sub


    ''' <summary>
    ''' Places the aim marker at table point (x, y), at ball-centre height, with fixed rotations.
    ''' </summary>
    Public Sub SetPosPuntat(ByVal x As Single, ByVal y As Single)
        Dim ScS, RotS, RotX, TS, SF, MatFin As SlimDX.Matrix
        Dim TV As SlimDX.Vector3


        ScS = SlimDX.Matrix.Scaling(1, 1, 1)
        RotS = SlimDX.Matrix.RotationYawPitchRoll(Math.PI, 0, Math.PI / 2)
        RotX = SlimDX.Matrix.RotationAxis(New SlimDX.Vector3(1, 0, 0), 1)

        TV = New SlimDX.Vector3(x, 2.86, y)
        TS = SlimDX.Matrix.Translation(TV)


        SF = SlimDX.Matrix.Multiply(SlimDX.Matrix.Multiply(RotX, RotS), ScS)
        MatFin = SlimDX.Matrix.Multiply(SF, TS)

        Device.SetTransform(0, MatFin)

    End Sub

    ''' <summary>
    ''' Draws balls 0 to NumBalls with their textures, including pocketed ones, which are sunk or
    ''' parked off the table.
    ''' </summary>
    Public Sub DrawBalls()
        Dim myMat As SlimDX.Direct3D9.Material

        myMat = New SlimDX.Direct3D9.Material
        myMat.Emissive = Drawing.Color.White

        Device.Material = myMat

        For CT As Integer = 0 To NumBalls
            SetPosBilia(CShort(CT))
            Device.SetTexture(0, TexBall(CT))
            bilia2.DrawSubset(0)
        Next
    End Sub

    ''' <summary>
    ''' The two cue subsets take two emissive colours.
    ''' </summary>
    Private Sub DrawStecca()
        Dim BGC(1) As System.Drawing.Color

        BGC(0) = Drawing.Color.FromArgb(155, 155, 55)
        BGC(1) = Drawing.Color.FromArgb(150, 100, 10)

        SetPosStecca()

        Device.SetTexture(0, Nothing)

        For CT As Integer = 0 To 1
            Dim cm As New SlimDX.Direct3D9.Material

            cm.Emissive = BGC(CT)
            Device.Material = cm

            Stecca.DrawSubset(CT)

        Next

    End Sub

    ''' <summary>
    ''' Steps from the cue ball toward the aim point in eighths of that vector; the 16 steps reach
    ''' twice its length, so with the usual 200-unit vector the steps are 25 units apart.
    ''' </summary>
    Public Sub DrawDirez()
        Dim dPx, dPy As Single

        Device.SetTexture(0, Nothing)
        SetPosPuntat(XPt, YPt)

        dPx = XPt - b(0).x
        dPy = YPt - b(0).y

        Dim xp, yp As Single
        xp = b(0).x
        yp = b(0).y

        For CT As Integer = 0 To 15
            SetPosPuntat(xp, yp)
            xp += dPx / 8
            yp += dPy / 8
        Next
    End Sub

    ''' <summary>
    ''' Judges a finished shot. It first notes whether any ball, any ball from 1 to 15, or any ball
    ''' from 16 to 21 fell on this shot. It then reads the cue ball's touch log: no touch, or
    ''' cushions only, is a foul and the turn passes. Otherwise the first ball hit goes to the rules
    ''' of the selected game. Afterwards a pocketed cue ball returns to (61, 0) in hand, a third
    ''' straight foul in games 0 and 1 loses, and in the snooker branch the game ends when balls 1
    ''' to 21 are all down.
    ''' </summary>
    Private Sub NextShoot()
        Dim Btz, Idb, pnt, Ct As Integer
        Dim ISF, ISFal, ISRB, IsCB, IsnonPA As Boolean

        For Ct = 1 To NumBalls
            If BallsInGame(Ct) And b(Ct).InBuca > 0 Then
                IsCB = True
            End If
        Next

        For Ct = 1 To 15
            If BallsInGame(Ct) And b(Ct).InBuca > 0 Then
                pnt += 1
            End If
        Next
        For Ct = 16 To 21
            If BallsInGame(Ct) And b(Ct).InBuca > 0 Then ISRB = True
        Next

        If b(0).Tocco1 = 255 Then
            'Non ha toccato nulla
            FalloGioc(ISFal)
            NextGioc()

        Else

            If b(0).Tocco1 = 100 And b(0).Tocco2 = 255 Then
                'Ha solo toccato sponde senza biglia ball 0
                FalloGioc(ISFal)
                NextGioc()

            Else
                'Ha toccato una biglia
                If b(0).Tocco1 < 100 Then
                    Btz = b(0).Tocco1
                End If

                ' When a cushion came first, the first ball hit is the second entry.
                If b(0).Tocco1 = 100 Then
                    Btz = b(0).Tocco2
                End If


                ' ISF means the first ball hit fell. Any other ball from 16 to 21 falling clears
                ' it and sets IsnonPA.
                If BallsInGame(Btz) And b(Btz).InBuca > 0 Then
                    ISF = True
                End If

                For Ct = 16 To 21
                    If Btz <> Ct And BallsInGame(Ct) And b(Ct).InBuca > 0 Then
                        ISF = False
                        IsnonPA = True
                    End If
                Next

                If SelGame = 0 Then
                    Gioco1(Btz, ISFal, Idb, IsCB)
                End If

                If SelGame = 1 Then
                    Gioco2(Btz, ISFal, Idb, IsCB)
                End If

                If SelGame = 2 Then
                    Gioco3(Btz)
                End If

                If SelGame = 3 Then
                    Gioco4(Btz, ISFal, pnt, ISRB, ISF, IsnonPA)
                End If
            End If
        End If

        If b(0).InBuca > 0 Then
            'Se la bilia 0 è stata imbucata

            b(0).InBuca = 0
            ' The cue ball goes back to its starting spot with PosCueBall set, so the next player
            ' places it first.
            b(0).x = 61
            b(0).y = 0
            PosCueBall = True
        End If

        If FalliGiocatore(0) > 2 Then
            GiocatoreWinner = 1
        End If

        If FalliGiocatore(1) > 2 Then
            GiocatoreWinner = 0
        End If

        If SelGame = 3 Then

            ' Cleared at each judgement, before a tie may set it again.
            If NotInbuca Then NotInbuca = False

            ' If any ball from 1 to 21 is still on the table, the game keeps running.
            For Ct = 1 To 21
                If b(Ct).InBuca = 0 Then GoTo FineC
            Next

            If PuntiGiocatore(0) > PuntiGiocatore(1) Then
                GiocatoreWinner = 0

            End If
            If PuntiGiocatore(1) > PuntiGiocatore(0) Then
                GiocatoreWinner = 1

            End If

            ' On equal points, the cue ball and ball 21 are re-spotted and NotInbuca is set for
            ' the play-off.
            If PuntiGiocatore(0) = PuntiGiocatore(1) Then
                b(0).x = 570
                b(0).y = 242
                b(21).InBuca = 0
                b(21).x = 115
                b(21).y = 242
                NotInbuca = True
            End If

        End If


FineC:
    End Sub

    ''' <summary>
    ''' Nine-ball rules for the first ball hit, BC. A foul is hitting anything but the target (the
    ''' lowest ball on the table at the shot) or pocketing the cue ball. On a foul the 9 is
    ''' re-spotted if it fell, the pots are logged, and the turn passes. A legal hit clears the
    ''' shooter's fouls. With nothing potted the turn passes; with the 9 potted the shooter wins;
    ''' otherwise the pots are logged and the shooter plays on.
    ''' </summary>
    Private Sub Gioco1(ByRef BC, ByRef IsEndRed, ByRef Idb, ByRef IsInb)
        Do
            If BC <> BallsToTarg Or b(0).InBuca > 0 Then

                FalloGioc(IsEndRed)

                Gioco1b()
                SetBB(Idb)
                NextGioc()
                Exit Sub

            End If

            FalliGiocatore(TurnoGiocatore) = 0
            If IsInb = False Then
                NextGioc()
                Exit Sub

            End If

            If Not (BC = BallsToTarg And b(9).InBuca > 0) Then Exit Do

            If b(0).InBuca = 0 Then
                GiocatoreWinner = TurnoGiocatore
                Exit Do
            End If

            BC = 100
        Loop


        SetBB(Idb)

    End Sub

    ''' <summary>
    ''' Re-spots a pocketed 9 at (-61, 0), where PrepBalls1 puts the front of the rack.
    ''' </summary>
    Private Sub Gioco1b()
        If b(9).InBuca = 0 Then Exit Sub
        b(9).InBuca = 0
        b(9).x = -61
        b(9).y = 0

    End Sub

    ''' <summary>
    ''' Fifteen-ball points rules. A wrong first ball or a pocketed cue ball is a foul, and every
    ''' ball potted on that shot goes back to (-61, 0). A legal hit clears the fouls. If anything
    ''' fell, each potted ball scores its number and the shooter plays on; otherwise the turn
    ''' passes. The balls total 120, so passing 60 wins, and 60 each is the draw code 10.
    ''' </summary>
    Private Sub Gioco2(ByRef BC, ByRef IsEndRed, ByRef Idb, ByRef IsInb)
        Dim Ct As Integer

        If BC <> BallsToTarg Or b(0).InBuca > 0 Then

            FalloGioc(IsEndRed)
            Gioco2b()
            SetBB(Idb)
            NextGioc()

        Else

            FalliGiocatore(TurnoGiocatore) = 0
            If IsInb = False Then NextGioc() : Exit Sub

            For Ct = 1 To 15
                If BallsInGame(Ct) And b(Ct).InBuca > 0 Then PuntiGiocatore(TurnoGiocatore) += Ct
            Next

            SetBB(Idb)


            If PuntiGiocatore(0) > 60 Then GiocatoreWinner = 0
            If PuntiGiocatore(1) > 60 Then GiocatoreWinner = 1

            If PuntiGiocatore(0) = 60 And PuntiGiocatore(1) = 60 Then GiocatoreWinner = 10


        End If


    End Sub


    Private Sub Gioco2b()
        Dim Ct As Integer

        For Ct = 1 To 15
            If BallsInGame(Ct) And b(Ct).InBuca > 0 Then

                b(Ct).InBuca = 0
                ' Several re-spotted balls share this point. SeperateBalls splits coincident balls
                ' by stepping one of them 1 unit in -x until they have a direction.
                b(Ct).x = -61
                b(Ct).y = 0
            End If
        Next
    End Sub


    ''' <summary>
    ''' Eight-ball rules. Pcl is the first ball of the shooter's group and Pcn that of the
    ''' opponent's; with Gioc1PM = 0 on player 1's turn, Pm = 1, so the shooter owns 9 to 15. While
    ''' the 8 is up, the turn passes on a pocketed cue ball, on a first hit on the 8 with the table
    ''' open (25), 8 or above with the low group on (23), or 8 or below with the high group on (24).
    ''' It also passes on any opponent ball potted or no own ball potted. Once the 8 falls, the
    ''' shooter wins only if the 8 was the target and the first ball hit, the cue ball stayed up,
    ''' and the shooter's group is all down; otherwise the opponent wins.
    ''' </summary>
    Private Sub Gioco3(ByRef BC)
        Dim Pm, Ia, Ff, Pcl, Pcn As Integer

        Pm = Gioc1PM

        If TurnoGiocatore = 1 Then Pm = Pm Xor 1
        If Pm = 0 Then
            Pcl = 1
            Pcn = 9
        Else
            Pcl = 9
            Pcn = 1
        End If

        If b(0).InBuca > 0 And b(8).InBuca = 0 Then
            NextGioc()

        Else

            If b(8).InBuca = 0 Then

                If BallsToTarg = 25 And BC = 8 Then
                    NextGioc()
                    Exit Sub
                End If

                If BallsToTarg = 23 And (BC > 8 Or BC = 8) Then
                    NextGioc()
                    Exit Sub
                End If

                If BallsToTarg = 24 And (BC < 8 Or BC = 8) Then
                    NextGioc()
                    Exit Sub
                End If

                For Ia = Pcn To Pcn + 6
                    If BallsInGame(Ia) And b(Ia).InBuca > 0 Then
                        NextGioc()
                        Exit Sub

                    End If
                Next

                For Ia = Pcl To Pcl + 6
                    If BallsInGame(Ia) And b(Ia).InBuca > 0 Then Exit Sub
                Next
                NextGioc()
                Exit Sub
            End If

            If b(0).InBuca = 0 Then

                If BallsToTarg <> 8 Or BC <> 8 Then GoTo Persa

                For Ff = Pcl To Pcl + 6
                    If b(Ff).InBuca = 0 Then GoTo Persa
                Next
                GiocatoreWinner = TurnoGiocatore
                Exit Sub
            End If
Persa:
            GiocatoreWinner = TurnoGiocatore Xor 1
        End If
    End Sub


    ''' <summary>
    ''' Snooker-branch rules. A pocketed cue ball gives 4 points to the opponent and passes the
    ''' turn. Otherwise Gioco4e judges a red-on shot (target 16) and Gioco4d a colour-on shot
    ''' (target 26). In the colours-in-order phase Gioco4c judges the shot and nothing is
    ''' re-spotted. In the other cases, pocketed colours 16 to 21 return to their spots, and once
    ''' the reds are all down play switches to colours in order.
    ''' </summary>
    Private Sub Gioco4(ByRef BC, ByRef IsEndRed, ByRef NumRedInb, ByRef IsColInb, ByRef InbCOK, ByRef IsFalC)
        Dim PF As Integer

        IRedF(IsEndRed)

        If b(0).InBuca > 0 Then
            PuntiGiocatore(TurnoGiocatore Xor 1) += 4 'FALLO
            NextGioc()

        Else


            If BallsToTarg = 16 Then Gioco4e(BC, PF, NumRedInb, IsColInb, IsEndRed)
            If BallsToTarg = 26 Then Gioco4d(BC, IsEndRed, InbCOK)
            If IsFcolori Then
                IsRed = False
                Gioco4c(BC, PF, IsFalC, InbCOK)
                Exit Sub
            End If

        End If


        If IsFcolori Then
            IsRed = False

            Exit Sub

        End If


        Dim PFX, yyc As Integer

        PFX = 225
        yyc = 242

        If b(16).InBuca > 0 Then
            b(16).InBuca = 0
            b(16).x = 570
            b(16).y = yyc - 80
        End If

        If b(17).InBuca > 0 Then
            b(17).InBuca = 0
            b(17).x = 570
            b(17).y = yyc + 80
        End If

        If b(18).InBuca > 0 Then
            b(18).InBuca = 0
            b(18).x = 570
            b(18).y = yyc
        End If

        If b(19).InBuca > 0 Then
            b(19).InBuca = 0
            b(19).x = 398
            b(19).y = yyc
        End If

        If b(20).InBuca > 0 Then
            b(20).InBuca = 0
            b(20).x = PFX + 21
            b(20).y = yyc
        End If


        If b(21).InBuca > 0 Then
            b(21).InBuca = 0
            b(21).x = PFX - 110
            b(21).y = yyc
        End If

        If IsEndRed = True Then IsFcolori = True

    End Sub

    ''' <summary>
    ''' Foul value of ball BC: its value BC - 14, with a minimum of 4. So ball 20 costs 6 and ball
    ''' 17 costs 4.
    ''' </summary>
    Private Sub Gioco4b(ByVal BC, ByRef PF)
        PF = BC - 14
        If PF < 4 Then PF = 4

    End Sub

    ''' <summary>
    ''' Colours in order. The ball on is BallsToTarg - 1, since TargetBall stores the colour's index
    ''' plus 1. A wrong first ball, or another colour potted, gives the foul value to the opponent.
    ''' If the right ball is not potted, the turn passes. If it is potted, it scores BC - 14 for the
    ''' shooter, or for the opponent during the tie play-off.
    ''' </summary>
    Private Sub Gioco4c(ByRef BC, ByRef PF, ByRef IsFalC, ByRef InbCOK)


        If (BallsToTarg - 1 <> BC) Or (IsFalC = True) Then
            Gioco4b(BC, PF)
            PuntiGiocatore(TurnoGiocatore Xor 1) += PF

            NextGioc()
        Else

            If (BallsToTarg - 1 = BC) And (InbCOK = False) Then
                NextGioc()
            End If

            If (BallsToTarg - 1 = BC) And (InbCOK = True) And Not NotInbuca Then
                PuntiGiocatore(TurnoGiocatore) += BC - 14
                BreakGiocatore(TurnoGiocatore) += BC - 14
            End If

            If (BallsToTarg - 1 = BC) And (InbCOK = True) And NotInbuca Then
                PuntiGiocatore(TurnoGiocatore Xor 1) += BC - 14
                BreakGiocatore(TurnoGiocatore Xor 1) += BC - 14
            End If
        End If

    End Sub


    ''' <summary>
    ''' Colour on. A red first passes the turn. A colour first that fell cleanly scores BC - 14
    ''' (ball 16 is worth 2, ball 21 is worth 7) and puts a red on next. Otherwise the turn passes.
    ''' </summary>
    Private Sub Gioco4d(ByVal BC, ByRef IsEndRed, ByRef InbCOK)
        If BC <= 15 Then
            NextGioc()
            IRedF(IsEndRed)
        End If

        If (BC >= 16) And (BC <= 21) And (InbCOK = True) Then
            PuntiGiocatore(TurnoGiocatore) += BC - 14
            BreakGiocatore(TurnoGiocatore) += BC - 14
            IsRed = True
        Else
            NextGioc()
        End If

    End Sub

    ''' <summary>
    ''' Red on. A colour first gives its foul value to the opponent. With a red first, nothing
    ''' potted passes the turn. Reds potted without a colour score one point each and put a colour
    ''' on next; a colour potted as well passes the turn with a red on.
    ''' </summary>
    Private Sub Gioco4e(ByVal BC, ByRef PF, ByRef NumRedInb, ByRef IsColInb, ByRef IsEndRed)
        If BC > 15 Then
            Gioco4b(BC, PF)
            PuntiGiocatore(TurnoGiocatore Xor 1) += PF
            NextGioc()
        Else

            If (NumRedInb = 0) Then
                NextGioc()
            Else

                If (IsColInb = False) Then
                    PuntiGiocatore(TurnoGiocatore) += NumRedInb
                    BreakGiocatore(TurnoGiocatore) += NumRedInb
                    IsRed = False
                    IsEndRed = False
                End If

                If (IsColInb = True) Then
                    NextGioc()
                    IsRed = True
                End If
            End If
        End If

    End Sub


    ''' <summary>
    ''' Books a foul. In games 0 and 1 it adds to the count. In the snooker branch it gives 4 points
    ''' to the opponent and, if no red is left, enters the colours phase.
    ''' </summary>
    Private Sub FalloGioc(ByRef IsEndRed)

        If SelGame = 0 Or SelGame = 1 Then
            FalliGiocatore(TurnoGiocatore) += 1
        End If

        If SelGame = 3 Then

            IRedF(IsEndRed)
            PuntiGiocatore(TurnoGiocatore Xor 1) += 4 'FALLO

            If IsEndRed = True Then IsFcolori = True

        End If

    End Sub


    ''' <summary>
    ''' IsEndRed becomes True only when balls 1 to 15 are all pocketed.
    ''' </summary>
    Private Sub IRedF(ByRef IsEndRed)
        Dim Ct As Integer
        IsEndRed = True
        For Ct = 1 To 15
            If b(Ct).InBuca = 0 Then IsEndRed = False
        Next
    End Sub

    ''' <summary>
    ''' Appends every ball that fell on this shot to the shooter's pot list, after the entries
    ''' already there. Idb returns the next free slot.
    ''' </summary>
    Private Sub SetBB(ByRef Idb)
        Dim In1 As Integer

        Idb = 0

        While BilieImbucateGioc(TurnoGiocatore, Idb) > 0
            Idb += 1
        End While
        For In1 = 1 To NumBalls
            If BallsInGame(In1) And b(In1).InBuca > 0 Then
                BilieImbucateGioc(TurnoGiocatore, Idb) = In1
                Idb += 1
            End If
        Next
    End Sub

    ''' <summary>
    ''' Passes the turn and zeroes both breaks. In the snooker branch the incoming player is on a
    ''' red.
    ''' </summary>
    Private Sub NextGioc()
        BreakGiocatore(TurnoGiocatore) = 0
        TurnoGiocatore = TurnoGiocatore Xor 1
        BreakGiocatore(TurnoGiocatore) = 0

        If SelGame = 3 Then
            IsRed = True
        End If

    End Sub

    ''' <summary>
    ''' Handles the human shot command. With the cue ball in hand it only confirms the placement.
    ''' Otherwise the touch logs are cleared and the shot starts at the current aim and power.
    ''' </summary>
    Private Sub TiroGiocatore()
        Dim vx11, vy11, Pwd As Single

        If PosCueBall Then
            PosCueBall = False
            Exit Sub
        End If

        ResetTocchi()

        VelTiroGiocatore(vx11, vy11, Pwd)

        MakeShoot(vx11, vy11, Pwd)


    End Sub

    ''' <summary>
    ''' The cue ball's starting velocity for the shot of the player on turn, which MakePreTiro
    ''' traces too.
    ''' </summary>
    Private Sub VelTiroGiocatore(ByRef vx11 As Single, ByRef vy11 As Single, ByRef Pwd As Single)
        Dim Lati, Lato, opp As Single

        ' The velocity is power divided by KPowShot along the unit vector to the aim point, so
        ' power 80 gives speed 1.6. A zero vector gives no velocity.
        Lato = XPt - b(0).x
        opp = YPt - b(0).y

        Lati = Math.Sqrt(Lato ^ 2 + opp ^ 2)

        If Lati <> 0 Then
            Pwd = PowerShotGiocatore(TurnoGiocatore) / KPowShot
            vx11 = Pwd * Lato / Lati
            vy11 = Pwd * opp / Lati
        Else
            vx11 = 0
            vy11 = 0
        End If

    End Sub

    ''' <summary>
    ''' Chooses and plays the computer's shot by trial. Each try copies b into SvB, picks a
    ''' direction and speed, and runs the physics on SvB with IsTiroCPU set until everything stops.
    ''' A try is rejected as soon as the first ball hit is wrong or too many cushions came before
    ''' it. A try that touches nothing, or whose outcome the per-game check refuses, is also
    ''' rejected. After LivelloCPU's number of tries the search moves to a wider stage (Inquad):
    ''' stage 1 aims near the target and higher stages aim at random. Above stage 3 any outcome
    ''' passes, and above stage 5 any first hit. The chosen velocity is then played with MakeShoot
    ''' on b.
    ''' </summary>
    Public Sub TiroCPU()
        Dim Imbucata, Livello, Pm, Ici, Vstp, MaxTent, Inquad, Alza As Integer
        Dim Spin As Long
        Dim PrimoToccoOK, Sbil As Boolean
        Dim Angh, Angl, rif, rm, Vel, vx11, vy11, xSP, ySP, lato, opp, ydy, InMotion As Single

        Randomize()

        TargetBall()

        ' With the cue ball in hand, the turn only ends the placement; the cue ball stays where
        ' NextShoot put it.
        If PosCueBall Then

            PosCueBall = False

            Exit Sub
        End If

        Vstp = 0

        Livello = LivelloCPU(TurnoGiocatore)

        If Livello = 1 Then MaxTent = 5
        If Livello = 2 Then MaxTent = 10
        If Livello = 3 Then MaxTent = 20
        If Livello = 4 Then MaxTent = 50
        If Livello = 5 Then MaxTent = 100


        ' Snapshot of the balls on the table, against which the checks count this trial's pots.
        For ii As Integer = 0 To 21
            BInGioco(ii) = b(ii).InBuca = 0
        Next

        ' Imbucata is the ball to aim at. It is the stored target, or the first colour still up in
        ' the colours phase; in eight-ball with groups it is the first own ball still up, or the 8
        ' once the group is cleared.
        Imbucata = BiliaDaColpireGioc(TurnoGiocatore)

        If SelGame = 3 And IsFcolori Then
            For Ic As Integer = 16 To 21
                If b(Ic).InBuca = 0 Then
                    Imbucata = Ic : Exit For
                End If
            Next
        End If

        Inquad = 1

        ' Eight-ball and the reds phase of the snooker branch start at stage 2, with random aims.
        If SelGame = 2 Then
            Inquad = 2
            If Gioc1PM = -1 Then
            Else

                Imbucata = 0
                Pm = Gioc1PM

                If TurnoGiocatore = 1 Then Pm = Pm Xor 1
                If Pm = 0 Then Ici = 1 Else Ici = 9


                For Ict As Integer = Ici To Ici + 6
                    If b(Ict).InBuca = 0 Then GoTo TTi
                Next
                Imbucata = 8

            End If

TTi:
        End If

        If (SelGame = 3) And (Not IsFcolori) Then Inquad = 2

        IsTiroCPU = True

        ResetTocchi()

        Spin = 0

        ' Direction from the cue ball to the target, with atan's quadrant restored.
        lato = b(Imbucata).x - b(0).x
        opp = b(Imbucata).y - b(0).y

        If lato <> 0 Then
            ydy = opp / lato
        End If
        If lato = 0 And opp = 0 Then ydy = 0

        Angh = Math.Atan(ydy)

        If lato < 0 Then Angh += Math.PI


        '///////////////////////////////

TTX:
        ProvaCPU = CShort(Spin)
        PrimoToccoOK = True
        Sbil = False

        Spin += 1

        Application.DoEvents()

        ' Every try starts from the real layout.
        For ii As Integer = 0 To 21
            SvB(ii) = b(ii)
        Next

        Vstp += 1
        ' Vstp counts the tries in the current stage; after MaxTent of them, the stage goes up.
        If Vstp > MaxTent Then Vstp = 0 : Inquad += 1

        If Inquad = 1 Then

            ' Stage 1 aims at a point up to 20 units to either side of the target, across the line
            ' to it. The speed grows with the distance plus a random part: at distance 100, Vel is
            ' 1.571 plus up to 4.
            rm = Rnd() * 41 - 20

            rif = Angh + Math.PI / 2
            xSP = SvB(Imbucata).x + rm * Math.Cos(rif)
            ySP = SvB(Imbucata).y + rm * Math.Sin(rif)

            lato = xSP - SvB(0).x
            opp = ySP - SvB(0).y

            If lato <> 0 Then ydy = opp / lato
            If lato = 0 And opp = 0 Then ydy = 0

            Angl = Math.Atan(ydy)

            If lato < 0 Then Angl += Math.PI
            'distanza pallone lungo
            Vel = (Math.Sqrt(lato ^ 2 + opp ^ 2) + 120) / 140 + Rnd() * 4

        End If

        If Inquad >= 2 Then


            ' Higher stages aim in any direction. A break aims at π, toward the rack, within ±0.01
            ' radians.
            Angl = Rnd() * Math.PI * 2

            If SelGame >= 0 And TiroApertura Then Angl = Math.PI + Rnd() * 0.02 - 0.01

            Vel = 6 + Rnd() * 3

            If SelGame >= 2 Then Vel = 4 + Rnd() * 4

        End If

        ' Break speeds, in a narrow band in the snooker branch.
        If TiroApertura Then

            Vel = 7 + Rnd() * 2


            If SelGame = 3 Then
                Vel = 5.79 + Rnd() * 0.02
            End If

        End If

        ' Vel is capped at 8 and divided by 5, so the cue ball's speed is at most 1.6, which the
        ' power display shows as 80 after the shot.
        If Vel > 8 Then
            Vel = 8
        End If

        Vel /= 5

        vx11 = Math.Cos(Angl) * Vel
        vy11 = Math.Sin(Angl) * Vel

        SvB(0).Vx = vx11
        SvB(0).Vy = vy11


        ' The same per-step physics as MoveBalls, run on SvB, without the display roll.
        While True
            InMotion = 0

            For Ict As Integer = 0 To 1

                'Move, handle friction, spin, etc. all objects

                For In1 As Integer = 0 To NumBalls
                    If SvB(In1).InBuca > 0 Then Continue For

                    With SvB(In1)
                        HandleFriction(SvB(In1))

                        SpondeGanasciBuche(CShort(In1), SvB(In1))


                        For In2 As Integer = 0 To NumBalls
                            If SvB(In2).InBuca > 0 Then Continue For

                            If In1 <> In2 Then
                                'Do collision detection between this object and all other objects

                                Bx1 = CShort(In2)
                                Bx2 = CShort(In1)

                                ChangeVelocities(SvB(In2), SvB(In1))
                            End If
                        Next

                        'Now everything is ready to move

                        .x = .Vx + .x 'Both in pixels only for velocity
                        .y = .Vy + .y
                        InMotion += (.Vx ^ 2 + .Vy ^ 2) * 0.5 * .Mass
                    End With

                Next
            Next


            If InMotion = 0 Then Exit While

            'Primo colpo
            If SelGame = 0 Or SelGame = 1 Then
                TiroCPUa12(CShort(Imbucata), PrimoToccoOK)

            End If

            If SelGame = 2 Then TiroCPUa3(Imbucata, PrimoToccoOK)

            If SelGame = 3 Then TiroCPUa4(Imbucata, PrimoToccoOK)


            ' Cushions before the first ball must stay below the stage number. From stage 6 on,
            ' any first hit is kept.
            If SvB(0).Sponde >= Inquad Then PrimoToccoOK = False
            If Inquad > 5 Then PrimoToccoOK = True

            If Not PrimoToccoOK Then GoTo TTX
        End While


        ' A try that touched no ball, or only cushions, is dropped.
        If SvB(0).Tocco1 = 255 Or (SvB(0).Tocco1 = 100 And SvB(0).Tocco2 = 255) Then GoTo TTX


        If SelGame = 0 Then TiroCPUb12(Imbucata, Sbil, Inquad, 9)
        If SelGame = 1 Then TiroCPUb12(Imbucata, Sbil, Inquad, 15)
        If SelGame = 2 Then TiroCPUb3(Imbucata, Sbil)
        If SelGame = 3 Then TiroCPUb4(Alza, Imbucata, Sbil)

        ' Stage 4 and above accepts any outcome. Even so, a potted cue ball, and in eight-ball an
        ' early 8, are still refused at random above level 2 or 3.
        If Inquad > 3 Then Sbil = True
        If SvB(0).InBuca > 0 And (Livello > (2 + Int(Rnd(1) * 2))) Then Sbil = False
        If SelGame = 2 And Imbucata <> 8 And SvB(8).InBuca > 0 And (Livello > (2 + Int(Rnd(1) * 2))) Then Sbil = False
        If Sbil = False Then GoTo TTX

        MakeShoot(vx11, vy11, Vel)

        ' The power display shows the chosen speed as power.
        PowerShotGiocatore(TurnoGiocatore) = Vel * KPowShot

    End Sub

    ''' <summary>
    ''' Rejects the try when the cue ball's first ball, hit directly or after a cushion, is not BC.
    ''' </summary>
    Private Sub TiroCPUa12(ByVal BC As Short, ByRef PrimoToccoOK As Boolean)
        If (SvB(0).Tocco1 < 100 And SvB(0).Tocco1 <> BC) Or (SvB(0).Tocco1 = 100 And SvB(0).Tocco2 < 255 And SvB(0).Tocco2 <> BC) Then
            PrimoToccoOK = False
        End If

    End Sub

    ''' <summary>
    ''' Eight-ball first-hit check. When BC is not the 8: on an open table the 8 may not be hit
    ''' first, and with groups the first ball must be in the shooter's group. When BC is the 8, it
    ''' must be hit first.
    ''' </summary>
    Private Sub TiroCPUa3(ByVal BC, ByRef PrimoToccoOK)
        Dim Pm, Pcl As Short

        If TiroApertura Then PrimoToccoOK = True

        If BC <> 8 Then

            If Gioc1PM = -1 Then
                If (SvB(0).Tocco1 < 100 And SvB(0).Tocco1 = 8) Or (SvB(0).Tocco1 = 100 And SvB(0).Tocco2 < 255 And SvB(0).Tocco2 = 8) Then
                    PrimoToccoOK = False
                End If
            End If

            If Gioc1PM = -1 Then Exit Sub

            Pm = Gioc1PM
            If TurnoGiocatore = 1 Then Pm = Pm Xor 1
            If Pm = 0 Then Pcl = 1 Else Pcl = 9

            If (SvB(0).Tocco1 < 100 And (SvB(0).Tocco1 < Pcl Or SvB(0).Tocco1 > Pcl + 6)) Or _
                (SvB(0).Tocco1 = 100 And SvB(0).Tocco2 < 255 And (SvB(0).Tocco2 < Pcl Or SvB(0).Tocco2 > Pcl + 6)) Then
                PrimoToccoOK = False

            End If
            Exit Sub
        End If

        If (SvB(0).Tocco1 < 100 And SvB(0).Tocco1 <> BC) Or (SvB(0).Tocco1 = 100 And SvB(0).Tocco2 < 255 And SvB(0).Tocco2 <> BC) Then
            PrimoToccoOK = False
        End If
    End Sub

    ''' <summary>
    ''' Snooker-branch first-hit check. A break must first hit a ball numbered up to 15. In the
    ''' colours phase the first ball must be BC. In the reds phase, a colour first is wrong when a
    ''' red is on, and a red first is wrong when a colour is on.
    ''' </summary>
    Private Sub TiroCPUa4(ByVal BC, ByRef PrimoToccoOK)

        If TiroApertura And SvB(0).Tocco1 <= 15 Then
            PrimoToccoOK = True

        End If

        If TiroApertura Then Exit Sub

        If IsFcolori Then

            If (SvB(0).Tocco1 < 100 And SvB(0).Tocco1 <> BC) Or (SvB(0).Tocco1 = 100 And SvB(0).Tocco2 < 255 And SvB(0).Tocco2 <> BC) Then
                PrimoToccoOK = False
            End If

        Else

            If IsRed Then
                If (SvB(0).Tocco1 < 100 And SvB(0).Tocco1 > 15) Or (SvB(0).Tocco1 = 100 And SvB(0).Tocco2 < 255 And SvB(0).Tocco2 > 15) Then
                    PrimoToccoOK = False
                End If

            End If

            If Not IsRed Then
                If (SvB(0).Tocco1 < 100 And SvB(0).Tocco1 < 16) Or (SvB(0).Tocco1 = 100 And SvB(0).Tocco2 < 255 And SvB(0).Tocco2 < 16) Then
                    PrimoToccoOK = False
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Accepts a nine-ball or fifteen-ball try when any of balls 1 to NZ fell in the simulation. It
    ''' also accepts one where the target fell with fewer cushion touches than ShootMode or
    ''' ShootMode + 1. A break is always accepted.
    ''' </summary>
    Private Sub TiroCPUb12(ByRef BC, ByRef TiroCPUOK, ByVal ShootMode, ByVal NZ)
        Dim i

        If TiroApertura Then
            TiroCPUOK = True
            Exit Sub
        End If

        For i = 1 To NZ
            If BInGioco(i) And SvB(i).InBuca > 0 Then TiroCPUOK = True
        Next

        If SvB(BC).InBuca > 0 And SvB(BC).SpondeTot < (ShootMode + Int(Rnd() * 2)) Then TiroCPUOK = True

    End Sub


    ''' <summary>
    ''' Accepts an eight-ball try on a break, on a pot of the 8 when the 8 is the target, or on a
    ''' pot from the shooter's group. It refuses the try when an opponent ball fell or the 8 fell
    ''' early. On an open table any pot passes unless the 8 fell.
    ''' </summary>
    Private Sub TiroCPUb3(ByRef BC, ByRef TiroCPUOK)
        Dim Pm, Pc As Short 'PC = Pallino compreso
        Dim Ic As Integer

        If TiroApertura Then
            TiroCPUOK = True
            Exit Sub
        End If


        If Gioc1PM = -1 Then

        Else
            If BC = 8 Then
                If SvB(8).InBuca > 0 Then TiroCPUOK = True
            End If


            Pm = Gioc1PM

            If TurnoGiocatore = 1 Then Pm = Pm Xor 1
            If Pm = 0 Then Pc = 1 Else Pc = 9

            For Ic = Pc To Pc + 6
                If BInGioco(Ic) And SvB(Ic).InBuca > 0 Then TiroCPUOK = True
            Next

            If Pm = 0 Then Pc = 9 Else Pc = 1

            For Ic = Pc To Pc + 6
                If BInGioco(Ic) And SvB(Ic).InBuca > 0 Then TiroCPUOK = False
            Next


            If BC <> 8 And SvB(8).InBuca > 0 Then TiroCPUOK = False
            Exit Sub
        End If

        For Ic = 1 To 15
            If BInGioco(Ic) And SvB(Ic).InBuca > 0 Then TiroCPUOK = True
        Next

        If SvB(8).InBuca > 0 Then
            TiroCPUOK = False
        End If

    End Sub

    ''' <summary>
    ''' Snooker-branch outcome check. A break passes only if the simulated cue ball stops with x
    ''' above 570 and y between 160 and 330. In the colours phase the target must fall alone, and
    ''' during the tie play-off the try passes exactly when ball 8 stays up. In the reds phase with
    ''' a red on, a red must fall with no colour. With a colour on, the first ball hit (BB) must
    ''' fall alone.
    ''' </summary>
    Private Sub TiroCPUb4(ByRef BB, ByRef BC, ByRef TiroCPUOK)
        Dim Ic As Integer

        If TiroApertura And SvB(0).x > 570 And SvB(0).y > 160 And SvB(0).y < 330 Then
            TiroCPUOK = True
        End If


        If TiroApertura Then Exit Sub

        If IsFcolori Then

            If BInGioco(BC) And SvB(BC).InBuca > 0 Then TiroCPUOK = True

            For Ic = 1 To 21
                If Ic <> BC Then
                    If BInGioco(Ic) And SvB(Ic).InBuca > 0 Then TiroCPUOK = False
                End If
            Next

            If NotInbuca Then
                If SvB(8).InBuca > 0 Then TiroCPUOK = False
            End If

            If NotInbuca Then
                If SvB(8).InBuca = 0 Then TiroCPUOK = True
            End If

        Else
            If IsRed Then
                For Ic = 1 To 15
                    If BInGioco(Ic) And SvB(Ic).InBuca > 0 Then TiroCPUOK = True
                Next

                For Ic = 16 To 21
                    If BInGioco(Ic) And SvB(Ic).InBuca > 0 Then TiroCPUOK = False
                Next

            Else

                BB = SvB(0).Tocco1
                If BB = 100 Then BB = SvB(0).Tocco2

                If SvB(BB).InBuca > 0 Then TiroCPUOK = True

                For Ic = 1 To 21
                    If Ic <> BB Then
                        If BInGioco(Ic) And SvB(Ic).InBuca > 0 Then TiroCPUOK = False
                    End If
                Next
            End If

        End If

    End Sub


    ''' <summary>
    ''' Sets the target code of the player on turn, and 0 for the other player. In games 0 and 1 it
    ''' is the lowest ball still up, or 0 if none is. In eight-ball it is 25 on an open table, 23 or
    ''' 24 while the shooter's low or high group has a ball up, and then 8. In the snooker branch it
    ''' is, in the colours phase, the index of the first colour still up plus 1; otherwise 16 when a
    ''' red is on and 26 when a colour is on.
    ''' </summary>
    Private Sub TargetBall()
        Dim Pm, Np, Ic, Ido As Integer

        Np = 0


        If SelGame = 0 Or SelGame = 1 Then
            For Ic = 1 To NumBalls


                If b(Ic).InBuca = 0 Then
                    Np = Ic
                    Exit For
                End If
            Next
        End If

        If SelGame = 2 Then

            If Gioc1PM = -1 Then
                Np = 25
            Else

                Pm = Gioc1PM
                If TurnoGiocatore = 1 Then Pm = Pm Xor 1
                If Pm = 0 Then Ido = 1 Else Ido = 9

                Np = 8
                For Ic = Ido To Ido + 6
                    If b(Ic).InBuca = 0 Then
                        If Pm = 0 Then Np = 23
                        If Pm = 1 Then Np = 24
                        Exit For
                    End If
                Next

            End If
        End If

        If SelGame = 3 Then
            If IsFcolori Then
                Ic = 16
                While Ic <= 21
                    If b(Ic).InBuca = 0 Then Np = Ic + 1 : Exit While
                    Ic = Ic + 1
                End While
            Else
                If IsRed Then
                    Np = 16
                Else
                    Np = 26
                End If
            End If

        End If

        BiliaDaColpireGioc(TurnoGiocatore) = Np
        BiliaDaColpireGioc(TurnoGiocatore Xor 1) = 0


    End Sub

    ''' <summary>
    ''' Stops balls 0 to 21 and empties their touch logs (255) and cushion counts, ready for a shot
    ''' or a trial.
    ''' </summary>
    Private Sub ResetTocchi()
        Dim CT As Integer

        For CT = 0 To 21
            b(CT).Vx = 0
            b(CT).Vy = 0
            b(CT).Tocco1 = 255
            b(CT).Tocco2 = 255
            b(CT).Tocco3 = 255
            b(CT).Sponde = 0
            b(CT).SpondeTot = 0
        Next
    End Sub

    ''' <summary>
    ''' Strikes the cue ball with velocity (IX, IY) and speed Vl. The shot angle becomes the aim, so
    ''' the cue is drawn along it. The break, in-hand and simulation flags are cleared, and SeqShoot
    ''' 0 makes LoopGame judge the shot once the balls stop. The cue stroke starts with IDistStecca
    ''' = 3 + Vl/2.2 (3.727 at speed 1.6), and the balls move only after it ends. The target and the
    ''' balls on the table are recorded for the rules.
    ''' </summary>
    Private Sub MakeShoot(ByVal IX As Single, ByVal IY As Single,
                          ByVal Vl As Single)

        Dim int1 As Integer

        b(0).Vx = IX
        b(0).Vy = IY

        Dim rtt As Single

        If IX <> 0 Then rtt = IY / IX
        If IX = 0 And IY = 0 Then rtt = 0

        AngSt = Math.Atan(rtt)

        If IX < 0 Then AngSt += Math.PI

        APt = AngSt

        Xst = CInt(b(0).y)
        Yst = CInt(b(0).x)

        IsTiroCPU = False
        SimShot = False
        TiroApertura = False
        PosCueBall = False
        SeqShoot = 0

        DistStecca = 0
        IDistStecca = 3 + (Vl / 2.2)

        IsDrawStecca = True

        ' TargetBall runs before BallsToTarg is copied, so the target matches the layout the shot
        ' starts from.
        TargetBall()

        BallsToTarg = BiliaDaColpireGioc(TurnoGiocatore)

        For int1 = 0 To 21


            If b(int1).InBuca = 0 Then BallsInGame(int1) = True Else BallsInGame(int1) = False

        Next

        PreTiro = False

        ' One-element arrays make DrawPreTiro draw nothing until the next prediction.
        ReDim DrawLinesB(0)
        ReDim DrawLines1(0)

    End Sub

    ''' <summary>
    ''' Converts table x to screen pixels, at 3.6475 pixels per unit around x = 512. The cue ball's
    ''' spot at x = 61 lands at 734.5, and the end cushions at about 77 and 947.
    ''' </summary>
    Private Function GetCoordX(ByVal CC) As Single
        GetCoordX = 512 + CC * 3.6475
    End Function

    ''' <summary>
    ''' Converts table y to screen pixels around y = 296, flipped so that positive y goes up. The
    ''' cushion at y = 55.64 lands near 93.
    ''' </summary>
    Private Function GetCoordY(ByVal CC) As Single
        GetCoordY = 296 - CC * 3.6475
    End Function

    ''' <summary>
    ''' Draws the predicted cue-ball path in the cue ball's colour and the first object ball's path
    ''' in that ball's colour. A Line object is made and released each frame. Nothing is drawn once
    ''' the game is won.
    ''' </summary>
    Public Sub DrawPreTiro()
        If GiocatoreWinner < 255 Then
            Exit Sub
        End If

        Dim line As New SlimDX.Direct3D9.Line(Device)
        line.Width = 2


        If DrawLinesB.GetUpperBound(0) > 0 Then
            'Only draw line if there are any points
            line.Draw(DrawLinesB, b(0).Colore)

        End If

        If DrawLines1.GetUpperBound(0) > 0 Then

            'Only draw line if there are any points
            line.Draw(DrawLines1, b(ballst(1)).Colore)

        End If

        line.Dispose()
    End Sub

    ''' <summary>
    ''' Traces the shot that TiroGiocatore would make now through the game's own physics, with
    ''' PreTiro set, and then puts every ball back as it was. The first pass finds the first ball
    ''' the cue ball touches (ballst(1), 0 for none), which ChangeVelocities needs to take the cut
    ''' angle CollAng2 in the second pass. That pass records, in screen pixels, where the cue ball
    ''' and ballst(1) start, turn and stop.
    ''' </summary>
    Private Sub MakePreTiro()
        Dim Salva(26) As ObjectB
        Dim Pwd, Vx0, Vy0, Vx1, Vy1, InMotion As Single

        ' The layout is saved so that each pass, and the end, can restore it.
        b.CopyTo(Salva, 0)
        PreTiro = True
        ' Set to 0 on the first pass, so both point lists follow the cue ball until the first ball
        ' hit is known.
        ballst(1) = 0

        For Pass As Integer = 0 To 1
            ResetTocchi()
            CollAng = 0
            ' The real shot velocity, written straight onto the cue ball.
            VelTiroGiocatore(b(0).Vx, b(0).Vy, Pwd)

            Dim PtsB As New List(Of SlimDX.Vector2)
            Dim Pts1 As New List(Of SlimDX.Vector2)
            AddPuntoPreTiro(PtsB, 0)
            AddPuntoPreTiro(Pts1, ballst(1))

            Do
                ' Velocities before the step, which Svolta compares with those after it.
                Vx0 = b(0).Vx : Vy0 = b(0).Vy
                Vx1 = b(ballst(1)).Vx : Vy1 = b(ballst(1)).Vy

                ' The real physics step. BiliaInBuca books nothing while PreTiro is set, and on
                ' the second pass ChangeVelocities records the cut angle.
                InMotion = MoveBalls()

                If Svolta(Vx0, Vy0, b(0)) Then AddPuntoPreTiro(PtsB, 0)
                If Svolta(Vx1, Vy1, b(ballst(1))) Then AddPuntoPreTiro(Pts1, ballst(1))
                ' The first pass ends once the cue ball has touched a ball.
            Loop While InMotion > 0 And (Pass = 1 Or b(0).Tocco1 = 255 Or (b(0).Tocco1 = 100 And b(0).Tocco2 = 255))

            DrawLinesB = PtsB.ToArray()
            DrawLines1 = Pts1.ToArray()

            If Pass = 0 Then
                ' Tocco1 is 100 for a cushion first; then Tocco2 is the first ball, or 255.
                ballst(1) = b(0).Tocco1
                If ballst(1) = 100 Then ballst(1) = b(0).Tocco2
                If ballst(1) > 100 Then ballst(1) = 0
            End If

            ' Restores the layout, undoing every move and pot of the pass.
            Salva.CopyTo(b, 0)
        Next

        ' With no ball hit, only the cue-ball path is kept.
        If ballst(1) = 0 Then ReDim DrawLines1(0)

        PreTiro = False
        ' The simulation may have refreshed the targets from its own outcome, so they are
        ' recomputed from the restored layout.
        TargetBall()

    End Sub

    ''' <summary>
    ''' Adds ball i's position in screen pixels.
    ''' </summary>
    Private Sub AddPuntoPreTiro(ByVal Pts As List(Of SlimDX.Vector2), ByVal i As Integer)
        Pts.Add(New SlimDX.Vector2(GetCoordX(b(i).x), GetCoordY(b(i).y)))
    End Sub

    ''' <summary>
    ''' True when ball P, which moved at (Vx, Vy) before the last step, has stopped or turned.
    ''' </summary>
    Private Function Svolta(ByVal Vx As Single, ByVal Vy As Single, ByVal P As ObjectB) As Boolean
        ' A stopped previous velocity adds no point. A dot product of 0 or less means the ball
        ' stopped or reversed. Otherwise a cross product above 0.001 times the old speed squared
        ' means it turned, by about 0.06 degrees at equal speed. Friction alone never adds points.
        ' Going from (1, 0) to (0.99, 0.002), the cross product of 0.002 passes 0.001.
        If Vx = 0 And Vy = 0 Then Return False
        Return Vx * P.Vx + Vy * P.Vy <= 0 Or Math.Abs(Vx * P.Vy - Vy * P.Vx) > 0.001 * (Vx * Vx + Vy * Vy)
    End Function

    ''' <summary>
    ''' Draws the line of aim, from the cue ball to the aim point, over the frame.
    ''' </summary>
    Private Sub ShotLine()
        Dim line As New SlimDX.Direct3D9.Line(Device)
        line.Width = 2

        line.Draw(New SlimDX.Vector2() {New SlimDX.Vector2(GetCoordX(b(0).x), GetCoordY(b(0).y)),
                                        New SlimDX.Vector2(GetCoordX(XPt), GetCoordY(YPt))}, b(0).Colore)

        line.Dispose()
    End Sub


    ''' <summary>
    ''' Lays out nine-ball. The cue ball goes to (61, 0), and a diamond runs from ball 1 at (-61, 0)
    ''' toward -x, with the 9 in the centre of the middle row. Rows are 5 units apart and balls 2.87
    ''' apart across, so neighbouring centres are about 5.77 apart, just over two radii of 2.86.
    ''' Then 51 random swaps shuffle balls 2 to 8; balls 1 and 9 are redrawn when picked, so they
    ''' keep their places.
    ''' </summary>
    Public Sub PrepBalls1()
        Dim dx1 As Integer
        Dim dy1 As Integer
        Dim lq As Integer
        Dim xa As Single
        Dim ya As Single
        Dim p1 As Integer
        Dim p2 As Integer
        Dim Lt As Double


        Lt = 2.87
        lq = 5


        NumBalls = 9

        dx1 = -61
        dy1 = 0

        b(0).x = 61
        b(0).y = dy1

        b(1).x = dx1
        b(1).y = dy1

        b(2).x = dx1 - lq
        b(2).y = dy1 - Lt

        b(3).x = dx1 - lq
        b(3).y = dy1 + Lt

        b(4).x = dx1 - lq * 2
        b(4).y = dy1 - Lt * 2

        b(9).x = dx1 - lq * 2
        b(9).y = dy1

        b(6).x = dx1 - lq * 2
        b(6).y = dy1 + Lt * 2

        b(7).x = dx1 - lq * 3
        b(7).y = dy1 - Lt

        b(5).x = dx1 - lq * 3
        b(5).y = dy1 + Lt

        b(8).x = dx1 - lq * 4
        b(8).y = dy1

        For Ct As Integer = 0 To 50 'newball

TTc:        p1 = CInt(Int(Rnd(1) * 9) + 1)

            If p1 = 1 Or p1 = 9 Then GoTo TTc


TTd:        p2 = CInt(Int(Rnd(1) * 9) + 1)

            If p2 = 1 Or p2 = 9 Then GoTo TTd

            xa = b(p1).x
            b(p1).x = b(p2).x
            b(p2).x = xa

            ya = b(p1).y
            b(p1).y = b(p2).y
            b(p2).y = ya


        Next

    End Sub

    ''' <summary>
    ''' Lays out the fifteen-ball triangle of five rows with the same spacing. The shuffle skips
    ''' balls 1, 2 and 3, so 1 stays at the front and 2 and 3 stay at the back corners.
    ''' </summary>
    Public Sub PrepBalls2()
        Dim dx1 As Integer
        Dim dy1 As Integer
        Dim lq As Integer
        Dim xa As Single
        Dim ya As Single
        Dim p1 As Integer
        Dim p2 As Integer
        Dim Lt As Double

        Lt = 2.87
        lq = 5


        NumBalls = 15

        dx1 = -61
        dy1 = 0

        b(0).x = 61
        b(0).y = dy1

        b(1).x = dx1
        b(1).y = dy1

        b(11).x = dx1 - lq
        b(11).y = dy1 - Lt

        b(15).x = dx1 - lq
        b(15).y = dy1 + Lt

        b(4).x = dx1 - lq * 2
        b(4).y = dy1 - Lt * 2

        b(5).x = dx1 - lq * 2
        b(5).y = dy1

        b(6).x = dx1 - lq * 2
        b(6).y = dy1 + Lt * 2

        b(7).x = dx1 - lq * 3
        b(7).y = dy1 - Lt * 3

        b(8).x = dx1 - lq * 3
        b(8).y = dy1 - Lt

        b(9).x = dx1 - lq * 3
        b(9).y = dy1 + Lt

        b(10).x = dx1 - lq * 3
        b(10).y = dy1 + Lt * 3

        b(2).x = dx1 - lq * 4
        b(2).y = dy1 - Lt * 4

        b(12).x = dx1 - lq * 4
        b(12).y = dy1 - Lt * 2

        b(13).x = dx1 - lq * 4
        b(13).y = dy1

        b(14).x = dx1 - lq * 4
        b(14).y = dy1 + Lt * 2

        b(3).x = dx1 - lq * 4
        b(3).y = dy1 + Lt * 4

        For Ct As Integer = 0 To 50


TTc:        p1 = CInt(Int(Rnd(1) * 15) + 1)

            If p1 = 1 Or p1 = 2 Or p1 = 3 Then GoTo TTc


TTd:        p2 = CInt(Int(Rnd(1) * 15) + 1)

            If p2 = 1 Or p2 = 2 Or p2 = 3 Then GoTo TTd

            xa = b(p1).x
            b(p1).x = b(p2).x
            b(p2).x = xa

            ya = b(p1).y
            b(p1).y = b(p2).y
            b(p2).y = ya

        Next


    End Sub

    ''' <summary>
    ''' Lays out the eight-ball triangle with the 8 in the centre of the third row. It shuffles
    ''' every ball but the 8 and opens the table for groups (Gioc1PM = -1).
    ''' </summary>
    Public Sub PrepBalls3()
        Dim dx1 As Integer
        Dim dy1 As Integer
        Dim lq As Integer
        Dim xa As Single
        Dim ya As Single
        Dim p1 As Integer
        Dim p2 As Integer
        Dim Lt As Double

        Lt = 2.87
        lq = 5


        NumBalls = 15

        dx1 = -61
        dy1 = 0

        b(0).x = 61
        b(0).y = dy1

        b(1).x = dx1
        b(1).y = dy1

        b(11).x = dx1 - lq
        b(11).y = dy1 - Lt

        b(15).x = dx1 - lq
        b(15).y = dy1 + Lt

        b(4).x = dx1 - lq * 2
        b(4).y = dy1 - Lt * 2

        b(5).x = dx1 - lq * 3
        b(5).y = dy1 - Lt

        b(6).x = dx1 - lq * 2
        b(6).y = dy1 + Lt * 2

        b(7).x = dx1 - lq * 3
        b(7).y = dy1 - Lt * 3

        b(8).x = dx1 - lq * 2
        b(8).y = dy1

        b(9).x = dx1 - lq * 3
        b(9).y = dy1 + Lt

        b(10).x = dx1 - lq * 3
        b(10).y = dy1 + Lt * 3


        b(2).x = dx1 - lq * 4
        b(2).y = dy1 - Lt * 4

        b(12).x = dx1 - lq * 4
        b(12).y = dy1 - Lt * 2

        b(13).x = dx1 - lq * 4
        b(13).y = dy1

        b(14).x = dx1 - lq * 4
        b(14).y = dy1 + Lt * 2

        b(3).x = dx1 - lq * 4
        b(3).y = dy1 + Lt * 4

        For Ct As Integer = 0 To 50

TTc:        p1 = CInt(Int(Rnd(1) * 15) + 1)

            If p1 = 8 Then GoTo TTc


TTd:        p2 = CInt(Int(Rnd(1) * 15) + 1)

            If p2 = 8 Then GoTo TTd

            xa = b(p1).x
            b(p1).x = b(p2).x
            b(p2).x = xa

            ya = b(p1).y
            b(p1).y = b(p2).y
            b(p2).y = ya

        Next
        Gioc1PM = -1

    End Sub

    ''' <summary>
    ''' Draws the scoreboard sprites: both players' panels, a bar for the player on turn, the power
    ''' marker at x1 + 24 + power (154 for player 0 at power 80), the label boxes, the target icon
    ''' of the player on turn, and the pocketed balls. In the snooker branch, pocketed balls are
    ''' shown by slot, 47 pixels apart, with counts written by DrawTextTab. yt holds an x position.
    ''' </summary>
    Private Sub DrawTabellini()
        Dim Btz, LLOC, xt, yt, ImbS, PEP, x1 As Short
        Dim ImbNs(1) As Short

        If Not DrawTabON Then Exit Sub

        PutSprite(Sprites1, 50, 647, 0, 0, 345, 93)
        PutSprite(Sprites1, 629, 647, 0, 0, 345, 93)

        If TurnoGiocatore = 0 Then
            x1 = 50 : yt = 400
        Else
            x1 = 629 : yt = 425
        End If


        'BARRA PALLINO
        PutSprite(Sprites1, yt, 614, 384, 1, 583, 127)

        ' Cut preview, shown once a prediction found a ball. The ghost cue ball is offset by
        ' sin(CollAng2)*89 pixels, and the text shows (1 - |sin|)*100 percent, at least 1. At a
        ' 30-degree cut the offset is 44.5 and the text reads 50%.
        If ballst(1) > 0 Then
            Dim xd, xx As Double
            Dim lb As Short

            xd = Math.Sin(CollAng2) * 89
            xx = xd / 2
            lb = (1 - Math.Abs(Math.Sin(CollAng2))) * 100
            If lb < 1 Then lb = 1

            PutScaleSprite(TexBall(ballst(1)), CShort(yt + 144 - xx), 630, 85, 21, 172, 110, -1.0F, 1.0F, Drawing.Color.White)
            PutSprite(Sprites1, CShort(yt + 144 - 88 - xx), 630, 391, 149, 479, 238)
            PutOpacitySprite(Sprites1, CShort(yt + 144 - 88 + xd - xx), 630, 490, 149, 579, 238, 220)
            DrawString(lb & "%", CShort(yt + 10), 618, 2, Drawing.Color.Blue)
        End If

        PutSprite(Sprites1, x1, 614, 0, 94, 345, 125)


        LLOC = CShort(PowerShotGiocatore(TurnoGiocatore))

        PutSprite(Sprites1, CShort(x1 + 24 + LLOC), 625, 80, 198, 235, 206)

        DrawPBFG(SelGame)

        'Imbucate
        For PL As Short = 0 To 1
            If PL = 0 Then
                ImbS = 361
            Else
                ImbS = 940

            End If

            Btz = CShort(BiliaDaColpireGioc(PL))

            If Btz = 0 Then Continue For

            ' Sprite cells are 23 pixels wide, 16 per row. Codes from 16 up use a row 29 pixels
            ' lower, so code 23 is cell 7 of the second row.
            PEP = CShort((Btz Mod 16) * 23)
            xt = CShort(Int(Btz / 16) * 29)


            PutSprite(Sprites1, ImbS, 655, PEP, CShort(xt + 128), CShort(PEP + 22), CShort(xt + 149))

        Next

        If SelGame <> 3 Then

            For PL As Short = 0 To 1

                'Imbucate
                If PL = 0 Then
                    ImbS = 57
                Else
                    ImbS = 636
                End If

                ' Up to 15 pocketed balls per player, 22 pixels apart; empty slots (0) are
                ' skipped.
                For Ap As Short = 0 To 14

                    Btz = CShort(BilieImbucateGioc(PL, Ap))

                    If Btz = 0 Then Continue For

                    PEP = CShort((Btz Mod 16) * 23)

                    PutSprite(Sprites1, CShort(ImbS + (Ap * 22)), 711, PEP, 128, CShort(PEP + 22), 149)

                Next
            Next

            Exit Sub
        End If

        ImbNs(0) = 0
        ImbNs(1) = 0

        For PL As Short = 0 To 1

            If PL = 0 Then
                ImbS = 57
            Else
                ImbS = 636
            End If

            For Ap As Short = 0 To 6

                Btz = CShort(BilieImbSnookGioc(PL, Ap))

                If Btz = 0 Then Continue For

                PEP = CShort((Ap Mod 16) * 23)

                PutSprite(Sprites1, CShort(ImbS + ImbNs(PL)), 712, PEP, 157, CShort(PEP + 22), 178)
                ImbNs(PL) += 47

            Next
        Next

    End Sub

    ''' <summary>
    ''' Writes the scoreboard text: the power percentage and both names, with the player on turn in
    ''' yellow. It also writes the column labels and values for the selected game, and the snooker
    ''' pot counts beside the icons DrawTabellini placed.
    ''' </summary>
    Private Sub DrawTextTab()
        Dim Ptr, y1, LLF, Pm1 As Integer
        Dim Coly As System.Drawing.Color
        Dim Strn As String
        Dim Np, Pp As Integer
        Dim ImbStt(1) As Integer

        If Not DrawTabON Then Exit Sub


        If TurnoGiocatore = 0 Then
            y1 = 50
        Else
            y1 = 629
        End If

        LLF = CInt(PowerShotGiocatore(TurnoGiocatore))

        DrawString(LLF & "%", CShort(y1 + 281), 618, 2, Color.White)


        If TurnoGiocatore = 0 Then
            Coly = Color.Yellow
        Else
            Coly = Color.White
        End If

        If TypePlayer(0) = 0 Then
            Strn = NamesPlayer(0)
        Else
            Strn = "CPU (Livello " & LivelloCPU(0) & ")"
        End If
        DrawString(Strn, 62, 654, 2, Coly)

        If TurnoGiocatore = 1 Then
            Coly = Color.Yellow
        Else
            Coly = Color.White
        End If

        If TypePlayer(1) = 0 Then
            Strn = NamesPlayer(1)
        Else
            Strn = "CPU (Livello " & LivelloCPU(1) & ")"
        End If
        DrawString(Strn, 641, 654, 2, Coly)

        ' Label and value positions follow the boxes that DrawPBFG draws for each game.
        If SelGame = 0 Then
            Pp = 20 : Strn = "Falli" : DrawTX(Pp, Strn)
            Pp = 188 : Strn = "Partite" : DrawTX(Pp, Strn)

        End If

        If SelGame = 1 Then
            Pp = 20 : Strn = "Punti" : DrawTX(Pp, Strn)
            Pp = 136 : Strn = "Falli" : DrawTX(Pp, Strn)
            Pp = 244 : Strn = "Partite" : DrawTX(Pp, Strn)

        End If

        If SelGame = 2 Then
            Pp = 20 : Strn = "Partite" : DrawTX(Pp, Strn)
        End If

        If SelGame = 3 Then
            Pp = 20 : Strn = "Punti" : DrawTX(Pp, Strn)
            Pp = 136 : Strn = "Break" : DrawTX(Pp, Strn)
            Pp = 250 : Strn = "Partite" : DrawTX(Pp, Strn)
        End If

        If SelGame = 0 Then
            Pp = 154 : Np = 0 : DrawTN(Pp, Np, Strn)
            Pp = 322 : Np = 3 : DrawTN(Pp, Np, Strn)
        End If

        If SelGame = 1 Then
            Pp = 90 : Np = 1 : DrawTN(Pp, Np, Strn)
            Pp = 212 : Np = 0 : DrawTN(Pp, Np, Strn)
            Pp = 322 : Np = 3 : DrawTN(Pp, Np, Strn)
        End If

        If SelGame = 2 Then
            Pp = 322 : Np = 3 : DrawTN(Pp, Np, Strn)
        End If

        If SelGame = 3 Then
            Pp = 90 : Np = 1 : DrawTN(Pp, Np, Strn)
            Pp = 207 : Np = 2 : DrawTN(Pp, Np, Strn)
            Pp = 322 : Np = 3 : DrawTN(Pp, Np, Strn)
        End If

        If SelGame = 3 Then

            ImbStt(0) = 0
            ImbStt(1) = 0

            For PL As Integer = 0 To 1

                'Imbucate
                If PL = 0 Then
                    Pm1 = 57
                Else
                    Pm1 = 636
                End If

                For Ap As Integer = 0 To 6
                    Ptr = BilieImbSnookGioc(PL, Ap)

                    If Ptr = 0 Then Continue For

                    DrawString(CStr(Ptr), CShort(Pm1 + ImbStt(PL) + 23), 712, 2, Color.White)
                    ImbStt(PL) += 47

                Next
            Next
        End If
    End Sub

    ''' <summary>
    ''' Draws the label boxes for game g. Each DrawTB call advances Px, so the boxes sit side by
    ''' side; for game 0 the second box starts at 56 + 123 + 40 + 4 = 223.
    ''' </summary>
    Private Sub DrawPBFG(ByVal g)
        Dim Px As Integer

        If g = 0 Then
            Px = 56
            DrawTB(Px, 123, 40)
            DrawTB(Px, 123, 40)
        End If

        If g = 1 Then
            Px = 56
            DrawTB(Px, 62, 50)
            DrawTB(Px, 65, 40)
            DrawTB(Px, 65, 40)
        End If

        If g = 2 Then
            Px = 56
            DrawTB(Px, 290, 40)
        End If

        If g = 3 Then
            Px = 56
            DrawTB(Px, 62, 50)
            DrawTB(Px, 62, 50)
            DrawTB(Px, 58, 40)
        End If
    End Sub

    ''' <summary>
    ''' Draws one label box, an L1-wide part then an L2-wide part, on the left panel and again 579
    ''' pixels to the right for player 1. It then advances XW past the box by L1 + L2 + 4.
    ''' </summary>
    Private Sub DrawTB(ByRef XW, ByVal L1, ByVal L2)
        PutSprite(Sprites1, CShort(XW), 682, 63, 219, CShort(63 + L1), 242)
        PutSprite(Sprites1, CShort(XW + 435 + 144), 682, 63, 219, CShort(63 + L1), 242)

        PutSprite(Sprites1, CShort(XW + L1 + 2), 682, 264, 191, CShort(264 + L2), 214)
        PutSprite(Sprites1, CShort(XW + L1 + 437 + 144), 682, 264, 191, CShort(264 + L2), 214)

        XW = XW + L1 + L2 + 4
    End Sub

    ''' <summary>
    ''' Writes M in both panels at the same offsets.
    ''' </summary>
    Private Sub DrawTX(ByVal XW, ByVal M)
        DrawString(CStr(M), CShort(XW + 40), 683, 2, Color.White)
        DrawString(CStr(M), CShort(XW + 40 + 435 + 144), 683, 2, Color.White)
    End Sub

    ''' <summary>
    ''' T picks the statistic: 0 fouls, 1 points, 2 break, 3 games. The value is written for player
    ''' 0 and then, 579 pixels to the right, for player 1.
    ''' </summary>
    Private Sub DrawTN(ByVal XW, ByVal T, ByVal M)
        If T = 0 Then M = FalliGiocatore(0)
        If T = 1 Then M = PuntiGiocatore(0)
        If T = 2 Then M = BreakGiocatore(0)
        If T = 3 Then M = PartiteGiocatore(0)

        DrawString(CStr(M), CShort(XW + 40), 683, 2, Color.Black)

        If T = 0 Then M = FalliGiocatore(1)
        If T = 1 Then M = PuntiGiocatore(1)
        If T = 2 Then M = BreakGiocatore(1)
        If T = 3 Then M = PartiteGiocatore(1)

        DrawString(CStr(M), CShort(XW + 40 + 435 + 144), 683, 2, Color.Black)
    End Sub

    ''' <summary>
    ''' Writes the options to opzioni.dat under Perc2, replacing the file. The names go first as an
    ''' Int32 count, then per entry a Boolean for present and the string. TypePlayer and LivelloCPU
    ''' each follow as an Int32 count and Int16 values. Then come SelGame as Int32 and SelRounds,
    ''' SelLines, SelTime and SelNPW as Int16. LoadOptions reads in exactly this order. The bytes
    ''' are built in memory and copied to the file at the end, and errors only go to debug output.
    ''' </summary>
    Public Sub SaveOptions()
        Dim ct As System.IO.MemoryStream = New System.IO.MemoryStream()
        Dim bwObj As New System.IO.BinaryWriter(ct)


        Using ctr As System.IO.FileStream = New System.IO.FileStream(Perc2 + "opzioni.dat", IO.FileMode.Create)
            Try
                ctr.Seek(0, System.IO.SeekOrigin.Begin)

                bwObj.Write(NamesPlayer.Length)
                For Each Nm As String In NamesPlayer
                    bwObj.Write(Nm IsNot Nothing)
                    If Nm IsNot Nothing Then bwObj.Write(Nm)
                Next

                bwObj.Write(TypePlayer.Length)
                For Each Tp As Short In TypePlayer
                    bwObj.Write(Tp)
                Next

                bwObj.Write(LivelloCPU.Length)
                For Each Lv As Short In LivelloCPU
                    bwObj.Write(Lv)
                Next

                bwObj.Write(SelGame)
                bwObj.Write(SelRounds)
                bwObj.Write(SelLines)
                bwObj.Write(SelTime)
                bwObj.Write(SelNPW)
                bwObj.Flush()
                ct.WriteTo(ctr)
            Catch ex As Exception
                System.Diagnostics.Debug.WriteLine("-")
                System.Diagnostics.Debug.WriteLine(ex.Message)
                System.Diagnostics.Debug.WriteLine(ex.StackTrace)
            Finally
                ctr.Close()
                bwObj = Nothing
                ct.Close()
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Reads an array length and refuses negative values or values above 1024, so a damaged file
    ''' cannot size a large array.
    ''' </summary>
    Private Function ReadCount(ByVal brObj As System.IO.BinaryReader) As Integer
        Dim Cnt As Integer = brObj.ReadInt32()
        If Cnt < 0 OrElse Cnt > 1024 Then Throw New System.IO.InvalidDataException()
        Return Cnt
    End Function

    ''' <summary>
    ''' Loads the options written by SaveOptions. A missing file makes the FileStream constructor
    ''' throw before the Try, so the caller gets that exception. Each array is read into a local and
    ''' assigned only when complete, so it can change length to match the file. A later read error
    ''' is swallowed, which leaves the fields read so far updated and the rest unchanged.
    ''' </summary>
    Public Sub LoadOptions()
        Using ctr As System.IO.FileStream = New System.IO.FileStream(Perc2 + "opzioni.dat", IO.FileMode.Open)
            Dim brObj As New System.IO.BinaryReader(ctr)

            Try

                ctr.Seek(0, System.IO.SeekOrigin.Begin)

                Dim Names(ReadCount(brObj) - 1) As String
                For Ix As Integer = 0 To Names.GetUpperBound(0)
                    If brObj.ReadBoolean() Then Names(Ix) = brObj.ReadString()
                Next
                NamesPlayer = Names

                Dim Types(ReadCount(brObj) - 1) As Short
                For Ix As Integer = 0 To Types.GetUpperBound(0)
                    Types(Ix) = brObj.ReadInt16()
                Next
                TypePlayer = Types

                Dim Levels(ReadCount(brObj) - 1) As Short
                For Ix As Integer = 0 To Levels.GetUpperBound(0)
                    Levels(Ix) = brObj.ReadInt16()
                Next
                LivelloCPU = Levels

                SelGame = brObj.ReadInt32()
                SelRounds = brObj.ReadInt16()
                SelLines = brObj.ReadInt16()
                SelTime = brObj.ReadInt16()
                SelNPW = brObj.ReadInt16()
            Catch
            Finally
                ctr.Close()
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Draws and runs the image picker each frame, with clickable lists of ready drives, folders of
    ''' the current path and image files. Clicking a drive resets the path to its root. Clicking a
    ''' folder pushes it onto the path, and ".." pops one unless the path is at the root. Clicking a
    ''' file loads it into the preview. The lists come from cached results that SetPercComp marks
    ''' stale, so they are re-read on the following frame.
    ''' </summary>
    Public Sub OpenFileScreen()

        ListaDrivers()
        ListaDirectory()
        ListaFiles()

        'SfondoMaschera
        DrawMaschera(10, 10, 1004, 748, Color.FromArgb(100, 0, 0, 0))

        'Area percorso ricerca
        DrawMaschera(440, 40, 564, 20, Color.FromArgb(100, 255, 255, 255))
        DrawString(PercComplete, 445, 42, 0, Color.White)

        'Area file selezionato
        DrawMaschera(440, 70, 564, 20, Color.FromArgb(100, 255, 255, 255))
        DrawString(SelectFile, 445, 70, 1, Color.White)

        'Drivers
        DrawMaschera(20, 40, 200, 160, Color.FromArgb(100, 255, 255, 255))
        Dim TyY As Short = 45
        For Each DD As String In DriversReady
            DrawString(DD, 25, TyY, 2, Color.Black)
            If BMouseN(0) Then
                If XMouse > 20 And XMouse < 220 And YMouse > TyY And YMouse < TyY + 18 Then
                    SelectDrive = DD
                    ReDim DirectoriesP(0)
                    SetPercComp()
                End If
            End If

            TyY += 20
        Next

        'Directory
        DrawMaschera(20, 210, 200, 538, Color.FromArgb(100, 255, 255, 255))
        Try
            TyY = 215
            For Each DD As String In DirectoriesR
                DrawString(DD, 25, TyY, 0, Color.Black)
                If BMouseN(0) Then
                    If XMouse > 25 And XMouse < 220 And YMouse > TyY And YMouse < TyY + 12 Then
                        ' lubb 0 means the drive root, since index 0 of DirectoriesP is unused.
                        Dim lubb As Integer = DirectoriesP.GetUpperBound(0)
                        If DD = ".." Then
                            If lubb > 0 Then
                                ReDim Preserve DirectoriesP(lubb - 1)
                            End If
                        Else
                            ReDim Preserve DirectoriesP(lubb + 1)
                            DirectoriesP(lubb + 1) = DD
                        End If
                        SetPercComp()

                    End If
                End If
                TyY += 14
            Next
        Catch ex As Exception
        End Try

        'Files
        DrawMaschera(230, 40, 200, 708, Color.FromArgb(100, 255, 255, 255))
        TyY = 45

        For Each DD As String In FilesR
            DrawString(DD, 235, TyY, 0, Color.Black)
            If BMouseN(0) Then
                If XMouse > 235 And XMouse < 430 And YMouse > TyY And YMouse < TyY + 12 Then
                    SelectFile = DD
                    SetImage(PercComplete & "\" & SelectFile)
                    SetPercComp()
                End If
            End If
            TyY += 14
        Next

        DrawMaschera(440, 100, 564, 564, Color.FromArgb(100, 255, 255, 255))
        PutText(SpriteI, 440 + DXi, 100 + DYi, 0, 0, Xi, Yi, Color.White)

    End Sub


    ''' <summary>
    ''' Reads the file's size, fits it into a 564-pixel square keeping its shape, centres it, and
    ''' loads two textures: the fitted preview and the full-size image. A 1128×846 image gets Ki =
    ''' 0.5, a 564×423 preview, and DYi = 70 (70.5 rounded to even when converted to Short). Krs
    ''' becomes 2.
    ''' </summary>
    Private Sub SetImage(nFile As String)

        img = New System.Drawing.Bitmap(nFile)

        Ki = 1
        Wi = img.Width
        Hi = img.Height
        img.Dispose()
        If Wi > 564 Or Hi > 564 Then
            If Wi > Hi Then
                Ki = 564 / Wi
            ElseIf Hi >= Wi Then
                Ki = 564 / Hi
            End If
        End If

        Xi = Wi * Ki
        Yi = Hi * Ki

        Krs = 1 / Ki

        DXi = (564 - Xi) / 2
        DYi = (564 - Yi) / 2

        Try
            ' SpriteI is the fitted preview, and SpriteO keeps full size for the crop. A load
            ' failure leaves the previous textures in place; else they are released.
            Dim oldI As SlimDX.Direct3D9.Texture = SpriteI
            Dim oldO As SlimDX.Direct3D9.Texture = SpriteO
            SpriteI = SlimDX.Direct3D9.Texture.FromFile(Device, nFile, Xi, Yi, 1, SlimDX.Direct3D9.Usage.None, SlimDX.Direct3D9.Format.Unknown, SlimDX.Direct3D9.Pool.Default, SlimDX.Direct3D9.Filter.Linear, SlimDX.Direct3D9.Filter.Linear, Drawing.Color.FromArgb(0, 0, 0, 0).ToArgb)
            SpriteO = SlimDX.Direct3D9.Texture.FromFile(Device, nFile, Wi, Hi, 1, SlimDX.Direct3D9.Usage.None, SlimDX.Direct3D9.Format.Unknown, SlimDX.Direct3D9.Pool.Default, SlimDX.Direct3D9.Filter.Linear, SlimDX.Direct3D9.Filter.Linear, Drawing.Color.FromArgb(0, 0, 0, 0).ToArgb)
            If oldI IsNot Nothing Then oldI.Dispose()
            If oldO IsNot Nothing Then oldO.Dispose()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Runs the crop rectangle over the preview and shows the result. A press inside the rectangle
    ''' starts a move, or a resize if it lands in the last 15×15 pixels. Changes apply while
    ''' BMouseN(0) is False and BMouseO(0) is True, and both drag flags clear when both are False.
    ''' Resizing keeps the Krd ratio by taking the larger side, and the rectangle is then clamped
    ''' inside the preview. The matching source area of the full-size texture is drawn scaled to
    ''' WRd×HRd at (100, 300), with SaveFoto's capture below it.
    ''' </summary>
    Private Sub PlayerScreen()
        'Calcola Quad Sel in funzione del spoff immagine


        Dim sllx, slly As Int32
        Dim sUrx, sUry As Integer

        sllx = 440 + DXi + Xrs
        slly = 100 + DYi + Yrs

        sUrx = sllx + Wrs - 15
        sUry = slly + Hrs - 15

        If BMouseN(0) Then
            If XMouse > sllx And YMouse > slly And XMouse < sllx + Wrs And YMouse < slly + Hrs Then
                If XMouse < sUrx Or YMouse < sUry Then
                    OffSetX = XMouse - sllx
                    OffSetY = YMouse - slly
                    IsMoveSelRect = True
                Else
                    ' The offset is taken so that the new width becomes the old width plus the
                    ' mouse's travel since the press; the same holds for the height.
                    OffSetX = XMouse - sllx - Wrs + Xrs
                    OffSetY = YMouse - slly - Hrs + Yrs
                    IsSizeSelRect = True

                End If
            End If
        End If

        If Not BMouseN(0) And BMouseO(0) Then
            If IsMoveSelRect Then
                Xrs = XMouse - OffSetX - 440 - DXi
                Yrs = YMouse - OffSetY - 100 - DYi
            End If

            If IsSizeSelRect Then
                Wrs = XMouse - OffSetX - 440 - DXi
                Hrs = YMouse - OffSetY - 100 - DYi

                If Wrs < Hrs Then
                    Wrs = Hrs * Krd
                Else
                    Hrs = Wrs / Krd
                End If
            End If
        End If

        If Not BMouseN(0) And Not BMouseO(0) Then

            IsMoveSelRect = False
            IsSizeSelRect = False

        End If

        If Xrs < 0 Then Xrs = 0
        If Yrs < 0 Then Yrs = 0
        ' Keeps the rectangle inside the preview: with Xi = 564 and Wrs = 80, Xrs stops at 484.
        If Xrs > Xi - Wrs Then Xrs = Xi - Wrs
        If Yrs > Yi - Hrs Then Yrs = Yi - Hrs

        DrawMaschera(440, 100, 564, 564, Color.FromArgb(100, 255, 255, 255))
        PutText(SpriteI, 440 + DXi, 100 + DYi, 0, 0, Xi, Yi, Color.White)
        DrawMaschera(440, 100, 564, 564, Color.FromArgb(170, 0, 55, 55))
        PutText(SpriteI, 440 + DXi + Xrs, 100 + DYi + Yrs, Xrs, Yrs, Xrs + Wrs, Yrs + Hrs, Color.White)
        DrawMaschera(440 + DXi + Xrs + Wrs - 15, 100 + DYi + Yrs + Hrs - 15, 15, 15, Color.FromArgb(120, 0, 255, 0))



        Try

            Dim OIXo2, OIxF2, OIyo2, OIyF2 As Single
            Dim KsX, KsY As Single
            OIXo2 = Xrs * Krs
            OIyo2 = Yrs * Krs

            OIxF2 = Wrs * Krs
            OIyF2 = Hrs * Krs


            ' Scale from the source area to the output. An 80-pixel crop at Krs = 2 covers 160
            ' image pixels, drawn at 1.25 to fill 200.
            KsX = WRd / (Wrs * Krs)
            KsY = HRd / (Hrs * Krs)

            DrawMaschera(95, 295, WRd + 10, HRd + 10, Color.FromArgb(250, 0, 250, 0))

            PutScaleSprite(SpriteO, 100, 300, OIXo2, OIyo2, OIXo2 + OIxF2, OIyo2 + OIyF2, KsX, KsY, Color.White)

        Catch
        End Try

        Try
            PutText(SpriteProva, 100, 520, 0, 0, 200, 200, Color.White)
        Catch

        End Try


    End Sub

    ''' <summary>
    ''' Copies a WRd×HRd block of the screen at screen point (100, 300), where PlayerScreen draws
    ''' the crop result. It encodes the block as JPEG in memory and loads it as SpriteProva,
    ''' releasing the previous texture only after the new one has loaded. Errm gets the JPEG byte
    ''' count in both outcomes.
    ''' </summary>
    Private Sub SaveFoto()

        Dim _image As New System.Drawing.Bitmap(WRd, HRd)
        Dim _graphics As System.Drawing.Graphics = System.Drawing.Graphics.FromImage(_image)

        _graphics.CopyFromScreen(New System.Drawing.Point(100, 300), New System.Drawing.Point(0, 0), New Size(WRd, HRd))

        Dim ms As New System.IO.MemoryStream

        Try
            _image.Save(ms, System.Drawing.Imaging.ImageFormat.Jpeg)
            ms.Seek(0, System.IO.SeekOrigin.Begin)

            Dim oldP As SlimDX.Direct3D9.Texture = SpriteProva
            SpriteProva = SlimDX.Direct3D9.Texture.FromStream(Device, ms, 200, 200, 1, SlimDX.Direct3D9.Usage.None, SlimDX.Direct3D9.Format.Unknown, SlimDX.Direct3D9.Pool.Default, SlimDX.Direct3D9.Filter.Linear, SlimDX.Direct3D9.Filter.Linear,
                                                             System.Drawing.Color.FromArgb(0, 0, 0, 0).ToArgb())

            Errm = ms.Length.ToString()
            If oldP IsNot Nothing Then oldP.Dispose()


        Catch ex As Exception
            Errm = ms.Length.ToString()
        End Try
        _graphics.Dispose()
        _image.Dispose()
        ms.Dispose()

    End Sub
    ''' <summary>
    ''' The current path built by SetPercComp, the drive lists, the chosen drive, and a cache flag
    ''' for the drive list.
    ''' </summary>
    Private PercComplete As String
    Private Drivers() As String
    Private DriversReady() As String
    Private SelectDrive As String
    Private IsGetDrivers As Boolean

    ''' <summary>
    ''' Lists the ready drives once, until the cache is marked stale. The flag is set after
    ''' SetPercComp because SetPercComp clears it; in the other order the drives would be re-read
    ''' every frame.
    ''' </summary>
    Private Sub ListaDrivers()
        Dim di As IO.DriveInfo
        Dim ic As Short

        If IsGetDrivers Then Exit Sub

        ic = 0

        Drivers = System.IO.Directory.GetLogicalDrives

        For Each DD As String In Drivers

            di = New IO.DriveInfo(DD)
            If di.IsReady Then
                ReDim Preserve DriversReady(ic)
                DriversReady(ic) = di.Name
                ic += 1
            End If
        Next

        SetPercComp()

        IsGetDrivers = True
    End Sub

    ''' <summary>
    ''' Lists the folders of PercComplete after a ".." entry. On failure the list stays at ".." or
    ''' partly filled and the flag stays False, so the next frame tries again.
    ''' </summary>
    Private Sub ListaDirectory()
        Dim di As IO.DirectoryInfo
        Dim ic As Short

        Try

            If IsGetDirectories Then Exit Sub

            ic = 1

            ReDim DirectoriesR(0)
            DirectoriesR(0) = ".."

            Directories = System.IO.Directory.GetDirectories(PercComplete)

            For Each DD As String In Directories
                di = New IO.DirectoryInfo(DD)

                ReDim Preserve DirectoriesR(ic)
                DirectoriesR(ic) = di.Name
                ic += 1
            Next

            IsGetDirectories = True

        Catch ex As Exception
        End Try
    End Sub
    Private Directories() As String
    Private IsGetDirectories As Boolean

    ''' <summary>
    ''' Lists the files of PercComplete whose upper-cased extension is .BMP, .JPG or .PNG. FilesR
    ''' keeps a single empty entry when none match.
    ''' </summary>
    Private Sub ListaFiles()
        Dim fi As IO.FileInfo
        Dim Nst As String
        Dim ic As Short

        If IsGetFiles Then Exit Sub

        ic = 0

        ReDim FilesR(0)
        FilesR(0) = ""

        Try
            Files = IO.Directory.GetFiles(PercComplete)

            For Each DD As String In Files
                fi = New IO.FileInfo(DD)
                Nst = fi.Extension.ToUpper
                If Nst = ".BMP" Or Nst = ".JPG" Or Nst = ".PNG" Then
                    ReDim Preserve FilesR(ic)
                    FilesR(ic) = fi.Name
                    ic += 1
                End If
            Next
            IsGetFiles = True
        Catch ex As Exception
        End Try

    End Sub
    Private Files() As String
    Private SelectFile As String
    Private IsGetFiles As Boolean

    ''' <summary>
    ''' 0 title, 1 menu, 2 options, 3 table. LoopGame dispatches input and drawing on it each frame.
    ''' </summary>
    Private TypeScreen As Short

    ''' <summary>
    ''' Builds PercComplete from SelectDrive and the components from index 1 onward, joined by "\"
    ''' with no trailing one: "C:\" with Dir1 and Dir2 gives "C:\Dir1\Dir2". The list calls here
    ''' still see the old cache flags; clearing the flags afterwards makes the next frame re-read.
    ''' </summary>
    Private Sub SetPercComp()
        Dim A As Integer
        Dim ubb As Integer = DirectoriesP.GetUpperBound(0)

        PercComplete = SelectDrive
        For A = 1 To ubb
            PercComplete &= DirectoriesP(A)
            If A < ubb Then PercComplete &= "\"
        Next

        ListaDirectory()
        ListaFiles()

        IsGetDrivers = False
        IsGetDirectories = False
        IsGetFiles = False
    End Sub

    ''' <summary>
    ''' Splits a path on "\" into the drive and the folder components, dropping the last element as
    ''' a file name. "C:\Dir1\Dir2\pic.png" gives SelectDrive "C:\" and components Dir1 and Dir2.
    ''' </summary>
    Private Sub SetPerc(ByVal p As String)
        Dim ubb, A As Integer
        Dim Subs() As String
        Subs = p.Split("\"c)
        SelectDrive = Subs(0) & "\"
        ubb = Subs.GetUpperBound(0) - 1
        For A = 1 To ubb
            ReDim Preserve DirectoriesP(A)
            DirectoriesP(A) = Subs(A)
        Next

        SetPercComp()
    End Sub

    ''' <summary>
    ''' Releases graphics, window and keyboard, pumping messages between steps, then ends the
    ''' process, so it never returns.
    ''' </summary>
    Public Sub EndProg()

        s0.Dispose()
        Application.DoEvents()
        Device.Dispose()
        Application.DoEvents()
        Form1.Dispose()

        Application.DoEvents()
        Tastiera.Dispose()
        Application.DoEvents()
        End

    End Sub
    ''' <summary>
    ''' Draws 52 cells of Sprite0, laid out 13 per row and each 68×139 in the source. They are
    ''' placed 78 pixels apart across and 200 down, starting 10 pixels inside the game window; cell
    ''' 14 comes from (68, 139).
    ''' </summary>
    Public Sub DrawCards()
        Dim Posx, Posy, Carta As Single

        Posx = XGameWnd + 10
        Posy = YGameWnd + 10

        Carta = 0

        For Co As Integer = 0 To 51
            Dim h As Single = (Carta Mod 13) * 68
            Dim W As Single = Int(Carta / 13) * 139

            PutText(Sprite0, CShort(Posx), CShort(Posy), CShort(h), CShort(W), CShort(h + 68), CShort(W + 139), Color.FromArgb(255, 255, 255, 255))

            If Carta = 22 And prova Then
                PutText2(Sprite1, CShort(Posx), CShort(Posy), 0, 0, 510, 1043, Color.FromArgb(255, 255, 255, 255))

            End If

            Carta += 1
            Posx += 78

            If Carta Mod 13 = 0 Then
                Posx = XGameWnd + 10
                Posy += 200
            End If

        Next
    End Sub

End Module
