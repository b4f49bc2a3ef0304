''' <summary>
''' The node editors' settings panel: edits the public properties of the selected nodes, less those
''' marked HideNodeProperty. Several nodes are edited together, showing the properties they share;
''' with none selected the grid is empty.
''' </summary>
Public Class NodeSettingsPanel

    Public Sub SetNodes(ByVal nodes As List(Of Node))
        Dim settings As New List(Of Object)
        If Not IsNothing(nodes) Then
            For Each n As Node In nodes
                settings.Add(New NodeSettings(n))
            Next
        End If
        SettingsGrid.SelectedObjects = settings.ToArray
    End Sub

    ''' <summary>
    ''' Shows one node to the grid as its own properties without the hidden ones; the node's own
    ''' descriptor underneath hands edits to the node.
    ''' </summary>
    Private Class NodeSettings
        Inherits ComponentModel.CustomTypeDescriptor
        Public Sub New(ByVal n As Node)
            MyBase.New(ComponentModel.TypeDescriptor.GetProvider(n).GetTypeDescriptor(n))
        End Sub

        Public Overrides Function GetProperties() As ComponentModel.PropertyDescriptorCollection
            Return GetProperties(Nothing)
        End Function

        Public Overrides Function GetProperties(ByVal attributes() As Attribute) As ComponentModel.PropertyDescriptorCollection
            Dim shown As New List(Of ComponentModel.PropertyDescriptor)
            For Each p As ComponentModel.PropertyDescriptor In MyBase.GetProperties(attributes)
                If IsNothing(p.Attributes(GetType(HideNodePropertyAttribute))) Then shown.Add(p)
            Next
            Return New ComponentModel.PropertyDescriptorCollection(shown.ToArray)
        End Function
    End Class
End Class
