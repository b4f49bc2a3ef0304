Imports System.Text


Public Class BindableArrayNode
    Inherits BindableBaseNode

    Private bindables As New List(Of Bindable) ' Array of dynamically-generated bindables, done with a lot of code.
    ''' <summary>
    ''' The setter reloads only on a real change; an index that is negative or past the list end is
    ''' stored but loads nothing.
    ''' </summary>
    Private Property index As Integer ' Index of current bindable.
        Get
            Return _index
        End Get
        Set(value As Integer)
            If value <> index Then
                _index = value
                If index > -1 And bindables.Count > _index Then
                    ' Pins are added only while no bindable inputs are known and are never
                    ' cleared, so later bindables reuse the first one's pin layout.
                    LoadBindable(bindables(_index), BindableInputs.Count = 0, False) ' Load the currently selected bindable.
                End If
            End If
        End Set
    End Property
    ''' <summary>
    ''' -1 means no bindable is selected.
    ''' </summary>
    Private _index As Integer = -1

    Sub New(ByVal container As NodeContainer)
        MyBase.New(container)
        inputFormat = NodePin.ValueType.valDouble ' Always get doubles from other nodes.
        outputFormat = NodePin.ValueType.valDouble ' Always output doubles to other nodes.
        addInput("Index")
        Name = "Bindable Array"
        Editable = True
        tooltip = "An array of bindables."
        ProcessForEachPin = True
    End Sub

    Public Overrides Sub modify(loc As PointF)
        MyBase.modify(loc)
        Dim bbl As New BindingBrowserListDialog() ' Select list of bindables.
        If bbl.ShowDialog() = Windows.Forms.DialogResult.OK Then
            setBindables(bbl.items)
        End If
    End Sub

    Private Sub setBindables(list As List(Of Bindable))
        ' Going through -1 first makes the later 0 a change, so the first new bindable is loaded
        ' even if index was already 0.
        index = -1
        bindables.Clear()
        bindables.AddRange(list)
        index = 0
    End Sub

    Public Overrides Sub process()
        ' Change bindable index based on input value.
        Dim newIndex As Integer = inputs(0).getValue()
        If newIndex <> index Then
            index = newIndex
        End If


        MyBase.process()
    End Sub

    ''' <summary>
    ''' Two bindables are saved as "pathA,pathB" and none as an empty string; binding paths must not
    ''' contain commas, since setState splits on them.
    ''' </summary>
    Public Overrides Function getState() As System.Collections.Generic.List(Of Container.nameValuePair)
        Dim list As List(Of Container.nameValuePair) = New List(Of Container.nameValuePair)()

        '' Generate index list
        Dim mapping As New nameValuePair
        Dim sb As New StringBuilder

        Dim isFirst As Boolean = True
        For Each bindable As Bindable In bindables
            If isFirst Then isFirst = False Else sb.Append(",") ' If not first index, add comma seperator.
            sb.Append(bindable.BindingPath.ToString()) ' Add binding value.
        Next

        mapping.name = "bindables"
        mapping.value = sb.ToString()
        list.Add(mapping)

        Return list
    End Function

    Public Overrides Sub setState(state As System.Collections.Generic.List(Of Container.nameValuePair))
        ' Restored paths are appended to the current list; ones that no longer resolve are
        ' skipped, so later entries move to lower indices.
        MyBase.setState(state) ' Call other nodes with this state, another node uses the bindable selection dialog.

        For Each pair As nameValuePair In state
            If pair.name = "bindables" Then
                Dim items As String() = pair.value.Split(",")
                For Each path As String In items
                    Dim bindable As Bindable = BindingRegistry.FindBindableById(BindingPath.Parse(path))
                    If Not IsNothing(bindable) Then
                        bindables.Add(bindable)
                    End If
                Next
                If bindables.Count > 0 Then
                    ' The first bindable is loaded without adding pins; index stays -1, so the
                    ' next process call reloads by the Index input.
                    LoadBindable(bindables(0), False)
                End If
            End If
        Next
    End Sub

End Class
