' Stand-in for Microsoft.VisualBasic.Devices.Keyboard (My.Computer.Keyboard), whose Mono copy sees
' only the keys pressed while a window of the program has focus, so keys held as the program starts
' read as up.
Namespace My

    Partial Friend Class MyComputer

        Private ReadOnly keys As New MyKeyboard

        ''' <summary>
        ''' My.Computer.Keyboard is the program's own MyKeyboard.
        ''' </summary>
        Public Shadows ReadOnly Property Keyboard As MyKeyboard
            Get
                Return keys
            End Get
        End Property
    End Class

    ''' <summary>
    ''' The modifier keys as the X server knows them (libX11's XQueryKeymap), held down before the
    ''' program had a window or not. With no display every key reads as up.
    ''' </summary>
    Friend Class MyKeyboard

        Private Declare Function XOpenDisplay Lib "libX11.so.6" (ByVal name As IntPtr) As IntPtr
        Private Declare Function XQueryKeymap Lib "libX11.so.6" (ByVal display As IntPtr, ByVal keys As Byte()) As Integer
        Private Declare Function XKeysymToKeycode Lib "libX11.so.6" (ByVal display As IntPtr, ByVal keysym As IntPtr) As Byte
        Private Declare Function XCloseDisplay Lib "libX11.so.6" (ByVal display As IntPtr) As Integer

        Public ReadOnly Property CtrlKeyDown As Boolean
            Get
                Return isDown(&HFFE3, &HFFE4)
            End Get
        End Property

        Public ReadOnly Property ShiftKeyDown As Boolean
            Get
                Return isDown(&HFFE1, &HFFE2)
            End Get
        End Property

        Public ReadOnly Property AltKeyDown As Boolean
            Get
                Return isDown(&HFFE9, &HFFEA)
            End Get
        End Property

        ''' <summary>
        ''' Whether the key of either keysym (the left and right key) is down: XQueryKeymap gives
        ''' one bit a key code, eight to a byte.
        ''' </summary>
        Private Shared Function isDown(ByVal left As Integer, ByVal right As Integer) As Boolean
            Dim display As IntPtr = XOpenDisplay(IntPtr.Zero)
            If display = IntPtr.Zero Then Return False
            Try
                Dim keymap(31) As Byte
                XQueryKeymap(display, keymap)
                For Each keysym In {left, right}
                    Dim code As Byte = XKeysymToKeycode(display, New IntPtr(keysym))
                    If code > 0 AndAlso (keymap(code \ 8) And (1 << (code Mod 8))) <> 0 Then Return True
                Next
                Return False
            Finally
                XCloseDisplay(display)
            End Try
        End Function
    End Class

End Namespace
