' A marker that, when processed, asks for a stored cuelist to be loaded through the loadCuelist
' event.
Imports System.Windows.Forms
Public Class loadCuelistMarker
    Inherits commandMarker
    Dim cuelist As String
    Public Sub New(ByVal time As Double, ByVal sm As showData)
        MyBase.New(time, sm)
        markerType = markerTypes.loadCuelist
    End Sub
    ''' <summary>
    ''' Cancelling keeps both the cuelist and its label, so a new marker whose dialog is cancelled
    ''' has no cuelist.
    ''' </summary>
    Public Overrides Sub Initialize()
        Dim td As New cuelistSelectionDialog(cuelist)
        If td.ShowDialog() = DialogResult.OK Then
            cuelist = td.Value
            label = "Load: " & cuelist
        End If
    End Sub
    Public Overrides Sub Process()
        ' The stored name has no extension and .xml is appended, so a cuelist named Act1 raises
        ' loadCuelist with Act1.xml.
        changeCuelist(cuelist & ".xml")
    End Sub
    Protected Overrides Function getState() As System.Collections.Generic.List(Of container.nameValuePair)
        Dim l As New List(Of container.nameValuePair)
        Dim v As New container.nameValuePair
        v.name = "cuelist"
        v.value = cuelist
        l.Add(v)
        Return l
    End Function
    Public Overrides Sub setState(ByVal state As System.Collections.Generic.List(Of container.nameValuePair))
        For Each var As container.nameValuePair In state
            If var.name = "cuelist" Then
                cuelist = var.value
                label = "Load: " & cuelist
            End If
        Next
    End Sub
End Class
