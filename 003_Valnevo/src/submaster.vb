Public Class submaster

    Public name As String
    Public slot As Integer
    Private values As List(Of groupValuePair)

    Private percentage As Double

    ''' <summary>
    ''' Setting this only stores the percentage; groups are not updated until setPercentage runs.
    ''' </summary>
    Public Property value As Double
        Get
            SyncLock (syncObject)
                Return percentage
            End SyncLock
        End Get
        Set(ByVal value As Double)
            SyncLock (syncObject)
                percentage = value
            End SyncLock
        End Set
    End Property

    Public Event UpdateSubmasters()

    Private syncObject As Object

    Public Sub New()
        values = New List(Of groupValuePair)
        syncObject = New Object
    End Sub

    Public Sub setPercentage(ByVal val As Double)
        SyncLock (syncObject)
            percentage = val

            'Set all submaster values
            Dim removeList As New List(Of groupValuePair)
            ' Each group gets its stored intensity times the percentage, e.g. 0.8 * 0.5 = 0.4.
            ' Pairs whose group is Nothing are removed after the loop, because removing inside For
            ' Each would throw.
            For Each v As groupValuePair In values
                If Not IsNothing(v.Group) Then v.Group.setSubmaster(slot, v.Value * percentage, True) Else _
                    removeList.Add(v)
            Next
            If removeList.Count > 0 Then
                For x As Integer = 0 To removeList.Count - 1
                    values.Remove(removeList(x))
                Next
                removeList.Clear()
            End If
        End SyncLock

        ' Raised after the lock is released, so handlers do not run while holding it.
        RaiseEvent UpdateSubmasters()
    End Sub

    Public Sub addGroup(ByVal g As group)

        SyncLock (syncObject)

            'If values(x).group = g, simply update the values(x).value amount
            For x As Integer = 0 To values.Count - 1
                ' Matched by reference. A repeat add refreshes the stored intensity but sends
                ' nothing to the group.
                If values(x).Group Is g Then
                    values(x).Value = g.getOutputValue(AttributeRegistry.getIndex("Intensity"))
                    Exit Sub 'if the patch was already in the collection, nothing more needs to be done
                End If
            Next

            'Add the group to the collection
            Dim v As New groupValuePair(g, g.getOutputValue(AttributeRegistry.getIndex("Intensity")))
            values.Add(v)

            'setSubmaster will handle adding the slot to values(g).submasters if necessary
            v.Group.setSubmaster(slot, v.Value * percentage, True)
        End SyncLock
    End Sub

    Public Sub removeGroup(ByVal g As group)

        SyncLock (syncObject)

            'look for g in values and remove the group form and the submaster value
            For x As Integer = 0 To values.Count - 1
                If values(x).Group Is g Then
                    ' Only the first matching pair is removed.
                    g.setSubmaster(slot, 0, True) 'remove submaster value and slot
                    values.RemoveAt(x)
                    Exit Sub
                End If
            Next
        End SyncLock
    End Sub

    Public Sub clear()
        SyncLock (syncObject)

            'Remove all groups
            For x As Integer = 0 To values.Count - 1
                If values(x).Group IsNot Nothing Then
                    values(x).Group.setSubmaster(slot, 0, True)
                End If
            Next
            values.Clear()

        End SyncLock
    End Sub

    ''' <summary>
    ''' Callers get a separate list they can iterate without holding the lock.
    ''' </summary>
    Public Function getGroupValues() As List(Of groupValuePair)
        Dim l As New List(Of groupValuePair)
        SyncLock (syncObject) 'avoid trying to read values from a collection that's being written to
            'must do a deep copy of values
            For x As Integer = 0 To values.Count - 1
                l.Add(values(x).Clone)
            Next
        End SyncLock
        Return l
    End Function

    Public Function getGroupCount() As Integer
        SyncLock (syncObject)
            Return values.Count
        End SyncLock
    End Function

    ''' <summary>
    ''' No duplicate check here, and no submaster value is sent to the group.
    ''' </summary>
    Public Sub addGroupValue(ByVal v As groupValuePair)
        SyncLock (syncObject)
            values.Add(v)
        End SyncLock

    End Sub

End Class
