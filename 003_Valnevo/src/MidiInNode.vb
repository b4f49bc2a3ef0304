''' <summary>
''' Turns values from a chosen input bindable into node outputs, with one output per MIDI message
''' type. modify lets the user pick a bindable in a browser dialog, and LoadBindable subscribes to
''' its BindingValueChanged event. Values are pushed to the outputs from that event rather than from
''' process, which is empty. The subscription is dropped when another bindable is picked and on
''' Dispose. The bindable's path is saved, and on load it is looked up again in BindingRegistry.
''' </summary>
Public Class MidiInNode
    Inherits Node
    Private currentBindable As Bindable

    Public Sub New(container As NodeContainer)
        MyBase.New(container)
        Editable = True
        Name = "Midi In"
        outputFormat = NodePin.ValueType.valDouble
        ' Output order must match the Select Case in bindable_BindingValueChanged, from index 0
        ' for Note Off to 6 for Pitch Bend.
        addOutput("Note Off")
        addOutput("Note On")
        addOutput("Poly Pressure")
        addOutput("Controller")
        addOutput("Program Change")
        addOutput("Channel Pressure")
        addOutput("Pitch Bend")
        tooltip = "MIDI input node."
    End Sub

    Public Overrides Sub modify(loc As PointF)
        MyBase.modify(loc)
        Dim dialog = New BindingBrowserDialog(True)
        If dialog.ShowDialog() = DialogResult.OK Then
            ' Tree entries without a Tag leave the current bindable and its subscription as they
            ' are.
            If dialog.tvBindables.SelectedNode.Tag IsNot Nothing Then
                ' Unsubscribe from previous bindable
                If Not IsNothing(currentBindable) Then
                    RemoveHandler currentBindable.BindingValueChanged, AddressOf bindable_BindingValueChanged
                End If
                ' Load the new bindable
                LoadBindable(dialog.tvBindables.SelectedNode.Tag)
            End If
        End If
    End Sub

    Private Sub LoadBindable(bindableObject As Bindable)
        currentBindable = bindableObject
        SubTitle = currentBindable.BindingPath.ToString()
        ' Callers that replace a bindable must remove the old handler first, as modify does, or
        ' both bindables would keep feeding the outputs.
        AddHandler currentBindable.BindingValueChanged, AddressOf bindable_BindingValueChanged
    End Sub

    Public Overrides Sub disconnected(p As NodePin)
        MyBase.disconnected(p)

    End Sub

    Private Sub bindable_BindingValueChanged(sender As Bindable, value As BindingValue)
        ' Push value to corresponding output
        Select Case value.ValueType
            Case BindingValue.ValueTypes.ValueOff
                If outputs(0).IsConnected Then outputs(0).setValue(value.Factor, NodePin.ValueType.valDouble, False)
            Case BindingValue.ValueTypes.ValueOn
                If outputs(1).IsConnected Then outputs(1).setValue(value.Factor, NodePin.ValueType.valDouble, False)
            Case BindingValue.ValueTypes.PolyPressure
                If outputs(2).IsConnected Then outputs(2).setValue(value.Factor, NodePin.ValueType.valDouble, False)
            Case BindingValue.ValueTypes.Controller
                If outputs(3).IsConnected Then outputs(3).setValue(value.Factor, NodePin.ValueType.valDouble, False)
            Case BindingValue.ValueTypes.ProgramChange
                If outputs(4).IsConnected Then outputs(4).setValue(value.Factor, NodePin.ValueType.valDouble, False)
            Case BindingValue.ValueTypes.ChannelPressure
                If outputs(5).IsConnected Then outputs(5).setValue(value.Factor, NodePin.ValueType.valDouble, False)
            Case BindingValue.ValueTypes.PitchBend
                If outputs(6).IsConnected Then outputs(6).setValue(value.Factor, NodePin.ValueType.valDouble, False)
        End Select
    End Sub

    Public Overrides Sub process()

    End Sub

    Public Overrides Function getState() As List(Of Container.nameValuePair)
        Return New List(Of Container.nameValuePair) From {
            New Container.nameValuePair() With {.name = "bindable", .value = If(currentBindable IsNot Nothing, currentBindable.BindingPath.ToString(), "")}
        }
    End Function

    Public Overrides Sub setState(state As System.Collections.Generic.List(Of Container.nameValuePair))
        MyBase.setState(state)
        For Each element As Container.nameValuePair In state
            If element.name = "bindable" AndAlso element.value <> "" Then
                ' The saved path is resolved through BindingRegistry, and LoadBindable subscribes
                ' to the result.
                LoadBindable(BindingRegistry.FindBindableById(BindingPath.Parse(element.value)))
            End If
        Next
    End Sub

    Public Overrides Sub Dispose()
        MyBase.Dispose()
        ' Unsubscribe from previous bindable
        If Not IsNothing(currentBindable) Then
            RemoveHandler currentBindable.BindingValueChanged, AddressOf bindable_BindingValueChanged
        End If
    End Sub
End Class
