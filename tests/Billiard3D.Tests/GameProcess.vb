Imports System.IO

''' <summary>
''' The built program, run as a player runs it from a copy of its folder on the test run's X
''' display: its frames are read from the SlimDX stand-in's trace, and xdotool gives it input.
''' </summary>
Friend Class GameProcess
    Implements IDisposable

    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    Public Frames As Integer
    Private ReadOnly TraceFile As String = Path.Combine(Folder, "trace.txt")
    Private Proc As Process
    Private Read As Long
    Private Rest As String
    Private ReadOnly Pending As New List(Of String)
    Private ReadOnly Errors As New Text.StringBuilder()

    Public Sub New()
        ' Keeps this process connected to the X display, so that the server does not reset (and
        ' refuse connections for a while) each time the program ends.
        Windows.Forms.Application.DoEvents()
        Dim from As String = AppDomain.CurrentDomain.BaseDirectory
        Directory.CreateDirectory(Path.Combine(Folder, "ScreenShot"))
        For Each f As String In {"Billiard3D.exe", "SlimDX.dll", "SharpDX.dll", "SharpDX.Mathematics.dll"}
            File.Copy(Path.Combine(from, f), Path.Combine(Folder, f))
        Next
        For Each d As String In {"bmp", "dati", "3d", "bilie"}
            Directory.CreateDirectory(Path.Combine(Folder, d))
            For Each f As String In Directory.GetFiles(Path.Combine(from, d))
                If Path.GetFileName(f) <> "opzioni.dat" Then File.Copy(f, Path.Combine(Folder, d, Path.GetFileName(f)))
            Next
        Next
    End Sub

    ''' <summary>
    ''' Starts the program and waits for its first frame, which it returns.
    ''' </summary>
    Public Function Start() As String()
        File.Delete(TraceFile)
        Read = 0 : Rest = "" : Frames = 0 : Pending.Clear()
        Dim si As New ProcessStartInfo("mono", "Billiard3D.exe") With {.WorkingDirectory = Folder, .UseShellExecute = False, .RedirectStandardError = True}
        si.EnvironmentVariables("MONO_IOMAP") = "all"
        si.EnvironmentVariables("SLIMDX_TRACE") = TraceFile
        Proc = Process.Start(si)
        AddHandler Proc.ErrorDataReceived, Sub(o, e) Errors.AppendLine(e.Data)
        Proc.BeginErrorReadLine()
        Return WaitFrame(Function(f) True, 60)
    End Function

    Private Function NewFrames() As List(Of String())
        Dim got As String = ReadShared(TraceFile, Read)
        Read += got.Length
        Dim lines As String() = (Rest & got).Split(CChar(vbLf))
        Rest = lines.Last()
        Dim done As New List(Of String())
        For Each l As String In lines.Take(lines.Length - 1)
            If l.StartsWith("present ") Then
                done.Add(Pending.ToArray())
                Pending.Clear()
                Frames = CInt(l.Substring(8))
            Else
                Pending.Add(l)
            End If
        Next
        Return done
    End Function

    ''' <summary>
    ''' The first frame from now on that passes test.
    ''' </summary>
    Public Function WaitFrame(ByVal test As Func(Of String(), Boolean), Optional ByVal seconds As Integer = 30) As String()
        Dim deadline As Date = Date.Now.AddSeconds(seconds)
        Do
            For Each f As String() In NewFrames()
                If test(f) Then Return f
            Next
            Assert.False(Proc.HasExited, "The program ended. " & Errors.ToString() & If(Proc.HasExited, Proc.ExitCode.ToString(), ""))
            Assert.True(Date.Now < deadline, "No such frame came.")
            Threading.Thread.Sleep(50)
        Loop
    End Function

    ''' <summary>
    ''' The number of frames drawn after waiting for the given time.
    ''' </summary>
    Public Function FramesAfter(ByVal seconds As Double) As Integer
        Threading.Thread.Sleep(CInt(seconds * 1000))
        NewFrames()
        Return Frames
    End Function

    Public Sub Click(ByVal x As Integer, ByVal y As Integer, Optional ByVal button As Integer = 1)
        Xdo(String.Format("mousemove {0} {1} sleep 0.1 mousedown {2} sleep 0.2 mouseup {2} sleep 0.2", x, y, button))
    End Sub

    Public Sub Key(ByVal keys As String)
        ' With no window manager, the window gets the keys only while it has the focus, and Mono
        ' takes it only when it comes from elsewhere than the root window: from PointerRoot (1).
        Xdo("windowfocus 1")
        Xdo("search --name ^Billiard3D$ windowfocus --sync")
        ' Apart from the search, so that the keys go through XTEST and are let go even when the
        ' window is gone by then.
        Xdo(String.Format("sleep 0.2 keydown {0} sleep 0.25 keyup {0} sleep 0.2", keys))
    End Sub

    Private Shared Sub Xdo(ByVal args As String)
        Process.Start(New ProcessStartInfo("xdotool", args) With {.UseShellExecute = False, .RedirectStandardError = True}).WaitForExit()
    End Sub

    Public Function Ended(ByVal seconds As Integer) As Boolean
        Return Proc.WaitForExit(seconds * 1000)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If Proc IsNot Nothing AndAlso Not Proc.HasExited Then Proc.Kill()
        If Proc IsNot Nothing Then Proc.WaitForExit()
        Directory.Delete(Folder, True)
    End Sub
End Class
