''' <summary>
''' Forwards values from its seven message inputs to one fixed output bindable that is picked in a
''' browser dialog. Each process call wraps every connected input that holds a value in a
''' BindingValue of the matching message type and passes it on. When no bindable is loaded, nothing
''' is sent. getState saves the bindable's path, and setState looks it up again in BindingRegistry.
''' </summary>
Public Class MidiOutNode
    Inherits Node
    Private currentBindable As Bindable

    Public Sub New(container As NodeContainer)
        MyBase.New(container)
        Editable = True
        Name = "Midi Out"
        inputFormat = NodePin.ValueType.valDouble

        ' process relies on this index order: 0 is Note Off, then Note On, Poly Pressure,
        ' Controller, Program Change and Channel Pressure, and 6 is Pitch Bend.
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
        Dim dialog As BindingBrowserDialog = New BindingBrowserDialog(True)
        If dialog.ShowDialog() = DialogResult.OK Then
            ' TryCast yields Nothing for tree entries whose Tag is not a Bindable, so those
            ' selections leave the current bindable in place.
            Dim selectedBindable As Bindable = TryCast(dialog.tvBindables.SelectedNode.Tag, Bindable)
            If selectedBindable IsNot Nothing Then
                LoadBindable(selectedBindable)
            End If
        End If
        ' The dialog is disposed on both the OK and the cancel paths because this call follows the
        ' If block.
        dialog.Dispose()
    End Sub

    Private Sub LoadBindable(bindableObject As Bindable)
        currentBindable = bindableObject
        SubTitle = currentBindable.BindingPath.ToString()
    End Sub

    Public Overrides Sub process()
        ' Pass the data to the bindable
        If Not IsNothing(currentBindable) Then
            ' Each input is checked separately, so several message types can be sent in one call,
            ' in index order.
            If inputs(0).IsConnected And inputs(0).IsSet Then
                currentBindable.PassValue(New BindingValue(BindingValue.ValueTypes.ValueOff, inputs(0).getValue))
            End If
            If inputs(1).IsConnected And inputs(1).IsSet Then
                currentBindable.PassValue(New BindingValue(BindingValue.ValueTypes.ValueOn, inputs(1).getValue))
            End If
            If inputs(2).IsConnected And inputs(2).IsSet Then
                currentBindable.PassValue(New BindingValue(BindingValue.ValueTypes.PolyPressure, inputs(2).getValue))
            End If
            If inputs(3).IsConnected And inputs(3).IsSet Then
                currentBindable.PassValue(New BindingValue(BindingValue.ValueTypes.Controller, inputs(3).getValue))
            End If
            If inputs(4).IsConnected And inputs(4).IsSet Then
                currentBindable.PassValue(New BindingValue(BindingValue.ValueTypes.ProgramChange, inputs(4).getValue))
            End If
            If inputs(5).IsConnected And inputs(5).IsSet Then
                currentBindable.PassValue(New BindingValue(BindingValue.ValueTypes.ChannelPressure, inputs(5).getValue))
            End If
            If inputs(6).IsConnected And inputs(6).IsSet Then
                currentBindable.PassValue(New BindingValue(BindingValue.ValueTypes.PitchBend, inputs(6).getValue))
            End If
        End If
    End Sub

    Public Overrides Function getState() As List(Of Container.nameValuePair)
        ' An empty string marks that no bindable is loaded, and setState skips it.
        Return New List(Of Container.nameValuePair) From {
            New Container.nameValuePair() With {.name = "bindable", .value = If(currentBindable IsNot Nothing, currentBindable.BindingPath.ToString(), "")}
        }
    End Function

    Public Overrides Sub setState(state As List(Of Container.nameValuePair))
        MyBase.setState(state)
        For Each element As Container.nameValuePair In state
            If element.name = "bindable" AndAlso element.value <> "" Then
                LoadBindable(BindingRegistry.FindBindableById(BindingPath.Parse(element.value)))
            End If
        Next
    End Sub
End Class
