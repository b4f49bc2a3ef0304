Public Class palette

    Public paletteItems As New List(Of paletteItem)
    Public Name As String
    Public ID As Guid

    Private ShowManager As ShowData

    ''' <summary> Locking object for thread safety </summary>
    Private syncObject As New Object

    Public Sub New(ByVal sm As ShowData)
        ShowManager = sm
    End Sub

    Public Sub addItem(ByVal groupID As Guid, ByVal strName As String, ByVal value As Integer, ByVal t As Integer)
        Dim p As New paletteItem(strName, groupID, value, t, Me)
        SyncLock syncObject
            paletteItems.Add(p)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Returns the value of the item recorded for this exact group. Otherwise it returns the value
    ''' of the last item whose group gr.isChildOf accepts, or -1 when the group is unknown or
    ''' nothing matches.
    ''' </summary>
    Public Function findValueByID(ByVal idVal As Guid, ByVal attr As Integer) As Integer
        Dim gr As Group = ShowManager.groups.findByID(idVal)
        If Not IsNothing(gr) Then
            SyncLock syncObject
                Dim parentVal As Integer = -1
                For Each item In paletteItems
                    If item.Type = attr Then
                        If item.GroupID = idVal Then
                            Return item.value
                        ElseIf gr.isChildOf(item.GroupID) Then
                            parentVal = item.value
                        End If
                    End If
                Next
                ' Because -1 means "not found", a stored value of -1 or lower is treated as
                ' absent.
                If parentVal > -1 Then Return parentVal
            End SyncLock
        End If
        Return -1
    End Function

    ''' <summary>
    ''' Finds a palette item by its ID
    ''' </summary>
    ''' <param name="id">The ID we want to find</param>
    ''' <returns>The found item</returns>
    Public Function findPaletteItemByID(ByVal id As Guid) As paletteItem
        SyncLock syncObject
            For Each p In paletteItems
                ' Returns the stored item itself, not a copy.
                If p.ID = id Then Return p
            Next
        End SyncLock
        Return Nothing
    End Function


    Public Sub removePaletteItem(ByVal itemID As Guid)
        SyncLock syncObject
            For i As Integer = 0 To paletteItems.Count - 1
                If paletteItems(i).ID = itemID Then
                    paletteItems.RemoveAt(i)
                    Exit Sub
                End If
            Next
        End SyncLock
    End Sub

    ''' <summary>
    ''' Recalls the palette. Will apply the attributes to the given groups. These values, if they are below the priority for the current levels, will override it.
    ''' Syncs the values. SGC: sets only tracks (not shadows), CGC: sets everything in palette, shifting current values & override to shadow (not palettes) run SGC after
    ''' to set specific attributes.
    ''' </summary>
    ''' <param name="groupList">An array of groups from the group manager</param>
    ''' <param name="shadow">Only recall the palette as a shadow.</param>
    ''' <param name="fade">Fade in the palette.</param>
    ''' <remarks></remarks>
    Public Sub recallPalette(ByVal groupList As List(Of Group), ByVal shadow As Boolean, ByVal fade As Boolean)
        ' A non-shadow recall clears every shadow in the show first. It then writes this palette
        ' into the shadows and moves them into overrides or transitions. A shadow recall stops
        ' after writing the shadows.
        Dim transitionList As New List(Of Group.transitionData)
        If shadow = False Then ShowManager.groups.clearShadows()
        ShowManager.groups.setPaletteRecursive(Me, groupList, False)
        For i As Integer = 0 To groupList.Count - 1
            If shadow = False Then
                If fade Then
                    groupList(i).setTransitionsFromShadows(transitionList, True)
                Else
                    groupList(i).setOverrideFromShadows(True)
                End If
                groupList(i).addPalette(ID)
            End If
        Next
        ' Transitions are queued for all groups first and only added once the loop has finished.
        For Each data As Group.transitionData In transitionList
            ShowManager.transitions.addTransition(data.grp, data.parent, data.attribute, 3.0, data.value, True, data.paletteID)
        Next
    End Sub

    Public Sub setAttributes(ByVal g As Group)
        SyncLock syncObject
            For i As Integer = 0 To paletteItems.Count - 1
                If paletteItems(i).GroupID = g.getID Then
                    ' Only items recorded for exactly this group are applied, each tagged with
                    ' this palette's ID.
                    g.setPaletteShadowVal(paletteItems(i).Type, paletteItems(i).value, ID, True)
                End If
            Next
        End SyncLock
    End Sub

    ''' <summary>
    ''' Clones the palette
    ''' </summary>
    ''' <returns>The cloned palette</returns>
    ''' <remarks></remarks>
    Public Function clone() As palette
        ' The clone keeps this palette's ID, and its items keep their IDs but point to the new
        ' palette as their parent.
        Dim newPal As New palette(ShowManager)
        SyncLock syncObject
            newPal.Name = Name
            newPal.ID = ID
            For i As Integer = 0 To paletteItems.Count - 1
                newPal.paletteItems.Add(paletteItems(i).clone(newPal))
            Next
        End SyncLock
        Return newPal
    End Function
End Class
