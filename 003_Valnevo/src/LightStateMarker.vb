''' <summary>
''' Two command markers. LoadCuelistMarker stores a cuelist name chosen in a dialog and, when
''' processed, asks changeCuelist to load that name with ".xml" added; LabelMarker only carries user
''' text and does nothing when processed. Each saves and restores one name-value pair.
''' </summary>
Public Class LoadCuelistMarker
    Inherits CommandMarker

    Dim cuelist As String

    Public Sub New(time As Double, sm As ShowData)
        MyBase.New(time, sm)
        markerType = markerTypes.loadCuelist
    End Sub

    Public Overrides Sub Initialize()
        Dim dialog As New CuelistSelectionDialog(cuelist)
        If dialog.ShowDialog() = DialogResult.OK Then
            cuelist = dialog.Value
            ' The label changes only when the dialog returns OK, so a cancelled edit leaves it
            ' unchanged.
            label = "Load: " + cuelist
        End If
    End Sub

    Public Overrides Sub Process()
        ' The stored name has no extension; ".xml" is added here, so "Act1" loads "Act1.xml".
        changeCuelist(cuelist + ".xml")
    End Sub

    Protected Overrides Function getState() As List(Of Container.nameValuePair)
        Dim vars As New List(Of Container.nameValuePair)
        Dim var As Container.nameValuePair
        var.name = "cuelist"
        var.value = cuelist
        vars.Add(var)
        Return vars
    End Function

    Public Overrides Sub setState(state As List(Of Container.nameValuePair))
        For Each var As Container.nameValuePair In state
            Select Case var.name
                Case "cuelist"
                    cuelist = var.value
                    label = "Load: " + cuelist
            End Select
        Next
    End Sub
End Class

Public Class LabelMarker
    Inherits CommandMarker

    Public Sub New(time As Double, sm As ShowData)
        MyBase.New(time, sm)
        markerType = markerTypes.label
    End Sub

    Public Overrides Sub Initialize()
        ' The dialog starts with the current label as its text.
        Dim dialog As New TextDialog(label)
        If dialog.ShowDialog() = DialogResult.OK Then
            label = dialog.Value
        End If
    End Sub

    ''' <summary>
    ''' Processing does nothing; the marker's only content is its label.
    ''' </summary>
    Public Overrides Sub Process()

    End Sub

    Protected Overrides Function getState() As List(Of Container.nameValuePair)
        Dim vars As New List(Of Container.nameValuePair)
        Dim var As Container.nameValuePair
        var.name = "label"
        var.value = label
        vars.Add(var)
        Return vars
    End Function

    Public Overrides Sub setState(state As List(Of Container.nameValuePair))
        For Each var As Container.nameValuePair In state
            Select Case var.name
                Case "label"
                    label = var.value
            End Select
        Next
    End Sub
End Class
