' Stand-in for SlimDX.Direct3D9 (see README.md). It draws nothing: files are really read, so a
' missing or broken one fails as it would on Windows, and each draw call is written to the file
' that the environment variable SLIMDX_TRACE names.
Imports System.Drawing
Imports System.Globalization
Imports System.IO

Namespace SlimDX.Direct3D9

    Public Enum Format
        Unknown = 0
        X8R8G8B8 = 22
        R5G6B5 = 23
        D16 = 80
    End Enum

    Public Enum Pool
        [Default] = 0
    End Enum

    Public Enum Filter
        None = 1
        Linear = 5
    End Enum

    Public Enum TextureFilter
        None = 0
    End Enum

    Public Enum Usage
        None = 0
        RenderTarget = 1
    End Enum

    Public Enum SwapEffect
        Discard = 1
    End Enum

    Public Enum PresentInterval
        [Default] = 0
        One = 1
        Immediate = &H80000000
    End Enum

    Public Enum DeviceType
        Hardware = 1
    End Enum

    Public Enum CreateFlags
        HardwareVertexProcessing = &H40
        MixedVertexProcessing = &H80
    End Enum

    <Flags()> Public Enum ClearFlags
        Target = 1
        ZBuffer = 2
    End Enum

    Public Enum TransformState
        View = 2
        Projection = 3
        World = 256
    End Enum

    Public Enum SpriteFlags
        AlphaBlend = 16
    End Enum

    Public NotInheritable Class ResultCode
        Public Shared ReadOnly Success As New Result With {.Code = 0}
        Public Shared ReadOnly DeviceLost As New Result With {.Code = &H88760868}
        Public Shared ReadOnly DeviceNotReset As New Result With {.Code = &H88760869}
    End Class

    ''' <summary>
    ''' Appends one line per call to the file named by SLIMDX_TRACE, when it names one.
    ''' </summary>
    Friend Module DrawTrace
        Private TracePath As String
        Private Writer As StreamWriter

        Friend Sub Write(ByVal format As String, ByVal ParamArray args() As Object)
            SyncLock GetType(DrawTrace)
                Dim path As String = Environment.GetEnvironmentVariable("SLIMDX_TRACE")
                If path <> TracePath Then
                    If Writer IsNot Nothing Then Writer.Dispose()
                    Writer = Nothing
                    TracePath = path
                    If Not String.IsNullOrEmpty(path) Then
                        Writer = New StreamWriter(New FileStream(path, FileMode.Append, FileAccess.Write, FileShare.ReadWrite)) With {.AutoFlush = True}
                    End If
                End If
                If Writer IsNot Nothing Then Writer.WriteLine(String.Format(CultureInfo.InvariantCulture, format, args))
            End SyncLock
        End Sub

        Friend Function Argb(ByVal c As Color) As String
            Return c.ToArgb().ToString("X8")
        End Function

        ''' <summary>
        ''' Reads the whole file through a FileStream, so that MONO_IOMAP maps its backslashes.
        ''' </summary>
        Friend Function ReadFile(ByVal file As String) As MemoryStream
            Using fs As New FileStream(file, FileMode.Open, FileAccess.Read)
                Dim ms As New MemoryStream()
                fs.CopyTo(ms)
                ms.Position = 0
                Return ms
            End Using
        End Function

        ''' <summary>
        ''' Throws, as Direct3D does, when the data is not an image.
        ''' </summary>
        Friend Sub CheckImage(ByVal data As Stream)
            Using img As Image = Image.FromStream(data)
            End Using
        End Sub
    End Module

    Public Class Direct3D
    End Class

    Public Class PresentParameters
        Public Property BackBufferCount As Integer
        Public Property AutoDepthStencilFormat As Format
        Public Property EnableAutoDepthStencil As Boolean
        Public Property BackBufferWidth As Integer
        Public Property BackBufferHeight As Integer
        Public Property DeviceWindowHandle As IntPtr
        Public Property SwapEffect As SwapEffect
        Public Property Windowed As Boolean
        Public Property PresentationInterval As PresentInterval
        Public Property BackBufferFormat As Format
    End Class

    Public Structure Viewport
        Public X, Y, Width, Height As Integer
        Public MinZ, MaxZ As Single

        Public Sub New(ByVal x As Integer, ByVal y As Integer, ByVal width As Integer, ByVal height As Integer, ByVal minZ As Single, ByVal maxZ As Single)
            Me.X = x
            Me.Y = y
            Me.Width = width
            Me.Height = height
            Me.MinZ = minZ
            Me.MaxZ = maxZ
        End Sub
    End Structure

    Public Structure Material
        Public Emissive As Color
    End Structure

    Public Class Device
        Implements IDisposable

        Private Frames As Integer
        Friend World As Matrix

        Public Property Viewport As Viewport
        Public Property Material As Material

        Public Sub New(ByVal direct3D As Direct3D, ByVal adapter As Integer, ByVal type As DeviceType, ByVal window As IntPtr,
                       ByVal flags As CreateFlags, ByVal ParamArray presentParameters() As PresentParameters)
        End Sub

        Public Sub SetTransform(ByVal state As TransformState, ByVal value As Matrix)
            If state = TransformState.World Then World = value
        End Sub

        ''' <summary>
        ''' Sets world matrix number index; only the first one is kept.
        ''' </summary>
        Public Sub SetTransform(ByVal index As Integer, ByVal value As Matrix)
            If index = 0 Then World = value
        End Sub

        Public Sub SetTexture(ByVal sampler As Integer, ByVal texture As BaseTexture)
        End Sub

        Public Sub Clear(ByVal flags As ClearFlags, ByVal color As Color, ByVal z As Single, ByVal stencil As Integer)
        End Sub

        Public Sub BeginScene()
        End Sub

        Public Sub EndScene()
        End Sub

        ''' <summary>
        ''' Present always returns Success here, after counting the frame for the trace. Direct3D
        ''' 9's Present returns DeviceLost when the device is lost, so that result never reaches the
        ''' caller in this stub.
        ''' </summary>
        Public Function Present() As Result
            Frames += 1
            DrawTrace.Write("present {0}", Frames)
            Return ResultCode.Success
        End Function

        ''' <summary>
        ''' Always Success in this stub, whereas Direct3D 9 reports DeviceLost while the device is
        ''' lost and DeviceNotReset once it can be reset.
        ''' </summary>
        Public Function TestCooperativeLevel() As Result
            Return ResultCode.Success
        End Function

        Public Function GetBackBuffer(ByVal swapChain As Integer, ByVal index As Integer) As Surface
            Return New Surface()
        End Function

        Public Sub StretchRectangle(ByVal source As Surface, ByVal sourceRect As Rectangle, ByVal destination As Surface,
                                    ByVal destRect As Rectangle, ByVal filter As TextureFilter)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class BaseTexture
        Implements IDisposable

        ''' <summary>
        ''' The file the texture was loaded from, "-" for one made otherwise.
        ''' </summary>
        Friend FileName As String = "-"

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class Texture
        Inherits BaseTexture

        Private Sub New()
        End Sub

        Public Sub New(ByVal device As Device, ByVal width As Integer, ByVal height As Integer, ByVal levels As Integer,
                       ByVal usage As Usage, ByVal format As Format, ByVal pool As Pool)
        End Sub

        ''' <summary>
        ''' Only checks that the file is a readable image. The size, format, filter and colour key
        ''' arguments are ignored, while Direct3D sizes the texture from width and height and makes
        ''' pixels that match the colour key transparent.
        ''' </summary>
        Public Shared Function FromFile(ByVal device As Device, ByVal file As String, ByVal width As Integer, ByVal height As Integer,
                                        ByVal levels As Integer, ByVal usage As Usage, ByVal format As Format, ByVal pool As Pool,
                                        ByVal filter As Filter, ByVal mipFilter As Filter, ByVal colorKey As Integer) As Texture
            Using data As MemoryStream = DrawTrace.ReadFile(file)
                DrawTrace.CheckImage(data)
            End Using
            Return New Texture() With {.FileName = Path.GetFileName(file.Replace("\"c, "/"c))}
        End Function

        Public Shared Function FromStream(ByVal device As Device, ByVal stream As Stream, ByVal width As Integer, ByVal height As Integer,
                                          ByVal levels As Integer, ByVal usage As Usage, ByVal format As Format, ByVal pool As Pool,
                                          ByVal filter As Filter, ByVal mipFilter As Filter, ByVal colorKey As Integer) As Texture
            DrawTrace.CheckImage(stream)
            Return New Texture()
        End Function

        Public Function GetSurfaceLevel(ByVal level As Integer) As Surface
            Return New Surface()
        End Function
    End Class

    Public Class Surface
        Public Shared Function CreateOffscreenPlain(ByVal device As Device, ByVal width As Integer, ByVal height As Integer,
                                                    ByVal format As Format, ByVal pool As Pool) As Surface
            Return New Surface()
        End Function

        ''' <summary>
        ''' The image is checked but never copied into the surface, and the filter and colour key
        ''' are ignored, unlike Direct3D, which loads the pixels into the given surface.
        ''' </summary>
        Public Shared Function FromFile(ByVal surface As Surface, ByVal file As String, ByVal filter As Filter, ByVal colorKey As Integer) As Result
            Using data As MemoryStream = DrawTrace.ReadFile(file)
                DrawTrace.CheckImage(data)
            End Using
            Return ResultCode.Success
        End Function
    End Class

    Public Class Mesh
        Private Device As Device
        Private FileName As String

        ''' <summary>
        ''' Reads the bytes but does not parse them as a mesh, so a damaged X file loads here, while
        ''' Direct3D's loader fails on it; the flags are ignored.
        ''' </summary>
        Public Shared Function FromFile(ByVal device As Device, ByVal file As String, ByVal flags As Integer) As Mesh
            DrawTrace.ReadFile(file).Dispose()
            Return New Mesh() With {.Device = device, .FileName = Path.GetFileName(file.Replace("\"c, "/"c))}
        End Function

        Public Sub DrawSubset(ByVal subset As Integer)
            With Device.World.Value
                DrawTrace.Write("mesh {0} {1} at {2} {3} {4}", FileName, subset, .M41, .M42, .M43)
            End With
        End Sub
    End Class

    Public Class Sprite
        Implements IDisposable

        Public Property Transform As Matrix

        Public Sub New(ByVal device As Device)
        End Sub

        Public Sub Begin(ByVal flags As SpriteFlags)
        End Sub

        Public Sub [End]()
        End Sub

        Public Sub Draw(ByVal texture As Texture, ByVal sourceRect As Rectangle, ByVal center As Vector3, ByVal position As Vector3, ByVal color As Color)
            With Transform.Value
                DrawTrace.Write("sprite {0} {1} {2} {3} {4} at {5} {6} scale {7} {8} color {9}",
                                If(texture Is Nothing, "-", texture.FileName), sourceRect.X, sourceRect.Y, sourceRect.Width, sourceRect.Height,
                                .M41, .M42, .M11, .M22, DrawTrace.Argb(color))
            End With
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class Line
        Implements IDisposable

        Public Property Width As Single

        Public Sub New(ByVal device As Device)
        End Sub

        Public Sub Draw(ByVal vertices() As Vector2, ByVal color As Color)
            Dim points As New System.Text.StringBuilder()
            For Each v As Vector2 In vertices
                points.Append(String.Format(CultureInfo.InvariantCulture, " {0},{1}", v.X, v.Y))
            Next
            DrawTrace.Write("line {0}{1}", DrawTrace.Argb(color), points)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class Font
        Public Sub New(ByVal device As Device, ByVal font As System.Drawing.Font)
        End Sub
    End Class

    Public Class RenderToSurface
        Public Sub New(ByVal device As Device, ByVal width As Integer, ByVal height As Integer, ByVal format As Format, ByVal depthStencilFormat As Format)
        End Sub

        Public Sub BeginScene(ByVal surface As Surface, ByVal viewport As Viewport)
        End Sub

        Public Sub EndScene(ByVal filter As Filter)
        End Sub
    End Class

End Namespace
