''' <summary>
''' Binds one user interface bindable chosen in a browser dialog, turning its BindableInput
''' properties into input pins and its BindableOutput properties into output pins through
''' LoadBindable. The inherited process writes incoming pin values to those properties, and the
''' bindable's property-set events update the matching outputs. The saved state is the bindable's
''' binding path, which setState resolves through BindingRegistry and loads without adding pins.
''' </summary>
Public Class BindableControlNode
    Inherits BindableBaseNode

    Sub New(ByVal container As NodeContainer)
        MyBase.New(container)
        Name = "Bindable Control"
        Editable = True
        inputFormat = NodePin.ValueType.valDouble '' Always get doubles from other nodes.
        outputFormat = NodePin.ValueType.valDouble '' Always output doubles to other nodes.
        tooltip = "A user interface control."
        Me.ProcessForEachPin = True
    End Sub

    ''' <summary>
    ''' This method shows the bindable configuration dialog.
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Sub modify(loc As PointF)
        MyBase.modify(loc)
        Using ui As New BindingBrowserDialog(False)
        If ui.ShowDialog = DialogResult.OK Then
            LoadBindable(ui.tvBindables.SelectedNode.Tag, True)
        End If
        End Using
    End Sub

    Public Overrides Function getState() As System.Collections.Generic.List(Of Container.nameValuePair)
        '' Return bindable path
        Return New List(Of Container.nameValuePair) From {New nameValuePair With {.name = "bindable", .value = Bindable.BindingPath.ToString()}}
    End Function

    Public Overrides Sub setState(state As System.Collections.Generic.List(Of Container.nameValuePair))
        MyBase.setState(state)
        For Each pair As nameValuePair In state
            If pair.name = "bindable" Then
                LoadBindable(BindingRegistry.FindBindableById(BindingPath.Parse(pair.value)), False)
            End If
        Next
    End Sub
End Class
