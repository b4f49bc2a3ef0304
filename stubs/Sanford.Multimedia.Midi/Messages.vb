' Stand-in for the messages of the C# MIDI Toolkit (Sanford.Multimedia.Midi), which is not served
' here. Each message holds the bytes it has on the wire: a status byte, then its data bytes.

Namespace Sanford.Multimedia.Midi

    Public Enum ChannelCommand
        NoteOff = &H80
        NoteOn = &H90
        PolyPressure = &HA0
        Controller = &HB0
        ProgramChange = &HC0
        ChannelPressure = &HD0
        PitchWheel = &HE0
    End Enum

    Public Enum SysCommonType
        MidiTimeCode = &HF1
    End Enum

    ''' <summary>
    ''' Status byte (command in the high nibble, channel in the low one), then two data bytes, or one
    ''' for ProgramChange and ChannelPressure.
    ''' </summary>
    Public Class ChannelMessage
        Private ReadOnly data As Byte()

        Public Sub New(command As ChannelCommand, midiChannel As Integer, data1 As Integer, data2 As Integer)
            Dim status As Byte = CByte(command Or (midiChannel And &HF))
            If command = ChannelCommand.ProgramChange Or command = ChannelCommand.ChannelPressure Then
                data = New Byte() {status, CByte(data1 And &H7F)}
            Else
                data = New Byte() {status, CByte(data1 And &H7F), CByte(data2 And &H7F)}
            End If
        End Sub

        Friend Sub New(bytes As Byte())
            data = bytes
        End Sub

        Public ReadOnly Property Command As ChannelCommand
            Get
                Return CType(data(0) And &HF0, ChannelCommand)
            End Get
        End Property

        Public ReadOnly Property MidiChannel As Integer
            Get
                Return data(0) And &HF
            End Get
        End Property

        Public ReadOnly Property Data1 As Integer
            Get
                Return data(1)
            End Get
        End Property

        Public ReadOnly Property Data2 As Integer
            Get
                Return If(data.Length > 2, data(2), 0)
            End Get
        End Property

        Friend Function GetBytes() As Byte()
            Return CType(data.Clone(), Byte())
        End Function
    End Class

    ''' <summary>
    ''' The bytes exactly as given, from F0 to F7.
    ''' </summary>
    Public Class SysExMessage
        Private ReadOnly data As Byte()

        Public Sub New(message As Byte())
            data = CType(message.Clone(), Byte())
        End Sub

        Default Public ReadOnly Property Item(index As Integer) As Byte
            Get
                Return data(index)
            End Get
        End Property

        Public ReadOnly Property Length As Integer
            Get
                Return data.Length
            End Get
        End Property

        Public Function GetBytes() As Byte()
            Return CType(data.Clone(), Byte())
        End Function
    End Class

    ''' <summary>
    ''' Status byte (the type), then one data byte: for MIDI time code a quarter-frame piece.
    ''' </summary>
    Public Class SysCommonMessage
        Private ReadOnly data As Byte()

        Public Sub New(type As SysCommonType, data1 As Integer)
            data = New Byte() {CByte(type), CByte(data1 And &H7F)}
        End Sub

        Friend Sub New(bytes As Byte())
            data = bytes
        End Sub

        Public ReadOnly Property SysCommonType As SysCommonType
            Get
                Return CType(data(0), SysCommonType)
            End Get
        End Property

        Public ReadOnly Property Data1 As Integer
            Get
                Return data(1)
            End Get
        End Property

        Friend Function GetBytes() As Byte()
            Return CType(data.Clone(), Byte())
        End Function
    End Class

    Public Class ChannelMessageEventArgs
        Inherits EventArgs
        Public ReadOnly Property Message As ChannelMessage

        Friend Sub New(message As ChannelMessage)
            Me.Message = message
        End Sub
    End Class

    Public Class SysExMessageEventArgs
        Inherits EventArgs
        Public ReadOnly Property Message As SysExMessage

        Friend Sub New(message As SysExMessage)
            Me.Message = message
        End Sub
    End Class

    Public Class SysCommonMessageEventArgs
        Inherits EventArgs
        Public ReadOnly Property Message As SysCommonMessage

        Friend Sub New(message As SysCommonMessage)
            Me.Message = message
        End Sub
    End Class

End Namespace
