' A marker that only carries a label entered by the user; processing it does nothing.
Imports System.Windows.Forms
Public Class labelMarker
    Inherits commandMarker

    Public Sub New(ByVal time As Double, ByVal sm As showData)
        MyBase.New(time, sm)
        markerType = markerTypes.label
    End Sub
    ''' <summary>
    ''' The dialog is seeded with the current label, and cancelling leaves the label unchanged.
    ''' </summary>
    Public Overrides Sub Initialize()


        Dim td As New textDialog(label)
        If td.ShowDialog() = DialogResult.OK Then
            label = td.Value
        End If

    End Sub
    Public Overrides Sub Process()
    End Sub
    ''' <summary>
    ''' The label itself is the only saved state, stored under the name label.
    ''' </summary>
    Protected Overrides Function getState() As System.Collections.Generic.List(Of container.nameValuePair)
        Dim l As New List(Of container.nameValuePair)
        Dim v As New container.nameValuePair
        v.name = "label"
        v.value = label
        l.Add(v)
        Return l
    End Function
    Public Overrides Sub setState(ByVal state As System.Collections.Generic.List(Of container.nameValuePair))
        For Each var As container.nameValuePair In state
            If var.name = "label" Then label = var.value
        Next
    End Sub
End Class
