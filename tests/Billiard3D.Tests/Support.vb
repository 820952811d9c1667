Imports System.IO
Imports System.Reflection

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Reaches the program's modules as the game loop does, with the SlimDX stand-in underneath:
''' private members by reflection, draw calls through the stand-in's SLIMDX_TRACE.
''' </summary>
Friend Module Support
    Private Const Any As BindingFlags = BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.Static
    Private Ready As Boolean

    Private Function Member(ByVal name As String) As FieldInfo
        Return If(GetType(Game).GetField(name, Any), GetType(Initial).GetField(name, Any))
    End Function

    Function GetV(ByVal name As String) As Object
        Return Member(name).GetValue(Nothing)
    End Function

    Sub SetV(ByVal name As String, ByVal value As Object)
        Dim f As FieldInfo = Member(name)
        f.SetValue(Nothing, Convert.ChangeType(value, f.FieldType))
    End Sub

    Function Run(ByVal name As String, ByVal ParamArray args() As Object) As Object
        Return GetType(Game).GetMethod(name, Any).Invoke(Nothing, args)
    End Function

    ''' <summary>
    ''' What Form1 sets up before the loop, without the window's input devices, with the data
    ''' folders beside the tests.
    ''' </summary>
    Sub Prepare()
        If Ready Then Return
        SetStart()
        Dim dir As String = AppDomain.CurrentDomain.BaseDirectory.TrimEnd("/"c)
        Dim rebase As Func(Of String, String) = Function(p) dir & p.Substring(Perc0.Length)
        Perc1 = rebase(Perc1) : Perc2 = rebase(Perc2) : Perc3 = rebase(Perc3) : Perc4 = rebase(Perc4) : Perc5 = rebase(Perc5)
        Perc0 = dir
        SetScreen(1024, 768, IntPtr.Zero)
        SetChrs()
        SetDevice()
        ' As StartGame leaves them.
        SetV("PowerShotGiocatore", New Long() {80, 80})
        SetV("DrawTabON", True)
        Ready = True
    End Sub

    ''' <summary>
    ''' The draw calls that action makes.
    ''' </summary>
    Function Traced(ByVal action As Action) As String()
        Dim file As String = Path.GetTempFileName()
        Environment.SetEnvironmentVariable("SLIMDX_TRACE", file)
        Try
            action()
        Finally
            Environment.SetEnvironmentVariable("SLIMDX_TRACE", Nothing)
        End Try
        Return ReadShared(file).Split({vbLf}, StringSplitOptions.RemoveEmptyEntries)
    End Function

    Function ReadShared(ByVal file As String, Optional ByVal from As Long = 0) As String
        Using fs As New FileStream(file, FileMode.OpenOrCreate, FileAccess.Read, FileShare.ReadWrite), r As New StreamReader(fs)
            fs.Position = from
            Return r.ReadToEnd()
        End Using
    End Function

    ''' <summary>
    ''' The bitmap text drawn in font size at height y between x0 and x1, read back from the
    ''' glyph cells with the program's font tables.
    ''' </summary>
    Function Text(ByVal lines As IEnumerable(Of String), ByVal size As Integer, ByVal y As Integer,
                  Optional ByVal x0 As Integer = 0, Optional ByVal x1 As Integer = 1024) As String
        Prepare()
        Dim w As Byte() = DirectCast(GetV("ChrW"), Byte())
        Dim h As Byte() = DirectCast(GetV("ChrH"), Byte())
        Dim glyphs = From l In lines Let f = l.Split(" "c)
                     Where f(0) = "sprite" AndAlso f(1) = size & ".png" AndAlso CInt(f(8)) = y AndAlso CInt(f(7)) >= x0 AndAlso CInt(f(7)) < x1
                     Order By CSng(f(7))
                     Select ChrW(32 + (CInt(f(3)) \ h(size)) * 32 + CInt(f(2)) \ w(size))
        Return String.Concat(glyphs)
    End Function

    ''' <summary>
    ''' Sets up what NextShoot reads after a shot: the game, the shooter, the balls up when it
    ''' began (the cue ball always), the target they gave, the first ball the cue ball touched
    ''' (255 for none) and the balls it potted (0 for the cue ball).
    ''' </summary>
    Sub SetShot(ByVal kind As Integer, ByVal turn As Integer, ByVal up() As Integer, ByVal firstTouch As Integer, ByVal ParamArray potted() As Integer)
        Prepare()
        SetV("SelGame", kind)
        Game.NuovaPartita()
        SetV("TurnoGiocatore", turn)
        Dim inGame As Boolean() = DirectCast(GetV("BallsInGame"), Boolean())
        For i As Integer = 0 To 21
            inGame(i) = i = 0 OrElse up.Contains(i)
            Game.b(i).InBuca = If(inGame(i), 0, 1)
            Game.b(i).x = i * 7 - 70
            Game.b(i).y = 0
        Next
        Run("TargetBall")
        SetV("BallsToTarg", DirectCast(GetV("BiliaDaColpireGioc"), Integer())(turn))
        For Each i As Integer In potted
            Game.b(i).InBuca = 1
        Next
        Game.b(0).Tocco1 = firstTouch
    End Sub

    Function Up(ByVal first As Integer, ByVal last As Integer) As Integer()
        Return Enumerable.Range(first, last - first + 1).ToArray()
    End Function
End Module
