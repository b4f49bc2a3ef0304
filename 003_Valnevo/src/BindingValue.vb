' Carries one value moving through a binding: a kind taken from ValueTypes and a Factor scaled
' from the MIDI data range. The constructor that takes a Sanford ChannelMessage maps each of the
' library's seven channel commands onto the matching kind. MIDIBindingSource maps the kind back to
' a command when sending.
Imports Sanford.Multimedia.Midi

Public Class BindingValue
  Public Enum ValueTypes
    ValueOn
    ValueOff
    PolyPressure
    Controller
    ProgramChange
    ChannelPressure
    PitchBend
  End Enum

#Region "Members"
  Dim _ValueType As ValueTypes
  Public Property ValueType() As ValueTypes
    Get
      Return _ValueType
    End Get
    Set(ByVal value As ValueTypes)
      _ValueType = value
    End Set
  End Property

  Dim _Factor As Single
  Public Property Factor() As Single
    Get
      Return _Factor
    End Get
    Set(ByVal value As Single)
      _Factor = value
    End Set
  End Property

#End Region

#Region "Constructors"
  Public Sub New()

  End Sub

  Public Sub New(valueType As ValueTypes, factor As Single)
    Me.ValueType = valueType
    Me.Factor = factor
  End Sub

#End Region

#Region "Converts ChannelMessage to BindingValue"
  Public Sub New(message As ChannelMessage)
    Select Case message.Command
      Case ChannelCommand.NoteOn
        Me.ValueType = ValueTypes.ValueOn
      Case ChannelCommand.NoteOff
        Me.ValueType = ValueTypes.ValueOff
      Case ChannelCommand.ChannelPressure
        Me.ValueType = ValueTypes.ChannelPressure
      Case ChannelCommand.Controller
        Me.ValueType = ValueTypes.Controller
      Case ChannelCommand.PitchWheel
        Me.ValueType = ValueTypes.PitchBend
      Case ChannelCommand.PolyPressure
        Me.ValueType = ValueTypes.PolyPressure
      Case ChannelCommand.ProgramChange
        Me.ValueType = ValueTypes.ProgramChange
    End Select
    ' Data2 is divided by 127, so a full 127 gives 1.0 and 64 gives about 0.504; for note messages
    ' this is the velocity.
    Me.Factor = message.Data2 / 127.0F
  End Sub

#End Region
End Class
