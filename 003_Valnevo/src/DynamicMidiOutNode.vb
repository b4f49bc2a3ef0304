''' <summary>
''' Sends MIDI messages to an output bindable that is chosen at run time from a device path plus the
''' channel and note numbers on its first two inputs. modify stores the device's base path. process
''' rebuilds the full path and looks the bindable up in BindingRegistry whenever the channel or note
''' changes, then forwards each connected and set message input to that bindable. getState saves
''' only the base path, so after setState the bindable is found again on the first process call
''' whose channel or note differ from the stored values.
''' </summary>
Public Class DynamicMidiOutNode
    Inherits Node
    Private currentBindable As Bindable
    ''' <summary>
    ''' Channel and note start at -1, so the first process call with any other input value counts as
    ''' a change and triggers a lookup.
    ''' </summary>
    Private midiChannel As Integer = -1
    Private midiKey As Integer = -1
    Private baseBindingPath As BindingPath

    Public Sub New(container As NodeContainer)
        MyBase.New(container)
        Editable = True
        Name = "Dynamic Midi Out"
        inputFormat = NodePin.ValueType.valDouble
        ' Input order matters: process reads index 0 as the channel, 1 as the note and 2 to 8 as
        ' the message types in this order.
        addInput("Channel")
        addInput("Note")
        addInput("Note Off")
        addInput("Note On")
        addInput("Poly Pressure")
        addInput("Controller")
        addInput("Program Change")
        addInput("Channel Pressure")
        addInput("Pitch Bend")
        ProcessForEachPin = True
        tooltip = "MIDI output node."
    End Sub

    Public Overrides Sub modify(loc As PointF)
        MyBase.modify(loc)

        Dim dialog As New MidiDeviceSelectionDialog(MidiDeviceSelectionDialog.DevicePurpose.Output)
        If dialog.ShowDialog() = DialogResult.OK Then
            baseBindingPath = New BindingPath(dialog.Value).Append("Output")
            ' This uses the channel and note last seen by process, so before any process call it
            ' asks for Channel -1 / Note -1. If no bindable matches, the previous one stays
            ' loaded.
            Dim NewBindable = BindingRegistry.FindBindableById(baseBindingPath.Append("Channel " & midiChannel).Append("Note " & midiKey))
            If Not IsNothing(NewBindable) Then
                LoadBindable(NewBindable)
            End If
        End If
    End Sub

    Private Sub LoadBindable(bindableObject As Bindable)
        currentBindable = bindableObject
        SubTitle = currentBindable.BindingPath.ToString()
    End Sub

    Public Overrides Sub process()
        Dim bChanged As Boolean = False
        'process input
        If inputs(0).getValue() <> midiChannel Then
            ' CInt rounds the double to the nearest integer, with halves going to even, so a note
            ' input of 60.4 becomes 60.
            midiChannel = CInt(inputs(0).getValue())
            bChanged = True
        End If
        If inputs(1).getValue() <> midiKey Then
            midiKey = CInt(inputs(1).getValue())
            bChanged = True
        End If
        'check if output bindable needs to be update
        If bChanged And Not IsNothing(baseBindingPath) Then
            ' For channel 1 and note 60 the lookup path is the base path followed by "Channel 1"
            ' and "Note 60". A failed lookup leaves the current bindable in place.
            Dim NewBindable = BindingRegistry.FindBindableById(baseBindingPath.Append("Channel " & midiChannel).Append("Note " & midiKey))
            If Not IsNothing(NewBindable) Then
                LoadBindable(NewBindable)
            End If
        End If
        ' Pass the data to the bindable
        If Not IsNothing(currentBindable) Then
            ' A message input is forwarded only when it is both connected and holds a value. Unset
            ' or unconnected inputs send nothing.
            If inputs(2).IsConnected And inputs(2).IsSet Then
                currentBindable.PassValue(New BindingValue(BindingValue.ValueTypes.ValueOff, inputs(2).getValue))
            End If
            If inputs(3).IsConnected And inputs(3).IsSet Then
                currentBindable.PassValue(New BindingValue(BindingValue.ValueTypes.ValueOn, inputs(3).getValue))
            End If
            If inputs(4).IsConnected And inputs(4).IsSet Then
                currentBindable.PassValue(New BindingValue(BindingValue.ValueTypes.PolyPressure, inputs(4).getValue))
            End If
            If inputs(5).IsConnected And inputs(5).IsSet Then
                currentBindable.PassValue(New BindingValue(BindingValue.ValueTypes.Controller, inputs(5).getValue))
            End If
            If inputs(6).IsConnected And inputs(6).IsSet Then
                currentBindable.PassValue(New BindingValue(BindingValue.ValueTypes.ProgramChange, inputs(6).getValue))
            End If
            If inputs(7).IsConnected And inputs(7).IsSet Then
                currentBindable.PassValue(New BindingValue(BindingValue.ValueTypes.ChannelPressure, inputs(7).getValue))
            End If
            If inputs(8).IsConnected And inputs(8).IsSet Then
                currentBindable.PassValue(New BindingValue(BindingValue.ValueTypes.PitchBend, inputs(8).getValue))
            End If
        End If
    End Sub

    Public Overrides Function getState() As List(Of Container.nameValuePair)
        Dim lsParams As New List(Of Container.nameValuePair)
        Dim rcConfigure As Container.nameValuePair = Nothing
        rcConfigure.name = "bindable"
        ' Only the device base path is stored, because channel and note come from the inputs again
        ' after loading. An unset path is saved as an empty string.
        If baseBindingPath IsNot Nothing Then
            rcConfigure.value = baseBindingPath.ToString()
        Else
            rcConfigure.value = ""
        End If
        lsParams.Add(rcConfigure)
        Return lsParams
    End Function

    Public Overrides Sub setState(state As List(Of Container.nameValuePair))
        MyBase.setState(state)
        For Each element As Container.nameValuePair In state
            If element.name = "bindable" Then
                ' An empty value leaves baseBindingPath unchanged, which matches the empty string
                ' getState writes when no device was chosen.
                If element.value <> "" Then
                    baseBindingPath = BindingPath.Parse(element.value)
                End If
            End If
        Next
    End Sub
End Class
