' Connects one MIDI input or output device to a fixed grid of Bindables, one per channel and note,
' with paths such as device\Input\Channel 0\Note 60. Incoming channel messages are routed to the
' Bindable whose channel and note parts match. Values passed to an output Bindable are turned back
' into channel messages on the device. Unregister detaches the handlers, unregisters each Bindable
' and closes whichever device was opened.
Imports SanfordMultimedia = Sanford.Multimedia
Imports SanfordANNA = Sanford.Multimedia.Midi
Public Class MIDIBindingSource
  Inherits BindingSource

  ' MIDI input
  Private WithEvents midiIn As MIDIInput

  ' MIDI output
  Private WithEvents midiOut As MIDIOutput


#Region "Constructors"
  Public Sub New(sourceType As SourceTypes, name As String, deviceId As Integer)
    MyBase.New(sourceType, name)
    Dim midisource As BindingPath = New BindingPath(name)

    If sourceType = SourceTypes.Input Then
      midiIn = New MIDIInput()
      midiIn.initializeInput(deviceId)
      midiIn.startCapture()

      midisource = midisource.Append("Input")
    Else
      midiOut = New MIDIOutput
      midiOut.initializeOutput(deviceId)

      midisource = midisource.Append("Output")
    End If

    ' Both bounds are inclusive: 16 channels times 128 notes gives 2048 Bindables.
    For chan = 0 To 15
      Dim source As BindingPath = midisource.Append("Channel " & chan)
      For note = 0 To 127
        ' Each Bindable registers itself in BindingRegistry. Only output Bindables get a handler,
        ' since input ones receive their values through PassValue.
        Dim bind As Bindable = New Bindable(source.Append("Note " & note))
        If sourceType = SourceTypes.Output Then AddHandler bind.BindingValueChanged, AddressOf Binding_ValueChanged
        Bindables.Add(bind)
      Next
    Next
  End Sub
#End Region

#Region "Methods"
  Public Overrides Sub Unregister()
    For Each b In Bindables
      RemoveHandler b.BindingValueChanged, AddressOf Binding_ValueChanged
      b.Unregister()
    Next

    If Not midiIn Is Nothing Then
      midiIn.closeInput()
      midiIn = Nothing
    End If

    If Not midiOut Is Nothing Then
      midiOut.closeOutput()
      midiOut = Nothing
    End If
  End Sub
#End Region

#Region "Events"
  Private Sub Binding_ValueChanged(sender As Bindable, value As BindingValue)
    Dim i As Integer
    For Each bind In Bindables
      If bind.BindingPath.Equals(sender.BindingPath) Then
        ' Path parts 2 and 3 hold text such as "Channel 3" and "Note 60", so splitting at the
        ' space and taking the second piece yields 3 and 60.
        Dim channel As Integer = CInt(bind.BindingPath.Path.Item(2).Split(" ")(1))
        Dim note As Integer = CInt(bind.BindingPath.Path.Item(3).Split(" ")(1))
        ' Factor is scaled back to the 0 to 127 range; a Factor of 0.5 gives 63.5, which CInt
        ' rounds to the even 64.
        Dim velocity As Integer = CInt(value.Factor * 127)
        midiOut.SendMessage(ValueTypeToMidiMessageType(value.ValueType), channel, note, velocity)
        Exit For
      End If
      i += 1
    Next
  End Sub

  Private Sub midiIn_ChannelReceived(sender As Object, e As SanfordANNA.ChannelMessageEventArgs) Handles midiIn.ChannelReceived
    For Each bind In Bindables
      ' Matching compares text built from the message, so channel 9 with note 36 selects the
      ' Bindable whose parts read "Channel 9" and "Note 36", and the first match ends the search.
      If bind.BindingPath.Path.Item(2) = "Channel " & e.Message.MidiChannel And bind.BindingPath.Path.Item(3) = "Note " & e.Message.Data1 Then
        bind.PassValue(New BindingValue(e.Message))
        Exit For
      End If
    Next
  End Sub


#End Region

#Region "Converts a BindingValue.ValueTypes into a SanfordAnna.MidiChannelCommand."
  Private Function ValueTypeToMidiMessageType(val As BindingValue.ValueTypes) As SanfordANNA.ChannelCommand
    Select Case val
      Case BindingValue.ValueTypes.ChannelPressure
        Return SanfordANNA.ChannelCommand.ChannelPressure
      Case BindingValue.ValueTypes.Controller
        Return SanfordANNA.ChannelCommand.Controller
      Case BindingValue.ValueTypes.PitchBend
        Return SanfordANNA.ChannelCommand.PitchWheel
      Case BindingValue.ValueTypes.PolyPressure
        Return SanfordANNA.ChannelCommand.PolyPressure
      Case BindingValue.ValueTypes.ProgramChange
        Return SanfordANNA.ChannelCommand.ProgramChange
      Case BindingValue.ValueTypes.ValueOff
        Return SanfordANNA.ChannelCommand.NoteOff
      Case BindingValue.ValueTypes.ValueOn
        Return SanfordANNA.ChannelCommand.NoteOn
    End Select
  End Function

#End Region

End Class
