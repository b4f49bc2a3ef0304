' Receives MIDI events from a whole set of note bindings at once and reports which channel and
' note each event came from. The set is chosen in a range dialog or restored from a
' comma-separated list of binding paths, and every bindable in it is subscribed to the same
' handler. Each event writes its channel and note to the first two outputs and its value to the
' output for its message type. Graph processing does nothing here; outputs change only when a
' bindable raises an event.
Imports System.Text

Public Class MidiRangeInNode
    Inherits Node

    ''' <summary>
    ''' Each bindable in this list stays subscribed while it is held, so clearBindables must run
    ''' before the list is replaced.
    ''' </summary>
    Dim bindables As New List(Of Bindable)
    Dim midiDevice As String, channelMin As Integer, channelMax As Integer, noteMin As Integer, noteMax As Integer
    Dim lastChannel As Integer, lastNote As Integer
    Sub New(ByVal container As NodeContainer)
        MyBase.New(container)
        Editable = True
        Name = "Midi Range In"
        outputFormat = NodePin.ValueType.valDouble '' Always output doubles to other nodes.
        addOutput("Channel")
        addOutput("Note")
        addOutput("Note Off")
        addOutput("Note On")
        addOutput("Poly Pressure")
        addOutput("Controller")
        addOutput("Program Change")
        addOutput("Channel Pressure")
        addOutput("Pitch Bend")
        tooltip = "MIDI range input node."
        ProcessForEachPin = True
    End Sub

    ''' <summary>
    ''' This method shows the bindable configuration dialog.
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Sub modify(loc As PointF)
        MyBase.modify(loc)
        Dim ui As New MidiRangeBindingDialog(MidiDeviceSelectionDialog.DevicePurpose.Input)
        ' Hands the current set to the dialog before it is shown.
        ui.ParseBindables(bindables)
        If ui.ShowDialog = DialogResult.OK Then
            ' Unsubscribe before clearing, because once the list is emptied there is nothing left
            ' to detach the old handlers from.
            clearBindables()
            bindables.Clear()
            For Each bindable As Bindable In ui.Bindables
                bindables.Add(bindable)
            Next
            initBindables()
        End If
        ui.Dispose()
    End Sub

    ''' <summary>
    ''' Begin listening to events on all bindables.
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub initBindables()
        For Each bindable As Bindable In bindables
            AddHandler bindable.BindingValueChanged, AddressOf bindable_BindingValueChanged
        Next
    End Sub

    ''' <summary>
    ''' Unsubscribe from events on all bindables.
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub clearBindables()
        For Each bindable As Bindable In bindables
            RemoveHandler bindable.BindingValueChanged, AddressOf bindable_BindingValueChanged
        Next
    End Sub

    Public Overrides Sub disconnected(p As NodePin)
        MyBase.disconnected(p)
    End Sub

    ''' <summary>
    ''' Pass the received bindable value to the according output.
    ''' </summary>
    ''' <param name="sender">Sender bindable.</param>
    ''' <param name="value">New value.</param>
    ''' <remarks></remarks>
    Private Sub bindable_BindingValueChanged(sender As Bindable, value As BindingValue)
        ' Channel and note come from the third and fourth path segments, taking the number after
        ' the space: a segment Channel 3 gives 3, and Note 60 gives 60. A segment without a space
        ' throws here.
        Dim channel As Integer = sender.BindingPath.Path(2).Split(" "c)(1)
        Dim note As Integer = sender.BindingPath.Path(3).Split(" "c)(1)
        ' An event whose type output is unconnected is dropped entirely, and the channel and note
        ' outputs are not updated either.
        If value.ValueType = BindingValue.ValueTypes.ValueOff And outputs(2).IsConnected Then
            outputChannelData(channel, note)
            outputs(2).setValue(value.factor)
        ElseIf value.ValueType = BindingValue.ValueTypes.ValueOn And outputs(3).IsConnected Then
            outputChannelData(channel, note)
            outputs(3).setValue(value.factor)
        ElseIf value.ValueType = BindingValue.ValueTypes.PolyPressure And outputs(4).IsConnected Then
            outputChannelData(channel, note)
            outputs(4).setValue(value.factor)
        ElseIf value.ValueType = BindingValue.ValueTypes.Controller And outputs(5).IsConnected Then
            outputChannelData(channel, note)
            outputs(5).setValue(value.factor)
        ElseIf value.ValueType = BindingValue.ValueTypes.ProgramChange And outputs(6).IsConnected Then
            outputChannelData(channel, note)
            outputs(6).setValue(value.factor)
        ElseIf value.ValueType = BindingValue.ValueTypes.ChannelPressure And outputs(7).IsConnected Then
            outputChannelData(channel, note)
            outputs(7).setValue(value.factor)
        ElseIf value.ValueType = BindingValue.ValueTypes.PitchBend And outputs(8).IsConnected Then
            outputChannelData(channel, note)
            outputs(8).setValue(value.factor)
        End If
    End Sub

    ''' <summary>
    ''' Called before the type's value is set, so the channel and note outputs already hold this
    ''' event's numbers when the value output changes.
    ''' </summary>
    Private Sub outputChannelData(channel As Integer, note As Integer)
        outputs(0).setValue(channel)
        lastChannel = channel

        outputs(1).setValue(note)
        lastNote = note
    End Sub

    ''' <summary>
    ''' Left empty because the outputs are driven by bindable events rather than by graph
    ''' processing.
    ''' </summary>
    Public Overrides Sub process()

    End Sub

    Public Overrides Function getState() As System.Collections.Generic.List(Of Container.nameValuePair)
        '' Return bindable path
        Dim list As List(Of Container.nameValuePair) = New List(Of Container.nameValuePair)()

        '' Generate index list
        Dim mapping As New nameValuePair
        Dim sb As New StringBuilder

        Dim isFirst As Boolean = True
        For Each bindable As Bindable In bindables
            ' Commas go only between paths, so two bindables give A,B and an empty set gives an
            ' empty string.
            If isFirst Then isFirst = False Else sb.Append(",")
            sb.Append(bindable.BindingPath.ToString())
        Next

        mapping.name = "bindables"
        mapping.value = sb.ToString()
        list.Add(mapping)

        Return list
    End Function

    Public Overrides Sub setState(state As System.Collections.Generic.List(Of Container.nameValuePair))
        MyBase.setState(state)
        For Each pair As nameValuePair In state
            If pair.name = "bindables" Then
                ' Paths that no longer resolve in the registry are skipped, and the bindables that
                ' are found are appended to the list already held.
                Dim items As String() = pair.value.Split(",")
                For Each path As String In items
                    Dim bindable As Bindable = BindingRegistry.FindBindableById(BindingPath.Parse(path))
                    If Not IsNothing(bindable) Then
                        bindables.Add(bindable)
                    End If
                Next
                initBindables()
            End If
        Next
        ' Add to bindable list only in case bindable exists.

    End Sub

    Public Overrides Sub Dispose()
        MyBase.Dispose()
        ' Detaches every held bindable so none of them can call into the disposed node.
        clearBindables()
    End Sub
End Class
