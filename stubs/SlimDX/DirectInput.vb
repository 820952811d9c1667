' Stand-in for SlimDX.DirectInput (see README.md). The keyboard and mouse read the window's own
' events and Windows Forms' button state; this machine has no game controller.
Imports System.Collections.Generic
Imports System.Windows.Forms

Namespace SlimDX.DirectInput

    ''' <summary>
    ''' SlimDX's members in SlimDX's order, numbered from 0, since the game indexes its key tables
    ''' with these numbers.
    ''' </summary>
    Public Enum Key
        D0
        D1
        D2
        D3
        D4
        D5
        D6
        D7
        D8
        D9
        A
        B
        C
        D
        E
        F
        G
        H
        I
        J
        K
        L
        M
        N
        O
        P
        Q
        R
        S
        T
        U
        V
        W
        X
        Y
        Z
        AbntC1
        AbntC2
        Apostrophe
        Applications
        AT
        AX
        Backspace
        Backslash
        Calculator
        CapsLock
        Colon
        Comma
        Convert
        Delete
        DownArrow
        [End]
        Equals
        Escape
        F1
        F2
        F3
        F4
        F5
        F6
        F7
        F8
        F9
        F10
        F11
        F12
        F13
        F14
        F15
        Grave
        Home
        Insert
        Kana
        Kanji
        LeftBracket
        LeftControl
        LeftArrow
        LeftAlt
        LeftShift
        LeftWindowsKey
        Mail
        MediaSelect
        MediaStop
        Minus
        Mute
        MyComputer
        NextTrack
        NoConvert
        NumberLock
        NumberPad0
        NumberPad1
        NumberPad2
        NumberPad3
        NumberPad4
        NumberPad5
        NumberPad6
        NumberPad7
        NumberPad8
        NumberPad9
        NumberPadComma
        NumberPadEnter
        NumberPadEquals
        NumberPadMinus
        NumberPadPeriod
        NumberPadPlus
        NumberPadSlash
        NumberPadStar
        Oem102
        PageDown
        PageUp
        Pause
        Period
        PlayPause
        Power
        PreviousTrack
        RightBracket
        RightControl
        [Return]
        RightArrow
        RightAlt
        RightShift
        RightWindowsKey
        ScrollLock
        Semicolon
        Slash
        Sleep
        Space
        [Stop]
        PrintScreen
        Tab
        Underline
        Unlabeled
        UpArrow
        VolumeDown
        VolumeUp
        Wake
        WebBack
        WebFavorites
        WebForward
        WebHome
        WebRefresh
        WebSearch
        WebStop
        Yen
        Unknown
    End Enum

    <Flags()> Public Enum CooperativeLevel
        Exclusive = 1
        Nonexclusive = 2
        Foreground = 4
        Background = 8
    End Enum

    Public Enum DeviceClass
        GameController = 4
    End Enum

    Public Enum DeviceEnumerationFlags
        AttachedOnly = 1
    End Enum

    <Flags()> Public Enum ObjectDeviceType
        Axis = 3
    End Enum

    Public Class DirectInput
        ''' <summary>
        ''' No device of any class is attached here.
        ''' </summary>
        Public Function GetDevices(ByVal deviceClass As DeviceClass, ByVal flags As DeviceEnumerationFlags) As IList(Of DeviceInstance)
            Return New List(Of DeviceInstance)()
        End Function
    End Class

    Public Class DeviceInstance
        Public Property InstanceGuid As Guid
    End Class

    Public Class DeviceObjectInstance
        Public Property ObjectType As ObjectDeviceType
    End Class

    Public Class ObjectProperties
        Public Sub SetRange(ByVal lowerBound As Integer, ByVal upperBound As Integer)
        End Sub
    End Class

    Public Class JoystickState
        Public Property X As Integer
        Public Property Y As Integer

        Public Function GetButtons() As Boolean()
            Return New Boolean(127) {}
        End Function
    End Class

    Public Class Joystick
        Public Sub New(ByVal directInput As DirectInput, ByVal instance As Guid)
        End Sub

        Public Sub SetCooperativeLevel(ByVal handle As IntPtr, ByVal level As CooperativeLevel)
        End Sub

        Public Function GetObjects() As IList(Of DeviceObjectInstance)
            Return New List(Of DeviceObjectInstance)()
        End Function

        Public Function GetObjectPropertiesById(ByVal id As Integer) As ObjectProperties
            Return New ObjectProperties()
        End Function

        Public Sub Acquire()
        End Sub

        Public Sub Poll()
        End Sub

        Public Sub GetCurrentState(ByVal state As JoystickState)
        End Sub
    End Class

    Public Class KeyboardState
        Private ReadOnly Pressed As HashSet(Of Key)

        Friend Sub New(ByVal pressed As HashSet(Of Key))
            Me.Pressed = pressed
        End Sub

        Public Function IsPressed(ByVal key As Key) As Boolean
            Return Pressed.Contains(key)
        End Function
    End Class

    ''' <summary>
    ''' Keeps the keys held down in the window it is attached to, from its KeyDown and KeyUp events.
    ''' </summary>
    Public Class Keyboard
        Implements IDisposable

        Private Shared ReadOnly Names As Dictionary(Of Keys, Key) = KeyNames()
        Private ReadOnly Pressed As New HashSet(Of Key)

        Public Sub New(ByVal directInput As DirectInput)
        End Sub

        Private Shared Function KeyNames() As Dictionary(Of Keys, Key)
            Dim n As New Dictionary(Of Keys, Key) From {
                {Keys.Left, Key.LeftArrow}, {Keys.Right, Key.RightArrow}, {Keys.Up, Key.UpArrow}, {Keys.Down, Key.DownArrow},
                {Keys.ShiftKey, Key.LeftShift}, {Keys.LShiftKey, Key.LeftShift}, {Keys.RShiftKey, Key.RightShift},
                {Keys.ControlKey, Key.LeftControl}, {Keys.LControlKey, Key.LeftControl}, {Keys.RControlKey, Key.RightControl},
                {Keys.Back, Key.Backspace}, {Keys.Return, Key.Return}, {Keys.PageUp, Key.PageUp}, {Keys.PageDown, Key.PageDown},
                {Keys.OemMinus, Key.Minus}, {Keys.Oemcomma, Key.Comma}, {Keys.OemPeriod, Key.Period}, {Keys.OemQuestion, Key.Slash},
                {Keys.OemQuotes, Key.Apostrophe}, {Keys.OemOpenBrackets, Key.LeftBracket}, {Keys.Oemplus, Key.Equals},
                {Keys.OemSemicolon, Key.Semicolon}, {Keys.OemPipe, Key.Backslash}, {Keys.OemBackslash, Key.Backslash}}
            For i As Integer = 0 To 9
                n(Keys.NumPad0 + i) = Key.NumberPad0 + i
            Next
            Return n
        End Function

        ''' <summary>
        ''' Keys of the same name (letters, digits, F1-F15, Space, Escape...) match by name.
        ''' </summary>
        Friend Shared Function ToKey(ByVal code As Keys) As Key
            Dim k As Key
            If Names.TryGetValue(code, k) Then Return k
            If [Enum].TryParse(code.ToString(), k) Then Return k
            Return Key.Unknown
        End Function

        Public Sub SetCooperativeLevel(ByVal handle As IntPtr, ByVal level As CooperativeLevel)
            Dim window As Control = Control.FromHandle(handle)
            ' The cooperative level is ignored and keys are seen only through this window's
            ' events. A key released while another window has the focus therefore stays in
            ' Pressed, whereas DirectInput reads the keyboard device itself.
            AddHandler window.KeyDown, Sub(s, e) Pressed.Add(ToKey(e.KeyCode))
            AddHandler window.KeyUp, Sub(s, e) Pressed.Remove(ToKey(e.KeyCode))
        End Sub

        Public Sub Acquire()
        End Sub

        Public Function GetCurrentState() As KeyboardState
            Return New KeyboardState(New HashSet(Of Key)(Pressed))
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class MouseState
        Private ReadOnly Buttons As MouseButtons

        Friend Sub New(ByVal buttons As MouseButtons, ByVal z As Integer)
            Me.Buttons = buttons
            Me.Z = z
        End Sub

        ''' <summary>
        ''' The wheel's movement since the last read.
        ''' </summary>
        Public ReadOnly Property Z As Integer

        ''' <summary>
        ''' Button 0 is the left, 1 the right and 2 the middle one.
        ''' </summary>
        Public Function IsPressed(ByVal button As Integer) As Boolean
            Dim b() As MouseButtons = {MouseButtons.Left, MouseButtons.Right, MouseButtons.Middle}
            ' A button number past 2 throws IndexOutOfRangeException here, whereas DirectInput's
            ' mouse state holds eight buttons.
            Return (Buttons And b(button)) <> 0
        End Function
    End Class

    Public Class Mouse
        Private Wheel As Integer

        Public Sub New(ByVal directInput As DirectInput)
        End Sub

        Public Sub SetCooperativeLevel(ByVal handle As IntPtr, ByVal level As CooperativeLevel)
            AddHandler Control.FromHandle(handle).MouseWheel, Sub(s, e) Wheel += e.Delta
        End Sub

        Public Sub Acquire()
        End Sub

        Public Function GetCurrentState() As MouseState
            Dim state As New MouseState(Control.MouseButtons, Wheel)
            Wheel = 0
            Return state
        End Function
    End Class

End Namespace
