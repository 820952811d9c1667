' Draws a sprite-based user interface of boxes and buttons with wrapped, bitmap-font captions
' through one SlimDX Direct3D9 sprite, and works out which box the mouse is over or has clicked.
' CreaObj adds objects to parallel arrays whose slot 0 is never used, so 0 can mean "none". Each
' frame, CheckMouse should run before DrawObjects, because the draw pass reads the hover flags and
' pressed-button id that CheckMouse sets. SetChrs loads the glyph position and width tables that
' the text routines use to measure and draw captions.
Imports System.Drawing
Imports System.IO


Public Class GraphClass

    ''' <summary>
    ''' All drawing goes through this one sprite, and every draw sets its Transform first because
    ''' that value carries over to later draws.
    ''' </summary>
    Dim Spr As SlimDX.Direct3D9.Sprite
    Dim SpriteMask(2) As SlimDX.Direct3D9.Texture
    Dim Xbmp(5) As Int16
    Dim Ybmp(5) As Int16
    Dim ChrW(5) As Byte
    Dim ChrH(5) As Byte
    ''' <summary>
    ''' Glyph width in pixels, indexed by character code minus 32 (clamped to 0..255) and by font
    ''' size index 0..5.
    ''' </summary>
    Dim LrgC(255, 5) As Byte
    Dim SpriteText(5) As SlimDX.Direct3D9.Texture
    Dim XEndText As Int16
    Dim IdMouseOn As Int16
    Dim IdMouseClick As Int16
    Dim Id3DButt As Int16
    Dim Id3DButt2 As Int16
    ''' <summary>
    ''' Parallel per-object arrays, all grown together by CreaObj; valid objects sit at indexes
    ''' 1..upper bound.
    ''' </summary>
    Dim Nobj(0) As Int16
    Public Ntxt(0) As String
    Dim Ns(0) As Int16
    Dim Nx(0) As Int16
    Dim Ny(0) As Int16
    Dim Nw(0) As Int16
    Dim Nh(0) As Int16
    Dim Nc1(0) As Color
    Dim Nc2(0) As Color
    Dim Nc3(0) As Color
    Dim IsOn(0) As Boolean

    ''' <summary>
    ''' Limits deserialization to the three array types the font file holds; any other type in the
    ''' stream throws, so SetChrs stops and logs instead of building it.
    ''' </summary>
    Private Class ChrsBinder
        Inherits Runtime.Serialization.SerializationBinder
        Public Overrides Function BindToType(ByVal assemblyName As String, ByVal typeName As String) As Type
            Dim tp As Type = Type.GetType(typeName & ", " & assemblyName)
            If tp Is GetType(Int16()) OrElse tp Is GetType(Byte()) OrElse tp Is GetType(Byte(,)) Then Return tp
            Throw New Runtime.Serialization.SerializationException("Unexpected type in font data: " & typeName)
        End Function
    End Class

    Public Sub New(ByVal s As SlimDX.Direct3D9.Sprite,
                   ByVal m() As SlimDX.Direct3D9.Texture,
                   ByVal t() As SlimDX.Direct3D9.Texture)
        Spr = s
        For i = 0 To m.GetUpperBound(0)
            SpriteMask(i) = m(i)
        Next i
        For i = 0 To t.GetUpperBound(0)
            SpriteText(i) = t(i)
        Next i
    End Sub

    Sub SetChrs(ByVal perc As String)
        ' The five arrays must be read in this exact order. If a read fails, the arrays already
        ' read keep their new values and the rest keep their old ones.
        Using fs = New FileStream(perc, FileMode.Open)
            Dim bf = New Runtime.Serialization.Formatters.Binary.BinaryFormatter
            bf.Binder = New ChrsBinder
            Try
                fs.Seek(0, SeekOrigin.Begin)
                Xbmp = DirectCast(bf.Deserialize(fs), Int16())
                Ybmp = DirectCast(bf.Deserialize(fs), Int16())
                ChrW = DirectCast(bf.Deserialize(fs), Byte())
                ChrH = DirectCast(bf.Deserialize(fs), Byte())
                LrgC = DirectCast(bf.Deserialize(fs), Byte(,))
            Catch ex As Exception
                Debug.Print(ex.Message)
            Finally
                fs.Close()
            End Try
        End Using
    End Sub
    Sub CreaObj(ByVal tObj As Int16, ByVal txt As String,
                ByVal s As Int16, ByVal x As Int16, ByVal y As Int16,
                ByVal w As Int16, ByVal h As Int16,
                ByVal c1 As Color, ByVal c2 As Color, ByVal c3 As Color)
        ' The new object always goes one past the current end, so the first call fills index 1.
        Dim n As Integer = Nobj.GetUpperBound(0) + 1
        ' ReDim Preserve keeps existing entries; the new IsOn slot starts False until CheckMouse
        ' runs.
        ReDim Preserve Nobj(n), Ntxt(n), Ns(n), Nx(n), Ny(n), Nw(n), Nh(n), Nc1(n), Nc2(n), Nc3(n), IsOn(n)
        Nobj(n) = tObj
        Ntxt(n) = txt
        Ns(n) = s
        Nx(n) = x
        Ny(n) = y
        Nw(n) = w
        Nh(n) = h
        Nc1(n) = c1
        Nc2(n) = c2
        Nc3(n) = c3
    End Sub
    ''' <summary>
    ''' Recomputes hover and click ids from scratch on each call, using button 0 of the two state
    ''' arrays.
    ''' </summary>
    Sub CheckMouse(ByVal xm As Int16, ByVal ym As Int16, ByVal zm As Int16,
                   ByVal bn() As Boolean, ByVal bo() As Boolean)
        Dim tObj As Int16
        Dim x As Int16
        Dim y As Int16
        Dim w As Int16
        Dim h As Int16
        IdMouseOn = 0
        IdMouseClick = 0
        Id3DButt = 0
        For i = 1 To Nobj.GetUpperBound(0)
            tObj = Nobj(i)
            x = Nx(i)
            y = Ny(i)
            w = Nw(i)
            h = Nh(i)
            ' The bounds are strict, so edge pixels don't count: with x=10 and w=100, only xm from
            ' 11 to 109 hits. If boxes overlap, the highest index wins.
            If xm > x And xm < x + w And ym > y And ym < y + h Then
                IsOn(i) = True
                IdMouseOn = i
                ' Type 5 clicks on release. A press over the button stores it in Id3DButt2,
                ' holding the button marks it Id3DButt so it draws pressed, and releasing while
                ' still over it reports the click.
                If tObj = 5 Then
                    If bo(0) = False And Id3DButt2 = i Then
                        Id3DButt2 = 0
                        IdMouseClick = i
                    End If
                    If bn(0) Then
                        Id3DButt2 = i
                    End If
                    If Id3DButt2 = i And bo(0) Then
                        Id3DButt = i
                    End If
                Else
                    ' Other types report a click as soon as bn(0) is true while the pointer is
                    ' over them.
                    If bn(0) Then
                        IdMouseClick = i
                    End If
                End If
            Else
                IsOn(i) = False
            End If
        Next i
        ' Releasing outside the pressed button clears the pending press, so no click is reported.
        If bo(0) = False Then Id3DButt2 = 0
    End Sub
    ''' <summary>
    ''' Zero in either output means no object, since index 0 is never filled.
    ''' </summary>
    Sub GetSelect(ByRef n1 As Int16, ByRef n2 As Int16)
        n1 = IdMouseOn
        n2 = IdMouseClick
    End Sub
    Sub DrawObjects()
        Dim c1 As Color
        Dim c2 As Color
        Dim c3 As Color
        Dim cc As Color
        Dim tObj As Int16
        Dim s As Int16
        Dim txt As String
        Dim x As Int16
        Dim y As Int16
        Dim w As Int16
        Dim h As Int16
        Dim t As SlimDX.Direct3D9.Texture
        Dim tA As Int16, tB As Int16
        For i = 1 To Nobj.GetUpperBound(0)
            tObj = Nobj(i)
            txt = Ntxt(i)
            s = Ns(i)
            x = Nx(i)
            y = Ny(i)
            w = Nw(i)
            h = Nh(i)
            c1 = Nc1(i)
            c2 = Nc2(i)
            c3 = Nc3(i)
            '*********** DRAW DI MASCHERE
            Try
                ' Each type draws its own backing first, and then the shared base box below is
                ' drawn over it at (x, y).
                Select Case tObj
                    ' Draws a translucent black shadow of the box size, offset 6 pixels right and
                    ' down.
                    Case 2 'BTNmap
                        Spr.Transform = SlimDX.Matrix.Transformation2D(
                            New SlimDX.Vector2(0, 0), 0, New SlimDX.Vector2(1, 1), New SlimDX.Vector2(0, 0), 0, New SlimDX.Vector2(x + 6, y + 6))
                        Spr.Draw(SpriteMask(2), New Rectangle(0, 0, w, h), New SlimDX.Vector3(0, 0, 0), New SlimDX.Vector3(0, 0, 0),
                                 Color.FromArgb(80, 0, 0, 0))
                    ' Draws a frame 6 pixels bigger on every side, so it is w+12 by h+12, taken
                    ' from the top-left of the chosen mask texture.
                    Case 3, 4 'BTN
                        If tObj = 3 Then t = SpriteMask(1) Else t = SpriteMask(2)
                        Spr.Transform = SlimDX.Matrix.Transformation2D(
                            New SlimDX.Vector2(0, 0), 0, New SlimDX.Vector2(1, 1), New SlimDX.Vector2(0, 0), 0, New SlimDX.Vector2(x - 6, y - 6))
                        Spr.Draw(t, New Rectangle(0, 0, w + 12, h + 12), New SlimDX.Vector3(0, 0, 0), New SlimDX.Vector3(0, 0, 0),
                                 c3)
                    Case 5 'BTN3D
                        Spr.Transform = SlimDX.Matrix.Transformation2D(
                            New SlimDX.Vector2(0, 0), 0, New SlimDX.Vector2(1, 1), New SlimDX.Vector2(0, 0), 0, New SlimDX.Vector2(x - 6, y - 6))
                        ' While held, the fill and edge textures swap, so the bevel looks pressed
                        ' in.
                        If Id3DButt = i Then
                            tA = 2
                            tB = 1
                        Else
                            tA = 1
                            tB = 2
                        End If
                        Spr.Draw(SpriteMask(tA), New Rectangle(0, 0, w + 12, h + 12), New SlimDX.Vector3(0, 0, 0), New SlimDX.Vector3(0, 0, 0),
                                 c3)
                        'DRAW SHADOWS
                        For j = 0 To 5
                            'taglio fine alto
                            Spr.Transform = SlimDX.Matrix.Transformation2D(
                                New SlimDX.Vector2(0, 0), 0, New SlimDX.Vector2(1, 1), New SlimDX.Vector2(0, 0), 0, New SlimDX.Vector2(x - 6 + j, y + h - j + 5))
                            Spr.Draw(SpriteMask(tB), New Rectangle(0, 0, w + 6 - j, 1), New SlimDX.Vector3(0, 0, 0), New SlimDX.Vector3(0, 0, 0),
                                  c3)
                            'taglio fine destro
                            Spr.Transform = SlimDX.Matrix.Transformation2D(
                                New SlimDX.Vector2(0, 0), 0, New SlimDX.Vector2(1, 1), New SlimDX.Vector2(0, 0), 0, New SlimDX.Vector2(x + w + 5 - j, y + j - 6))
                            Spr.Draw(SpriteMask(tB), New Rectangle(0, 0, 1, h + 12 - j), New SlimDX.Vector3(0, 0, 0), New SlimDX.Vector3(0, 0, 0),
                                     c3)
                        Next
                End Select
                Spr.Transform = SlimDX.Matrix.Transformation2D(
                           New SlimDX.Vector2(0, 0), 0, New SlimDX.Vector2(1, 1), New SlimDX.Vector2(0, 0), 0, New SlimDX.Vector2(x, y))
                Spr.Draw(SpriteMask(0), New Rectangle(0, 0, w, h), New SlimDX.Vector3(0, 0, 0), New SlimDX.Vector3(0, 0, 0),
                         c3)
            Catch ex As Exception

            End Try
            ' Hover color c2 comes from the IsOn flag that CheckMouse set.
            If IsOn(i) Then
                cc = c2
            Else
                cc = c1
            End If
            DrawTextJustify(txt, s, x, y, w, h, TextJust.Center, cc)
        Next i
    End Sub
    Private Sub DrawTextJustify(ByVal m As String, ByVal s As Int16,
                                ByVal x As Int16, ByVal y As Int16, ByVal w As Int16, ByVal h As Int16,
                                ByVal tj As TextJust, ByVal c As Color)
        Dim a, b As Int16
        Dim rig As String = ""
        Dim r() As String
        Dim tr(99) As String
        Dim nr As Integer
        Dim trm As Int16
        Dim Hut As Integer
        ' Greedy word wrap into at most 100 lines. nr collects the total block height, one font
        ' row per line.
        r = m.Split(" ")
        Hut = r.GetUpperBound(0)
        nr = 0
        Dim mx As Int16
        Dim y1 As Double
        Dim t As String
        Dim tx As Int16
        Try
            If Hut = 0 Then 'una sola parola
                tr(0) = r(0)
                trm = 1
                nr = ChrH(s)
            Else
                Do
                    rig = rig & r(a) & " "
                    ' Measures the line plus the next word; the trailing space is counted in the
                    ' width.
                    If Me.GetLenght(rig & r(a + 1), s) > w Then
                        tr(trm) = rig.TrimEnd(" ").TrimStart(" ")
                        trm = trm + 1
                        nr = nr + ChrH(s)
                        rig = ""
                        If a >= Hut - 1 Then Exit Do
                        a = a + 1
                    Else
                        a = a + 1
                        If a = Hut Then Exit Do
                    End If
                Loop
                ' Adds the last word. With words "A B C" where "A B C" is too wide, the lines are
                ' "A B" and " C" (the leading space is trimmed when drawn). If it fits, the single
                ' line is "A B C".
                If a >= Hut - 1 Then
                    a = Hut - 1
                    tr(trm) = rig.TrimEnd(" ") & " " & r(a + 1)
                    trm = trm + 1
                    nr = nr + ChrH(s)
                End If
            End If
        Catch ex As Exception
            Debug.Print(ex.Message)
            Exit Sub
        End Try
        ' Centers the block vertically. With h=40 and two 12-pixel lines, nr=24 and the text
        ' starts at y+8.
        y1 = y + (h / 2 - nr / 2)
        For b = 0 To trm - 1
            t = tr(b).TrimEnd(" ").TrimStart(" ")
            tx = Me.GetLenght(t, s)
            mx = 0
            Select Case tj
                Case TextJust.Center
                    ' For example, w=100 and tx=40 give mx=x+30. The Int16 assignment rounds any
                    ' half pixel.
                    mx = x + w / 2 - tx / 2
                Case TextJust.Left
                    mx = x
                Case TextJust.Right
                    mx = x + w - tx
            End Select
            DrawString(t, mx, y1, s, c)
            y1 = y1 + ChrH(s)
        Next b
    End Sub
    ''' <summary>
    ''' The x parameter is a local copy that DrawC moves forward glyph by glyph. XEndText ends up
    ''' holding the total drawn width.
    ''' </summary>
    Private Sub DrawString(ByVal m As String, ByVal x As Int16, ByVal y As Int16, ByVal size As Byte, ByVal col As Color)
        Dim C As Int16
        XEndText = 0
        For i As Integer = 1 To Len(m)
            C = Asc(Mid$(m, i, 1)) - 32
            Me.DrawC(x, y, C, size, col)
        Next i
    End Sub
    ''' <summary>
    ''' Moves XX forward by the glyph's width through ByRef. A glyph that fails to draw still moves
    ''' it if its width was already read.
    ''' </summary>
    Private Sub DrawC(ByRef XX As Int16, ByRef YY As Int16, ByVal C As Int16, ByVal J As Byte, ByVal col As Color)
        Dim I As Int16
        Dim Supp_C As Int16
        Dim LargC As Integer
        Dim XS As Integer
        Dim YS As Integer
        Dim ShadowOn As Boolean = False
        I = J
        If C < 0 Then C = 0
        If C > 255 Then C = 255
        Supp_C = C
        If C >= 95 Then Supp_C = C - 96
        Try
            ' The font texture is a grid of 32 glyphs per row. For 'A' (65), C=33, which gives row
            ' 1 and column 1, so the glyph's source is at (ChrW, ChrH).
            YS = Int(Supp_C / 32) * ChrH(I)
            XS = ChrW(I) * (C And 31)
            LargC = LrgC(C, I)
            If ShadowOn Then
                PutText(SpriteText(I), XX + 2, YY + 2, XS, YS, XS + LargC, YS + ChrH(I), Color.Black)
            End If
            Me.PutText(SpriteText(I), XX, YY, XS, YS, XS + LargC, YS + ChrH(I), col)
        Catch ex As Exception
        End Try
        XX = XX + LargC
        XEndText = XEndText + LargC
    End Sub
    ''' <summary>
    ''' Copies the texture region from (xa, ya) to (xb, yb) to screen position (x, y). A zero or
    ''' negative size draws nothing. The rotation center has no effect because the rotation is 0.
    ''' </summary>
    Private Sub PutText(ByVal tt As SlimDX.Direct3D9.Texture,
                        ByVal x As Int16, ByVal y As Int16,
                        ByVal xa As Int16, ByVal ya As Int16,
                        ByVal xb As Int16, ByVal yb As Int16,
                        ByVal col As Color)
        Dim w As Int16 = xb - xa
        Dim h As Int16
        If w < 0 Then w = 0
        h = yb - ya
        If h < 0 Then h = 0 : Exit Sub
        If w > 0 And h > 0 Then
            Spr.Transform = SlimDX.Matrix.Transformation2D(
                    New SlimDX.Vector2(0, 0), 0, New SlimDX.Vector2(1, 1), New SlimDX.Vector2(24, 44), 0, New SlimDX.Vector2(x, y))
            Spr.Draw(tt, New Rectangle(xa, ya, w, h), New SlimDX.Vector3(0, 0, 0), New SlimDX.Vector3(0, 0, 0), col)
        End If
    End Sub
    ''' <summary>
    ''' Adds up the same LrgC widths that DrawC uses to move forward, so measured widths match drawn
    ''' widths.
    ''' </summary>
    Private Function GetLenght(ByVal m As String, ByVal size As Int16) As Int16
        Dim N As Integer
        Dim LargC As Integer
        Dim Supp_C As Integer
        Dim I As Integer
        GetLenght = 0
        For i = 1 To Len(m)
            N = Asc(Mid$(m, i, 1)) - 32
            If N < 0 Then N = 0
            If N > 255 Then N = 255
            Supp_C = N
            If N >= 95 Then Supp_C = N - 96
            LargC = LrgC(N, size)
            GetLenght = GetLenght + LargC
        Next
    End Function

    ''' <summary>
    ''' Same as PutText, but the source region comes from the base mask texture instead of a font
    ''' texture.
    ''' </summary>
    Public Sub PutTextProva(ByVal x As Int16, ByVal y As Int16,
                        ByVal xa As Int16, ByVal ya As Int16,
                        ByVal xb As Int16, ByVal yb As Int16,
                        ByVal col As Color)
        Dim w As Int16 = xb - xa
        Dim h As Int16
        If w < 0 Then w = 0
        h = yb - ya
        If h < 0 Then h = 0 : Exit Sub
        If w > 0 And h > 0 Then
            Spr.Transform = SlimDX.Matrix.Transformation2D(
                    New SlimDX.Vector2(0, 0), 0, New SlimDX.Vector2(1, 1), New SlimDX.Vector2(24, 44), 0, New SlimDX.Vector2(x, y))
            Spr.Draw(SpriteMask(0), New Rectangle(xa, ya, w, h), New SlimDX.Vector3(0, 0, 0), New SlimDX.Vector3(0, 0, 0), col)
        End If
    End Sub
End Class
