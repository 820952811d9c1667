' Holds the program's global Direct3D 9 and DirectInput state through SlimDX, and the routines
' that set it up, draw 2D sprites and bitmap-font text, read input and keep a frame-based clock.
' Setup depends on order: SetStart fills the asset paths and ball defaults, SetScreen creates
' Device and the input cooperative level, and SetDevice then makes the sprites and calls
' SetGraphic to load textures, meshes and camera matrices. Each frame, ReadKeyboard and ReadMouse
' turn device state into held and newly-pressed flags, which KeyToString and ReadKeyJoy4Players
' consume. Text drawing uses the glyph tables read by SetChrs, and it shares the sprite s0 with
' the Put routines.
Imports System.Math
Imports SlimDX
Imports SlimDX.Direct3D9
Imports SlimDX.DirectInput
Imports SlimDX.Multimedia


Module Initial

   '---------------------  direct X : ------------------
   Public dinput As Object = New SlimDX.DirectInput.DirectInput
   ''' <summary>
   ''' SetScreen replaces this with Background Or Nonexclusive, and SetKeyboard and SetMouse read
   ''' it, so those two must run after SetScreen.
   ''' </summary>
   Public cooperativeLevel As Object = New CooperativeLevel
   Public direct3D As Direct3D = New Direct3D()
   Public presentParams As New PresentParameters
   Public Device As SlimDX.Direct3D9.Device

   '----------------------------------------------

   Public Tastiera As Keyboard
   Public IlMouse As Mouse
   Public backB As Surface
   Public ff As Surface 'backgroundimage
   Public s0 As Sprite
   Public s2 As Sprite
   Public testo As Font  'font
   Public GrCl As GraphClass
   ''' <summary>
   ''' Cursor position in Form1 client pixels, set by ReadMouse; ZMouse holds the Z value of the
   ''' DirectInput mouse state.
   ''' </summary>
   Public XMouse, YMouse, ZMouse As Short
   ''' <summary>
   ''' Cursor position from the previous ReadMouse call, so the difference from XMouse/YMouse is the
   ''' movement between reads.
   ''' </summary>
   Public XMouseO, YMouseO As Short
   Public IdMouseOn As Short
   Public IdMouseClick As Short
   Public InvertKeyJoy As Boolean

   Public KRatioScreen As RatioScreen
   Public XGameWnd, YGameWnd, WGameWnd, HGameWnd As Integer
   Public KGameWnd As Single
   Public IsPause As Boolean
   Public IsSaveScreenShot As Boolean
   Public Perc0 As String
   Public Perc1 As String
   Public Perc2 As String
   Public Perc3 As String
   Public Perc4 As String
   Public Perc5 As String
   ''' <summary>
   ''' For each font size 0 to 5, these hold the glyph cell width and height in pixels, read from
   ''' chrs.dat by SetChrs.
   ''' </summary>
   Dim ChrW(5) As Byte
   Dim ChrH(5) As Byte
   ''' <summary>
   ''' LrgC(c, size) is the advance width of glyph c (character code minus 32) in that font size;
   ''' DrawC and LenString both sum it.
   ''' </summary>
   Dim LrgC(255, 5) As Byte
   ''' <summary>
   ''' One glyph sheet per font size, loaded in SetGraphic from 0.png to 5.png.
   ''' </summary>
   Dim SpriteText(5) As Texture
   Dim SpriteMask(2) As Texture
   Dim Xbmp(5) As Short
   Dim Ybmp(5) As Short

   Public Joysticks(3) As SlimDX.DirectInput.Joystick
   Public JoyAttivo(3) As Boolean
   Public statej(3) As JoystickState
   ''' <summary>
   ''' KeysPlayer(action, player) holds the keyboard key for each of four actions of each of four
   ''' players, set in ReadKeyJoy4Players.
   ''' </summary>
   Public KeysPlayer(3, 3) As Short
   ''' <summary>
   ''' KNowPlayer holds the action bits that became set on the latest ReadKeyJoy4Players call;
   ''' KOldPlayer holds every bit held at that call.
   ''' </summary>
   Public KNowPlayer(3), KOldPlayer(3) As Byte

   ''' <summary>
   ''' KeyboardStateNow(i) is True only on the read where key i went down; KeyboardStateOld(i) is
   ''' whether the key is held as of the latest ReadKeyboard.
   ''' </summary>
   Public KeyboardStateNow(255), KeyboardStateOld(255) As Boolean
   Public KeyboardStateCnt(255) As Short
   ''' <summary>
   ''' The same pair of flags for mouse buttons 0 to 2, kept by ReadMouse.
   ''' </summary>
   Public BMouseN(2), BMouseO(2) As Boolean

   ''' <summary>
   ''' Maps the signs of a joystick's X and Y, each shifted into 0..2, to a direction number; filled
   ''' in SetStart.
   ''' </summary>
   Public DRZ(2, 2) As Integer
   Public JoyOld(2), JoyX(2) As Integer
   Public FireOld(2), FireX(2) As Integer
   ''' <summary>
   ''' Total advance width of the last string drawn by DrawString.
   ''' </summary>
   Private XEndText As Short
   ''' <summary>
   ''' Clock advanced by SetTime: LoopCounter counts calls, and Secondi and Minuti hold the elapsed
   ''' time derived from it.
   ''' </summary>
   Public Minuti, Secondi, LoopCounter As Short

#Region "Set Direct3D Routines"

   ''' <summary>
   ''' Creates the two sprites that SetGraphic expects to exist, since it disposes and recreates
   ''' them; Device must already have been made by SetScreen.
   ''' </summary>
   Public Sub SetDevice()
      s0 = New Sprite(Device)
      s2 = New Sprite(Device)

      SetGraphic()

   End Sub


   ''' <summary>
   ''' Fills presentParams for a full-screen 32-bit back buffer with a 16-bit depth buffer and
   ''' creates the hardware Device on adapter 0; if creation throws, End stops the program at once.
   ''' </summary>
   Public Sub SetScreen(ByVal width As Integer, ByVal height As Integer, _
           ByVal fhWnd As IntPtr)

      With presentParams

         .BackBufferCount = 1
         .AutoDepthStencilFormat = Format.D16
         .EnableAutoDepthStencil = True
         .BackBufferWidth = width
         .BackBufferHeight = height
         .DeviceWindowHandle = fhWnd
         .SwapEffect = SwapEffect.Discard
         .Windowed = False
         ' The next assignment overrides this one, so frames are presented immediately rather than
         ' waiting for the vertical refresh.
         .PresentationInterval = PresentInterval.One
         .PresentationInterval = PresentInterval.Immediate ' (per il TV)
         .BackBufferFormat = Format.X8R8G8B8

      End With
      Try
         Device = New SlimDX.Direct3D9.Device(direct3D, 0, SlimDX.Direct3D9.DeviceType.Hardware, fhWnd, _
            CreateFlags.HardwareVertexProcessing, New PresentParameters() {presentParams})

      Catch msobx As Exception

         End

      End Try

      ' Background Or Nonexclusive lets the keyboard and mouse be read even when the window lacks
      ' focus, without taking them from other programs.
      cooperativeLevel = SlimDX.DirectInput.CooperativeLevel.Background Or SlimDX.DirectInput.CooperativeLevel.Nonexclusive
      ' With these two result codes ignored, SlimDX reports a lost or not-yet-reset device as a
      ' result value instead of throwing an exception.
      Configuration.AddResultWatch(SlimDX.Direct3D9.ResultCode.DeviceLost, ResultWatchFlags.AlwaysIgnore)
      Configuration.AddResultWatch(SlimDX.Direct3D9.ResultCode.DeviceNotReset, ResultWatchFlags.AlwaysIgnore)

   End Sub


   Public Sub SetKeyboard()
      Tastiera = New Keyboard(dinput)

      Tastiera.SetCooperativeLevel(Form1.Handle, cooperativeLevel)

   End Sub

   Public Sub SetMouse()
      IlMouse = New Mouse(dinput)

      IlMouse.SetCooperativeLevel(Form1.Handle, cooperativeLevel)

   End Sub


   ''' <summary>
   ''' Opens up to four attached game controllers, in enumeration order, into slots 0 to 3. It sets
   ''' every axis to report -5000 to 5000, acquires each controller, and marks the slot active with
   ''' a fresh state object; slots with no controller stay inactive.
   ''' </summary>
   Public Sub SetJoysticks()
      Dim x As Short
      x = 0
      For Each di As DeviceInstance In dinput.GetDevices(DeviceClass.GameController, DeviceEnumerationFlags.AttachedOnly)
         Joysticks(x) = New Joystick(dinput, di.InstanceGuid)
         Joysticks(x).SetCooperativeLevel(Form1.Handle, _
               cooperativeLevel.Exclusive Or cooperativeLevel.Foreground)

         For Each doi As DeviceObjectInstance In Joysticks(x).GetObjects()
            If (doi.ObjectType And ObjectDeviceType.Axis) <> 0 Then
               ' With this range, full deflection reads ±5000 and the centre reads near 0.
               Joysticks(x).GetObjectPropertiesById(doi.ObjectType).SetRange(-5000, 5000)
            End If
         Next

         Joysticks(x).Acquire()

         If Joysticks(x) Is Nothing Then
            JoyAttivo(x) = False
         Else
            statej(x) = New JoystickState()
            JoyAttivo(x) = True
         End If
         x += 1S
         ' Stops after the fourth controller because the joystick arrays hold four slots.
         If x > 3 Then Exit For
      Next

   End Sub

   ''' <summary>
   ''' Loads the textures, background surface, font, meshes and camera for the fixed 1024×768
   ''' layout. It needs Device, the sprites made by SetDevice and the paths set by SetStart.
   ''' </summary>
   Public Sub SetGraphic()

      Game.SpriteTitolo = creaTexture(Perc1 & "Titolo.png", 1024, 768, Color.FromArgb(255, 0, 0, 0).ToArgb)


      Dim id As Integer
      Dim sr As Result

      ' The size requested for each glyph sheet comes from Xbmp/Ybmp, which SetChrs reads from
      ' chrs.dat.
      For id = 0 To 5
         SpriteText(id) = Texture.FromFile(Device, Perc1 & CStr(id) & ".png", Xbmp(id), Ybmp(id), 1, Usage.None, Format.Unknown, Pool.Default, Filter.Linear, Filter.Linear, Color.FromArgb(255, 0, 0, 0).ToArgb)
      Next

      Game.SpriteBar = creaTexture(Perc1 & "bar.png", 1024, 45, Color.FromArgb(255, 0, 0, 0).ToArgb)
      Game.SpriteGioc = creaTexture(Perc1 & "gioc.png", 1024, 80, Color.FromArgb(255, 0, 0, 0).ToArgb)
      ' Unlike the other images, this one keys out white rather than black.
      Game.SpriteC = creaTexture(Perc1 & "c.png", 250, 60, Color.FromArgb(255, 255, 255, 255).ToArgb)


      Game.Sprites1 = creaTexture(Perc1 & "Tile00.png", 583, 249, Color.FromArgb(255, 0, 0, 0).ToArgb)
      ' A default-pool off-screen surface the size of the screen; the next line loads the image
      ' into it with black as the colour key.
      ff = Surface.CreateOffscreenPlain(Device, 1024, 768, Format.X8R8G8B8, Pool.Default) 'background
      sr = Surface.FromFile(ff, Perc1 & "sfondo.png", Filter.None, Color.Black.ToArgb)

      backB = Device.GetBackBuffer(0, 0)
      Game.SpriteCursor = Texture.FromFile(Device, Perc1 & "cursore.png", 32, 42, 1, Usage.None, Format.Unknown, Pool.Default, Filter.Linear, Filter.Linear, Color.FromArgb(255, 0, 0, 0).ToArgb)

      ' Disposes the sprites made by SetDevice and creates new ones, so s0 and s2 must already
      ' exist when SetGraphic runs.
      s0.Dispose()
      s2.Dispose()
      s0 = New Sprite(Device)
      s2 = New Sprite(Device)
      testo = creaFont(New Drawing.Font("Arial", 14, Drawing.FontStyle.Bold))

      ' GrCl shares s0 and both texture arrays, so it draws with the same sprite and glyph sheets
      ' as this module.
      GrCl = New GraphClass(s0, SpriteMask, SpriteText)


      GrCl.SetChrs(Perc2 & "chrs.dat")

      '--------------------------------------------------
      '       ROUTINES DA APPLICARE SOLO AL SETUP
      '--------------------------------------------------
      Device.Viewport = New Viewport(0, 0, 1024, 768, 0, 1000)
      ' A 60-degree field of view, a 4:3 aspect ratio, a near plane at 5 and a far plane at 1000.
      Game.projection = Matrix.PerspectiveFovLH(CSng(PI / 3.0), 1024 / 768, 5.0F, 1000.0F)
      ' The eye is 185 units up the Y axis above the point (0,0,-25), looking straight down with Z
      ' as the up direction, so the scene is seen from above.
      Game.lookAt = Matrix.LookAtLH(New Vector3(0, 185, -25), New Vector3(0, 0, -25), New Vector3(0, 0, 1))

      Device.SetTransform(TransformState.Projection, Game.projection)
      Device.SetTransform(TransformState.View, Game.lookAt)

      ' If any mesh fails to load, the program ends.
      Try

         Game.pmesh(0) = Mesh.FromFile(Device, Perc4 & "table1.x", 2176)
         Game.pmesh(1) = Mesh.FromFile(Device, Perc4 & "table2.x", 2176)
         Game.pmesh(2) = Mesh.FromFile(Device, Perc4 & "table3.x", 2176)
         Game.pmesh(3) = Mesh.FromFile(Device, Perc4 & "table4.x", 2176)
         Game.pmesh(5) = Mesh.FromFile(Device, Perc4 & "table5.x", 2176)
         Game.bilia2 = Mesh.FromFile(Device, Perc4 & "bilia.x", 2176)
         Game.Stecca = Mesh.FromFile(Device, Perc4 & "stecca.x", 2176)
         Game.PavTapp = Mesh.FromFile(Device, Perc4 & "pavtapp.x", 2176)
         Game.parete(0) = Mesh.FromFile(Device, Perc4 & "p1.x", 2176)


      Catch ex As Exception

         End

      End Try

      Game.Tex1a = creaTexture(Perc4 & "metal.jpg", 800, 600, Color.Black.ToArgb)
      Game.Tex1b = creaTexture(Perc4 & "radica.jpg", 800, 600, Color.Black.ToArgb)
      Game.Tex1c = creaTexture(Perc4 & "tappeto.png", 500, 250, Color.Black.ToArgb)
      Game.Pavimento = creaTexture(Perc4 & "pav3.jpg", 800, 600, Color.Black.ToArgb)
      Game.SottoTav = creaTexture(Perc4 & "sottotav.jpg", 930, 707, Color.Black.ToArgb)

      ' Str puts a leading space before a non-negative number and Trim removes it, so id 7 gives
      ' BILIA7.bmp.
      For id = 0 To 15
         Game.TexBall(id) = creaTexture(Perc5 & "BILIA" & Trim(Str(id)) & ".bmp", 256, 128, Color.FromArgb(0, 0, 0, 0).ToArgb)
      Next
      If False Then

         Dim rtt As New Texture(Device, 256, 256, 1, Usage.RenderTarget, Format.R5G6B5, Pool.Default)  'Usage.RenderTargeT->disponibile poi (.lock),  Pool.Default: solo Gcard, altrimen qnd definisco inc. GCard e se cambio grafica serve reset
         Dim rts As New RenderToSurface(Device, 256, 256, Format.R5G6B5, Format.D16)
         Dim vp As Viewport
         vp.Width = 256 : vp.Height = 256 : vp.MaxZ = 1
         rts.BeginScene(rtt.GetSurfaceLevel(0), vp)
         rts.EndScene(Filter.None)
      End If

   End Sub


   ''' <summary>
   ''' Loads an image as a texture scaled to larg × altz, with one mip level, the file's own pixel
   ''' format, linear filtering and the default pool; pixels equal to colore become transparent.
   ''' </summary>
   Function creaTexture(ByVal filesrc As String, _
         ByVal larg As Integer, _
         ByVal altz As Integer, _
         Optional ByVal colore As Integer = 0 _
         ) As BaseTexture

      Return Texture.FromFile(Device, _
           filesrc, _
           larg, altz, 1, 0, _
           SlimDX.Direct3D9.Format.Unknown, _
           SlimDX.Direct3D9.Pool.Default, _
           SlimDX.Direct3D9.Filter.Linear, _
           SlimDX.Direct3D9.Filter.Linear, _
           colore)

   End Function

   Public Function creaFont(ByVal f As System.Drawing.Font) As Font
      Return New Font(Device, f)
   End Function

   ''' <summary>
   ''' Draws the source rectangle (xa,ya)-(xb,yb) of tx at screen point (x,y) with tint col through
   ''' s0, and draws nothing when the width or height is zero or negative. For example, xa=10 and
   ''' xb=30 give a width of 20, while xb=5 clamps it to 0 and skips the draw. The rotation is 0, so
   ''' the rotation centre (24,44) has no effect.
   ''' </summary>
   Public Sub PutText(ByVal tx As Texture, ByVal x As Short, ByVal y As Short, ByVal xa As Short, _
        ByVal ya As Short, ByVal xb As Short, ByVal yb As Short, ByVal col As System.Drawing.Color)

      Dim L, L1 As Short
      L = xb - xa
      If L < 0 Then L = 0
      L1 = yb - ya
      If L1 < 0 Then L1 = 0

      If L > 0 And L1 > 0 Then
         s0.Transform = Matrix.Transformation2D(New Vector2(0, 0), 0, New Vector2(1, 1), New Vector2(24, 44), 0, New Vector2(x, y))
         s0.Draw(tx, New Drawing.Rectangle(xa, ya, L, L1), New Vector3(0, 0, 0), New Vector3(0, 0, 0), col)
      End If

   End Sub

   ''' <summary>
   ''' Same as PutText, but scaled by 0.1333 on both axes, so a 510-pixel-wide source comes out
   ''' about 68 pixels wide.
   ''' </summary>
   Public Sub PutText2(ByVal tx As Texture, ByVal x As Short, ByVal y As Short, ByVal xa As Short, _
        ByVal ya As Short, ByVal xb As Short, ByVal yb As Short, ByVal col As System.Drawing.Color)

      Dim L, L1 As Short
      L = xb - xa
      If L < 0 Then L = 0
      L1 = yb - ya
      If L1 < 0 Then L1 = 0

      If L > 0 And L1 > 0 Then
         s0.Transform = Matrix.Transformation2D(New Vector2(0, 0), 0, New Vector2(0.1333, 0.1333), New Vector2(24, 44), 0, New Vector2(x, y))
         s0.Draw(tx, New Drawing.Rectangle(xa, ya, L, L1), New Vector3(0, 0, 0), New Vector3(0, 0, 0), col)
      End If

   End Sub

   ''' <summary>
   ''' PutText with a white tint, so the texture keeps its own colours.
   ''' </summary>
   Public Sub PutSprite(ByVal tx As Texture, ByVal x As Short, ByVal y As Short, ByVal xa As Short, _
         ByVal ya As Short, ByVal xb As Short, ByVal yb As Short)

      Dim L, L1 As Short
      L = xb - xa
      If L < 0 Then L = 0
      L1 = yb - ya
      If L1 < 0 Then L1 = 0

      If L > 0 And L1 > 0 Then
         s0.Transform = Matrix.Transformation2D(New Vector2(0, 0), 0, New Vector2(1, 1), New Vector2(24, 44), 0, New Vector2(x, y))
         s0.Draw(tx, New Drawing.Rectangle(xa, ya, L, L1), New Vector3(0, 0, 0), New Vector3(0, 0, 0), Drawing.Color.White)
      End If
   End Sub

   ''' <summary>
   ''' PutText with a separate scale sx and sy for each axis, applied about the top-left corner
   ''' before the move to (x,y).
   ''' </summary>
   Public Sub PutScaleSprite(ByVal tx As Texture, ByVal x As Short, ByVal y As Short, ByVal xa As Short, _
         ByVal ya As Short, ByVal xb As Short, ByVal yb As Short, ByVal sx As Single, ByVal sy As Single, ByVal col As System.Drawing.Color)

      Dim L, L1 As Short
      L = xb - xa
      If L < 0 Then L = 0
      L1 = yb - ya
      If L1 < 0 Then L1 = 0

      If L > 0 And L1 > 0 Then
         s0.Transform = Matrix.Transformation2D(New Vector2(0, 0), 0, New Vector2(sx, sy), New Vector2(24, 44), 0, New Vector2(x, y))
         s0.Draw(tx, New Drawing.Rectangle(xa, ya, L, L1), New Vector3(0, 0, 0), New Vector3(0, 0, 0), col)
      End If
   End Sub


   ''' <summary>
   ''' Draws untinted with alpha a: 255 is opaque, 0 is invisible, and 128 is about half
   ''' transparent.
   ''' </summary>
   Public Sub PutOpacitySprite(ByVal tx As Texture, ByVal x As Short, ByVal y As Short, ByVal xa As Short, _
                   ByVal ya As Short, ByVal xb As Short, ByVal yb As Short, ByVal a As Byte)

      Dim L, L1 As Short
      L = xb - xa
      If L < 0 Then L = 0
      L1 = yb - ya
      If L1 < 0 Then L1 = 0

      If L > 0 And L1 > 0 Then
         s0.Transform = Matrix.Transformation2D(New Vector2(0, 0), 0, New Vector2(1, 1), New Vector2(24, 44), 0, New Vector2(x, y))
         s0.Draw(tx, New Drawing.Rectangle(xa, ya, L, L1), New Vector3(0, 0, 0), New Vector3(0, 0, 0), Color.FromArgb(a, 255, 255, 255))
      End If

   End Sub

   ''' <summary>
   ''' Sets the direction table, the asset folders under the program's start-up folder and the
   ''' initial state of balls 0 to 21. It must run before SetGraphic, which builds its file names
   ''' from Perc1 to Perc5.
   ''' </summary>
   Public Sub SetStart()

      ' DRZ(dx+1, dy+1) is 0 for the centre, then 1 to 8 going round clockwise in screen terms
      ' from (0,-1) through (1,-1) and (1,0); for example, dx=1 and dy=0 give DRZ(2,1)=3.
      DRZ(0, 0) = 8
      DRZ(0, 1) = 7
      DRZ(0, 2) = 6
      DRZ(1, 0) = 1
      DRZ(1, 1) = 0
      DRZ(1, 2) = 5
      DRZ(2, 0) = 2
      DRZ(2, 1) = 3
      DRZ(2, 2) = 4
      Perc0 = Application.StartupPath
      Perc1 = Perc0 + "\bmp\"
      Perc2 = Perc0 + "\dati\"
      Perc3 = Perc0 + "\ScreenShot\"
      Perc4 = Perc0 + "\3d\"
      Perc5 = Perc0 + "\bilie\"

      Dim id As Integer

      For id = 0 To 21
         ' Every ball gets the same radius and a mass equal to it, starting still and not
         ' pocketed; only ball 0 is the white one.
         Game.b(id).Radius = 2.86F
         Game.b(id).Vx = 0
         Game.b(id).Vy = 0
         Game.b(id).Mass = Game.b(id).Radius
         Game.b(id).InBuca = 0

         Game.b(id).IsWhite = (id = 0)
      Next
      SetColorsN()

   End Sub

   ''' <summary>
   ''' Gives balls 0 to 15 a display colour; balls 9 to 15 repeat the colours of 1 to 7, and balls
   ''' 16 to 21 keep whatever colour they already had.
   ''' </summary>
   Private Sub SetColorsN()

      Game.b(0).Colore = Drawing.Color.FromArgb(250, 250, 250)
      Game.b(1).Colore = Drawing.Color.FromArgb(250, 250, 0)
      Game.b(2).Colore = Drawing.Color.FromArgb(0, 0, 250)
      Game.b(3).Colore = Drawing.Color.FromArgb(250, 0, 0)
      Game.b(4).Colore = Drawing.Color.FromArgb(250, 0, 250)
      Game.b(5).Colore = Drawing.Color.FromArgb(250, 150, 0)
      Game.b(6).Colore = Drawing.Color.FromArgb(0, 200, 0)
      Game.b(7).Colore = Drawing.Color.FromArgb(150, 50, 0)
      Game.b(8).Colore = Drawing.Color.FromArgb(32, 32, 32)
      Game.b(9).Colore = Drawing.Color.FromArgb(250, 250, 0)
      Game.b(10).Colore = Drawing.Color.FromArgb(0, 0, 250)
      Game.b(11).Colore = Drawing.Color.FromArgb(250, 0, 0)
      Game.b(12).Colore = Drawing.Color.FromArgb(250, 0, 250)
      Game.b(13).Colore = Drawing.Color.FromArgb(250, 150, 0)
      Game.b(14).Colore = Drawing.Color.FromArgb(0, 200, 0)
      Game.b(15).Colore = Drawing.Color.FromArgb(150, 50, 0)

   End Sub

   ''' <summary>
   ''' Reads the glyph-sheet sizes, cell sizes and glyph widths from chrs.dat with BinaryFormatter
   ''' and replaces each array whole, so the array lengths follow the file. The FileStream opens
   ''' outside the Try, so a missing file throws to the caller.
   ''' </summary>
   Public Sub SetChrs()
      Using FS As New System.IO.FileStream(Perc2 & "chrs.dat", System.IO.FileMode.Open)

         Dim formatter As New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter

         Try


            FS.Seek(0, System.IO.SeekOrigin.Begin)

            ' The reads must follow the same order and types in which chrs.dat was written. If
            ' a read fails, the error is reported, and the arrays not yet read keep their
            ' earlier contents.
            Xbmp = CType(formatter.Deserialize(FS), Short())
            Ybmp = CType(formatter.Deserialize(FS), Short())
            ChrW = CType(formatter.Deserialize(FS), Byte())
            ChrH = CType(formatter.Deserialize(FS), Byte())

            LrgC = CType(formatter.Deserialize(FS), Byte(,))

         Catch ex As Exception
            Debug.Print(ex.Message)
         Finally
            FS.Close()
         End Try
      End Using

   End Sub

   ''' <summary>
   ''' Appends to m the character for each key that went down on the latest ReadKeyboard, and
   ''' handles Backspace, so it must follow ReadKeyboard in the same frame. Letter case comes from
   ''' Caps Lock, flipped while either Shift key is held.
   ''' </summary>
   Public Sub KeyToString(ByRef m As String)
      Dim S_1, S_2 As String
      Dim Toggle As Boolean = True
      Dim L As Short
      Dim UpCase As Boolean = My.Computer.Keyboard.CapsLock
      Dim KeyUp As Short
      ' After ReadKeyboard, KeyboardStateOld holds the held state, so Shift counts for as long as
      ' it is down, not only on the read where it was pressed.
      If KeyboardStateOld(Key.LeftShift) Or
            KeyboardStateOld(Key.RightShift) Then UpCase = UpCase Xor Toggle
      L = CShort(Len(m))


      For i As Integer = 0 To 255

         If KeyboardStateNow(i) = True Then

            Select Case i
               Case Key.Backspace
                  ' L is measured once before the loop, so Backspace cuts m back to one less than
                  ' its length on entry.
                  If L > 0 Then
                     m = Left(m, L - 1)
                  End If
               ' Return, Tab and the arrow keys add nothing.
               Case Key.Return
               Case Key.Tab
               Case Key.UpArrow
               Case Key.DownArrow
               Case Key.LeftArrow
               Case Key.RightArrow
               ' These keys add a fixed character instead of text taken from their key names.
               Case Key.Minus
                  m &= "'"
               Case Key.Comma
                  m &= ","
               Case Key.Period
                  m &= "."
               Case Key.Slash
                  m &= "-"
               Case Key.Apostrophe
                  m &= "à"
               Case Key.LeftBracket : m &= "è"
               Case Key.Equals
                  m &= "ì"
               Case Key.Semicolon
                  m &= "ò"
               Case Key.Backslash
                  m &= "ù"
               Case Key.Space
                  m &= " "
               Case Else

                  ' The Key enum name decides the text: a single letter A to Z is added in the
                  ' chosen case, and D0 to D9 or NumberPad0 to NumberPad9 add their digit. For
                  ' example, D5 gives "5" and NumberPad3 gives "3"; other names add nothing.
                  S_1 = CType(i, Key).ToString()
                  ' KeyUp is the code of the name's first character, and 65 to 90 covers A to Z.
                  KeyUp = CShort(Asc(S_1))
                  If UpCase Then
                     S_2 = S_1.ToUpper
                  Else
                     S_2 = S_1.ToLower
                  End If

                  If S_1.Length = 1 And KeyUp >= 65 And KeyUp <= 90 Then
                     m &= S_2
                  End If
                  If S_1.Length = 2 And Left(S_1, 1) = "D" Then
                     m &= S_1.Substring(1)
                  End If
                  If S_1.Length = 10 And Left(S_1, 9) = "NumberPad" Then
                     m &= S_1.Substring(9)
                  End If

            End Select
         End If

      Next

   End Sub

   ''' <summary>
   ''' Treats 100 calls as one second: when LoopCounter passes 99 it returns to 0 and Secondi goes
   ''' up, and when Secondi passes 59 it returns to 0 and a minute is added. After 6000 calls from
   ''' zero, Minuti is 1 and Secondi is 0.
   ''' </summary>
   Public Sub SetTime()

      LoopCounter += 1S
      If LoopCounter > 99S Then
         LoopCounter = 0
         Secondi += 1S
         If Secondi > 59 Then
            Secondi = 0
            Minuti += 1S
         End If
      End If
   End Sub

   ''' <summary>
   ''' Draws m one glyph at a time in the given font size, starting at (x,y). DrawC moves x, a local
   ''' copy, by each glyph's width, and XEndText ends as the string's total width; character codes
   ''' below 32 draw glyph 0.
   ''' </summary>
   Public Sub DrawString(ByVal m As String, ByVal x As Short, ByVal y As Short, ByVal size As Byte, ByVal col As Color)
      Dim C As Integer
      XEndText = 0
      For k As Integer = 1 To Len(m)

         C = Asc(Mid$(m, k, 1)) - 32
         DrawC(x, y, CShort(C), size, col)

      Next
   End Sub

   ''' <summary>
   ''' Finds glyph C (character code minus 32) on sheet J at column C And 31 and row Int(CC/32),
   ''' each multiplied by the cell size, where CC is C, or C-96 when C is 95 or more. For 'A', C=33
   ''' gives column 1 and row 1, so the source starts at (ChrW, ChrH) with width LrgC(33,J). XX and
   ''' the running total then move by that width; if the lookup throws, width stays 0 and nothing
   ''' moves.
   ''' </summary>
   Private Sub DrawC(ByRef XX As Short, ByRef YY As Short, ByVal C As Short, ByVal J As Byte, ByVal col As Color)

      Dim ShadowON As Boolean = False
      Dim CC As Short
      Dim Y, X As Integer
      Dim K As Byte
      Dim width As Integer

      K = J
      If C < 0 Then C = 0
      If C > 255 Then C = 255
      CC = C
      If C >= 95 Then CC = C - 96S

      Try

         Y = CInt(Int(CC / 32) * ChrH(K))
         X = ChrW(K) * (C And 31)
         width = LrgC(C, K)

         If ShadowON Then
            PutText(SpriteText(K), XX + 2S, YY + 2S, X, Y, X + width, Y + ChrH(K), Color.Black)
         End If
         PutText(SpriteText(K), XX, YY, X, Y, X + width, Y + ChrH(K), col)


      Catch exp As Exception
      End Try

      XX += width
      XEndText += width

   End Sub

   ''' <summary>
   ''' Sets the fixed key map, then for each player packs the held state of their four keys into
   ''' bits 1, 2, 4 and 8. KNowPlayer stores only the bits that were not set on the previous call.
   ''' The routine reads KeyboardStateOld, so ReadKeyboard must run first, and any error ends the
   ''' pass silently.
   ''' </summary>
   Public Sub ReadKeyJoy4Players()

      KeysPlayer(0, 0) = Key.LeftArrow
      KeysPlayer(1, 0) = Key.RightArrow
      KeysPlayer(2, 0) = Key.DownArrow
      KeysPlayer(3, 0) = Key.RightControl

      KeysPlayer(0, 1) = Key.A
      KeysPlayer(1, 1) = Key.D
      KeysPlayer(2, 1) = Key.Z
      KeysPlayer(3, 1) = Key.LeftControl

      KeysPlayer(0, 2) = Key.J
      KeysPlayer(1, 2) = Key.L
      KeysPlayer(2, 2) = Key.M
      KeysPlayer(3, 2) = Key.N

      KeysPlayer(0, 3) = Key.NumberPad4
      KeysPlayer(1, 3) = Key.NumberPad6
      KeysPlayer(2, 3) = Key.NumberPad2
      KeysPlayer(3, 3) = Key.NumberPad0


      Try

         Dim Zona, ptr As Short
         Dim X, Dx, Y, Dy As Integer
         Dim B As Integer
         Dim B1, B_Joy As Byte
         Dim NewValue As Short

         For B = 0 To 3
            B_Joy = 0
            NewValue = 0
            If NewValue = 0 Then
               If KeyboardStateOld(KeysPlayer(0, B)) Then B_Joy = 1
               If KeyboardStateOld(KeysPlayer(1, B)) Then B_Joy = B_Joy Or 2
               If KeyboardStateOld(KeysPlayer(2, B)) Then B_Joy = B_Joy Or 4
               If KeyboardStateOld(KeysPlayer(3, B)) Then B_Joy = B_Joy Or 8
            End If

            If JoyAttivo(B) Then
               If NewValue = 1 Then
                  Joystick1Data(B)
                  Dim buttons() As Boolean = statej(B).GetButtons()
                  X = CInt(statej(B).X / 5000)
                  Y = CInt(statej(B).Y / 5000)
                  Dx = Sign(X)
                  Dy = Sign(Y)
                  Zona = CShort(DRZ(Dx + 1, Dy + 1))

                  If Zona = 7 Then B_Joy = 1
                  If Zona = 3 Then B_Joy = 2
                  If Zona = 5 Then B_Joy = 4
                  If buttons(0) Then B_Joy = B_Joy Or 8
                  If buttons(4) Then B_Joy = B_Joy Or 16

                  If buttons(6) Then B_Joy = B_Joy Or 32
               End If
            Else

               Zona = 0
               ptr = 0

            End If
            B1 = B_Joy
            ' (new Or old) Xor old equals new And Not old; for example, old 1 and new 3 give 3 Xor
            ' 1 = 2, so only the second key counts as freshly pressed.
            KNowPlayer(B) = CByte(B1 Or KOldPlayer(B))
            KNowPlayer(B) = KNowPlayer(B) Xor KOldPlayer(B)
            KOldPlayer(B) = B1

         Next


      Catch
      End Try
   End Sub

   ''' <summary>
   ''' Re-acquires joystick N, polls it and copies its state into statej(N); slot N must have been
   ''' filled by SetJoysticks.
   ''' </summary>
   Sub Joystick1Data(ByVal N As Object)
      Joysticks(CInt(N)).Acquire()
      Joysticks(CInt(N)).Poll()
      Joysticks(CInt(N)).GetCurrentState(statej(CInt(N)))
   End Sub


   ''' <summary>
   ''' Copies the keyboard state into held flags and sets KeyboardStateNow for the keys pressed
   ''' since the previous call; code 255 is never read and stays False.
   ''' </summary>
   Public Sub ReadKeyboard()
      Dim NewValue As Boolean
      Dim I As Integer

      Dim KeyboardState As Boolean() = New Boolean(255) {}
      Dim sta As SlimDX.DirectInput.KeyboardState


      sta = Tastiera.GetCurrentState

      For I = 0 To 254
         If sta.IsPressed(I) Then
            KeyboardState(I) = True
         Else
            KeyboardState(I) = False
         End If

      Next

      ' Uses the same new And Not old edge test as the player keys, so a key held across two reads
      ' is True in KeyboardStateNow only on the first of them.
      For I = 0 To 254
         NewValue = KeyboardState(I)
         KeyboardStateNow(I) = (NewValue Or KeyboardStateOld(I))
         KeyboardStateNow(I) = KeyboardStateNow(I) Xor KeyboardStateOld(I)
         KeyboardStateOld(I) = NewValue

         If NewValue Then

            ' Counts consecutive reads with the key held, stopping at Short.MaxValue (the T hold
            ' reads the keyboard many times a frame), and restarts at 0 on release.
            If KeyboardStateCnt(I) < Short.MaxValue Then KeyboardStateCnt(I) += 1S

            If KeyboardStateCnt(I) > 60 Then

            End If
         Else : KeyboardStateCnt(I) = 0

         End If
      Next

   End Sub

   ''' <summary>
   ''' Takes the cursor position from Windows in Form1 client coordinates, keeping the previous
   ''' position in XMouseO/YMouseO, and takes the Z value and buttons 0 to 2 from DirectInput.
   ''' BMouseN is True only on the read where a button went down.
   ''' </summary>
   Public Sub ReadMouse()


      Dim NewValue As Boolean
      Dim I As Integer


      Dim mo As System.Drawing.Point = Form1.PointToClient(Cursor.Position)




      Dim sta As MouseState

      sta = IlMouse.GetCurrentState

      XMouseO = XMouse
      YMouseO = YMouse
      XMouse = CShort(mo.X)
      YMouse = CShort(mo.Y)
      ZMouse = CShort(sta.Z)


      For I = 0 To 2
         NewValue = sta.IsPressed(I)
         BMouseN(I) = NewValue Or BMouseO(I)
         BMouseN(I) = BMouseN(I) Xor BMouseO(I)
         BMouseO(I) = NewValue
      Next

   End Sub

   ''' <summary>
   ''' Draws the top-left w×h area of SpriteMask(0) at (x,y) tinted with c; any error is ignored.
   ''' </summary>
   Public Sub DrawMaschera(ByVal x As Short, ByVal y As Short, ByVal w As Short, ByVal h As Short, ByVal c As Color)
      Try

         s0.Transform = Matrix.Transformation2D(New Vector2(0, 0), 0, New Vector2(1, 1), New Vector2(480, 360), 0, New Vector2(x, y))

         s0.Draw(SpriteMask(0), New Rectangle(0, 0, w, h), New Vector3(0, 0, 0), New Vector3(0, 0, 0), c)


      Catch ex As Exception
      End Try

   End Sub


   ''' <summary>
   ''' Returns the pixel width DrawString would give m in the given font size, summing LrgC with the
   ''' same clamping and offset of 32. For example, "AB" gives LrgC(33,size)+LrgC(34,size). Unlike
   ''' DrawC, it does not catch errors.
   ''' </summary>
   Public Function LenString(ByVal m As String, ByVal size As Byte) As Short
      Dim NC, NY, X, CC, C As Short
      Dim I As Integer

      NC = 0
      For I = 1 To Len(m)

         C = CShort(Asc(Mid$(m, I, 1)) - 32)
         If C < 0 Then C = 0
         If C > 255 Then C = 255
         CC = C
         If C >= 95 Then CC = CShort(C - 96)
         NY = CShort(Int(CC / 32) * ChrH(size))
         X = CShort(ChrW(size) * (C And 31))
         NC = NC + LrgC(C, size)


      Next
      Return NC
   End Function

   ''' <summary>
   ''' Copies the 1024×768 area at the screen's top-left corner and saves it as Biliardo.png in the
   ''' ScreenShot folder, replacing the previous file. It also turns a 256×192 JPEG copy into
   ''' Game.SpriteProva.
   ''' </summary>
   Public Sub SaveScreenShot()
      Dim bitmapProva As New Bitmap(1024, 768)

      Dim graphic As Graphics = Graphics.FromImage(bitmapProva)
      graphic.CopyFromScreen(New Point(0, 0), New Point(0, 0), New Size(1024, 768))
      ' The native encoder takes the path as it is, so its separators must be the system's.
      bitmapProva.Save(Perc3.Replace("\"c, IO.Path.DirectorySeparatorChar) & "Biliardo.png", System.Drawing.Imaging.ImageFormat.Png)

      ' creo un thumbnail
      Dim stream As New System.IO.MemoryStream()
      Dim thumbBitmap As New Bitmap(256, 192)
      Dim thumbGraphics As Graphics = Graphics.FromImage(thumbBitmap)
      ' A quarter-size copy: the whole 1024×768 source scales by 0.25 on each axis.
      thumbGraphics.DrawImage(bitmapProva, New Rectangle(0, 0, 256, 192), New Rectangle(0, 0, 1024, 768), GraphicsUnit.Pixel)

      ' rendo la bitmap un oggetto Texture
      Try

         ' salvo il thumbnail in JPEG nello stream
         thumbBitmap.Save(stream, Drawing.Imaging.ImageFormat.Jpeg)
         ' Rewinds the stream after writing, since otherwise FromStream would find nothing left to
         ' read.
         stream.Seek(0, IO.SeekOrigin.Begin)
         ' creo la texture partendo dallo stream
         Dim oldThumb As Texture = Game.SpriteProva
         ' The old thumbnail is disposed only after the new one is assigned, so if loading throws,
         ' SpriteProva keeps the old texture.
         Game.SpriteProva = Texture.FromStream(Device, stream, 256, 192, 1, 0, Format.Unknown, Pool.Default, Filter.Linear, Filter.Linear, Color.FromArgb(0, 0, 0, 0).ToArgb)
         If oldThumb IsNot Nothing Then oldThumb.Dispose()
      Catch
      End Try
      thumbGraphics.Dispose()
      thumbBitmap.Dispose()
      graphic.Dispose()
      bitmapProva.Dispose()
      stream.Dispose()
   End Sub


   ''' <summary>
   ''' Draws the cards, then demo lines in each font size from 5 down to 0, then a shrunken
   ''' Game.Sprite1.
   ''' </summary>
   Public Sub DrawProva()

      Game.DrawCards()

      DrawString("Default Game SlimDX9", 10, 32, 5, Color.White)
      DrawString("Full Screen 1024x768, 100 fps", 10, 96, 4, Color.White)
      DrawString("6 tipi di carattere", 10, 144, 3, Color.Yellow)
      DrawString("Save ScreenShots", 10, 192, 2, Color.Cyan)

      DrawString("Colore a 32 bit, Joystick/Mouse/Keyboard Controls", 10, 240, 1, Color.White)
      DrawString("Lost Device control, Default Routines", 10, 288, 0, Color.White)
      ' The 0.1333 scale turns the 510×1043 source into about 68×139 pixels.
      PutText2(Game.Sprite1, 200, 200, 0, 0, 510, 1043, Color.FromArgb(255, 255, 255, 255))
   End Sub

#End Region
End Module
