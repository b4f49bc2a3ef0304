Imports System.Reflection

''' <summary>
''' Exposes one Bindable's properties as pins: BindableInput properties become inputs and
''' BindableOutput properties become outputs, in reflection order.
''' </summary>
Public MustInherit Class BindableBaseNode
    Inherits Node

    Protected Bindable As Bindable
    Protected BindableInputs As New List(Of PropertyInfo), BindableOutputs As New List(Of PropertyInfo)

    Sub New(ByVal container As NodeContainer)
        MyBase.New(container)
        Me.ProcessForEachPin = True
    End Sub

    ''' <summary>
    ''' Load a bindable
    ''' </summary>
    ''' <param name="bindableObject">Bindable to load.</param>
    ''' <param name="AddPins">Add input and output pins for bindable inputs and outputs.</param>
    ''' <param name="ClearPins">Clear all input and output pins before loading.</param>
    ''' <remarks></remarks>
    Protected Sub LoadBindable(bindableObject As Bindable, Optional AddPins As Boolean = True, Optional ClearPins As Boolean = True) ' Load the specified bindable.
        ' Detach from the previous bindable first, otherwise it keeps writing into this node's
        ' outputs after the switch.
        If Not IsNothing(Bindable) Then RemoveHandler Bindable.BindablePropertySet, AddressOf Bindable_PropertySet
        Bindable = bindableObject ' Set local bindable to the object specified.
        ' Bindable and bindable name the same field here, now bindableObject, so bindableObject
        ' must not be Nothing.
        SubTitle = bindable.BindingPath.ToString() ' Use the binding path as the display subtitle.
        AddProperties(bindableObject, AddPins, ClearPins) ' Add the bindable's properties as pins.
        AddHandler Bindable.BindablePropertySet, AddressOf Bindable_PropertySet
    End Sub

    Protected Sub AddProperties(bindableObject As Bindable, AddPins As Boolean, ClearPins As Boolean)
        '' Find and seperate out BindableInput and BindableOutput attributes.
        BindableInputs.Clear()
        BindableOutputs.Clear()

        For Each pi As PropertyInfo In bindableObject.GetType().GetProperties()
            For Each custAttr As Object In pi.GetCustomAttributes(True) ' Iterate custom attributes.
                ' Exact type match: attribute subclasses are not counted, while attributes
                ' inherited from base properties are.
                If custAttr.GetType() = GetType(BindableInputAttribute) Then ' We have a BindableInput attribute.
                    BindableInputs.Add(pi) ' Add this property to the relevant list.
                End If
                If custAttr.GetType() = GetType(BindableOutputAttribute) Then ' We have a BindableOutput attribute.
                    BindableOutputs.Add(pi) ' Add this property to the relevant list.
                End If
            Next

        Next

        '' Generate pins
        If AddPins Then ' If this function is set to add pins... Add them.
            If ClearPins Then ' If required, clear existing inputs and outputs.
                ' Walk backwards so RemoveAt does not shift pins still to be visited; each pin is
                ' disconnected before it is removed.
                For i As Integer = inputs.Count - 1 To 0 Step -1
                    inputs(i).DisconnectAll()
                    inputs.RemoveAt(i)
                Next

                For i As Integer = outputs.Count - 1 To 0 Step -1
                    outputs(i).DisconnectAll()
                    outputs.RemoveAt(i)
                Next
            End If

            For Each pi As PropertyInfo In BindableInputs ' Add pins for each bindable input.
                Dim always As Boolean = False
                For Each attr As Object In pi.GetCustomAttributes(True)
                    If attr.GetType() = GetType(BindableInputAttribute) Then
                        always = DirectCast(attr, BindableInputAttribute).AlwaysUpdate
                    End If
                Next
                ' Pin names are the camel-case-split property names; Bindable_PropertySet uses the
                ' same conversion to find its output pin.
                Me.addInput(uiElements.SplitCamelCase(pi.Name)) ' Add an input pin for this input.

                ' The pin just added is the last input.
                If always Then inputs(inputs.Count - 1).AlwaysUpdate = True ' If the BindableInput attribute requested this pin be always processed, apply this.
            Next

            For Each pi As PropertyInfo In BindableOutputs ' Add pins for each bindable output.
                Me.addOutput(uiElements.SplitCamelCase(pi.Name)) ' Add an output pind or this output.
            Next
        End If
    End Sub

    ''' <summary>
    ''' Every output pin whose name matches the converted property name receives the value; other
    ''' pins are left as they are.
    ''' </summary>
    Private Sub Bindable_PropertySet(ByVal sender As Bindable, ByVal propertyName As String, value As Double)
        Dim propName As String = uiElements.SplitCamelCase(propertyName)
        For Each pin As NodePin In outputs ' Iterate output pins.
            If pin.Name = propName Then ' If the pin matches a property that's been updated...
                pin.setValue(value) ' Set the value to the updated value.
            End If
        Next
    End Sub

    Public Overrides Sub process()

        '' Get bindable input pin offset (bindable input pins are at the end) 
        Dim bindableOffset As Integer = inputs.Count - BindableInputs.Count

        ' A negative offset, with more properties than pins, writes nothing.
        If bindableOffset > -1 Then
            For i As Integer = bindableOffset To inputs.Count - 1
                If inputs(i).IsSet Or inputs(i).AlwaysUpdate Then
                    If BindableInputs.Count > i - bindableOffset Then
                        BindableInputs(i - bindableOffset).SetValue(Bindable, inputs(i).getValue())
                    End If
                End If
            Next
        End If
    End Sub

    Public Overrides Sub Dispose()
        MyBase.Dispose()
        ' Detaching lets the bindable drop its reference to this node.
        If Not IsNothing(Bindable) Then RemoveHandler Bindable.BindablePropertySet, AddressOf Bindable_PropertySet
    End Sub
End Class
