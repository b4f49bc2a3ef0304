''' <summary>
''' Listens to one MIDI note binding at a time and sends its events to seven outputs, one per
''' message type. The device comes from the selection dialog in modify or from saved state, and
''' becomes a base path ending in Input. The Channel and Note inputs, read in process, choose the
''' bindable under that base path. Whenever that pair changes, the node looks up the new bindable
''' and moves its event subscription there, so only the current one drives the outputs.
''' </summary>
Public Class DynamicMidiInNode
    Inherits Node

    ''' <summary>
    ''' Channel and note start at -1, so the first input values that differ from -1 count as a
    ''' change and trigger a lookup.
    ''' </summary>
    Dim bindable As Bindable : Dim midiChannel As Integer = -1, midiKey As Integer = -1
    ''' <summary>
    ''' Stays Nothing until a device is chosen or restored, and while it is Nothing process does no
    ''' lookups.
    ''' </summary>
    Dim baseBindingPath As BindingPath

    Public Sub New(ByVal container As NodeContainer)
        MyBase.New(container)

        Editable = True
        Name = "Dynamic Midi In"
        inputFormat = NodePin.ValueType.valDouble

        addInput("Channel")
        addInput("Note")
        outputFormat = NodePin.ValueType.valDouble
        addOutput("Note Off")
        addOutput("Note On")
        addOutput("Poly Pressure")
        addOutput("Controller")
        addOutput("Program Change")
        addOutput("Channel Pressure")
        addOutput("Pitch Bend")
        tooltip = "MIDI input node."
        ProcessForEachPin = True
    End Sub


    ''' <summary>
    ''' Show config dialog.
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Sub modify(loc As PointF)
        MyBase.modify(loc)
        Dim ui As New MidiDeviceSelectionDialog(MidiDeviceSelectionDialog.DevicePurpose.Input)
        If ui.ShowDialog = DialogResult.OK Then
            baseBindingPath = New BindingPath(ui.Value).Append("Input")

            ' Channel and note are whatever process last read, so before the first process the
            ' lookup uses -1 for both.
            Dim b As Bindable = BindingRegistry.FindBindableById(baseBindingPath.Append("Channel " & midiChannel).Append("Note " & midiKey))
            If Not IsNothing(b) Then
                LoadBindable(b)
            End If

        End If
    End Sub

    ''' <summary>
    ''' Load bindable object and begin listening for output data.
    ''' </summary>
    ''' <param name="bindableObject"></param>
    ''' <remarks></remarks>
    Private Sub LoadBindable(bindableObject As Bindable) ' Load the specified bindable.
        ' Detaching from the previous bindable first stops an old note from writing to the outputs
        ' after a switch.
        If Not IsNothing(bindable) Then
            RemoveHandler bindable.BindingValueChanged, AddressOf bindable_BindingValueChanged
        End If
        bindable = bindableObject
        SubTitle = Bindable.BindingPath.ToString()
        AddHandler bindable.BindingValueChanged, AddressOf bindable_BindingValueChanged
    End Sub

    Public Overrides Sub disconnected(p As NodePin)
        MyBase.disconnected(p)
    End Sub

    Private Sub bindable_BindingValueChanged(sender As Bindable, value As BindingValue)
        ' Output indexes follow the order the constructor added them, Note Off at 0 through Pitch
        ' Bend at 6; any other value type is ignored.
        Select Case value.ValueType
            Case BindingValue.ValueTypes.ValueOff
                outputs(0).setValue(value.factor)
            Case BindingValue.ValueTypes.ValueOn
                outputs(1).setValue(value.factor)
            Case BindingValue.ValueTypes.PolyPressure
                outputs(2).setValue(value.factor)
            Case BindingValue.ValueTypes.Controller
                outputs(3).setValue(value.factor)
            Case BindingValue.ValueTypes.ProgramChange
                outputs(4).setValue(value.factor)
            Case BindingValue.ValueTypes.ChannelPressure
                outputs(5).setValue(value.factor)
            Case BindingValue.ValueTypes.PitchBend
                outputs(6).setValue(value.factor)
        End Select
    End Sub


    Public Overrides Sub process()

        Dim updatedBinding As Boolean = False
        If inputs(0).getValue() <> midiChannel Then
            midiChannel = inputs(0).getValue()
            updatedBinding = True
        End If
        If inputs(1).getValue() <> midiKey Then
            midiKey = inputs(1).getValue()
            updatedBinding = True
        End If
        ' For example, Channel 1 and Note 60 look up the base path with Channel 1 and then Note 60
        ' appended; if nothing is found, the current bindable stays loaded.
        If updatedBinding And baseBindingPath IsNot Nothing Then
            Dim b As Bindable = BindingRegistry.FindBindableById(baseBindingPath.Append("Channel " & midiChannel).Append("Note " & midiKey))
            If Not IsNothing(b) Then
                LoadBindable(b)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Get state of this node.
    ''' </summary>
    ''' <returns>State data.</returns>
    ''' <remarks></remarks>
    Public Overrides Function getState() As System.Collections.Generic.List(Of Container.nameValuePair)
        '' Return bindable path
        Dim list As New List(Of Container.nameValuePair)

        '' Generate target field
        Dim boundSegment As New nameValuePair With {.name = "bindable"}
        ' Only the base path is saved; channel and note come back from the inputs on the first
        ' process after loading, because both start at -1.
        If baseBindingPath IsNot Nothing Then
            boundSegment.value = baseBindingPath.ToString()
        Else
            boundSegment.value = ""
        End If

        list.Add(boundSegment)

        Return list
    End Function

    ''' <summary>
    ''' Set state of this node.
    ''' </summary>
    ''' <param name="state">State data.</param>
    ''' <remarks></remarks>
    Public Overrides Sub setState(state As System.Collections.Generic.List(Of Container.nameValuePair))
        MyBase.setState(state)
        For Each pair As nameValuePair In state
            If pair.name = "bindable" Then
                ' An empty value is what getState writes when no device was chosen, so it leaves
                ' the base path unset.
                If pair.value <> "" Then baseBindingPath = BindingPath.Parse(pair.value)
            End If
        Next
    End Sub

    Public Overrides Sub Dispose()
        MyBase.Dispose()
        ' Unsubscribing stops the bindable from calling into this node after it is disposed.
        If Not IsNothing(bindable) Then
            RemoveHandler bindable.BindingValueChanged, AddressOf bindable_BindingValueChanged
        End If
    End Sub
End Class
