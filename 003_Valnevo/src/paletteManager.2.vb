''' <summary>
''' Keeps the show's palettes and builds them by walking the group tree from showManager.groups;
''' each palette item records a group ID, a name, an attribute value and its type. createPalette and
''' updatePalette capture each group's current override data as items. recallPalette and
''' recallPaletteShadows pass a palette's recallPalette the groups it should be applied to. The
''' other members look up, rename, edit or prune palettes and items by Guid, and lookups hand out
''' the result of clone instead of the stored object. Every public member holds one lock, and the
''' private recursive builder runs only inside callers that already hold it.
''' </summary>
Public Class paletteManager

    ''' <summary>
    ''' Stored palettes in insertion order; the indexes used by getPalette(index) shift when a
    ''' palette is deleted.
    ''' </summary>
    Private palettes As New Generic.List(Of palette)
    ''' <summary>
    ''' Supplies the group tree and the crossfade setting used when building and recalling palettes.
    ''' </summary>
    Private showManager As showData
    Private syncObject As New Object

    Public Sub New(ByVal sm As showData)
        showManager = sm
    End Sub

    ''' <summary>
    ''' Builds the whole palette from the root group before adding it, so other threads never see it
    ''' half built. A palette with an ID already in use is added alongside the existing one, and
    ''' lookups by ID then find the earlier palette first.
    ''' </summary>
    Public Sub createPalette(ByVal name As String, ByVal paletteID As System.Guid, ByVal trackingOnly As Boolean, ByVal restrictAttributes As AttributeList)
        SyncLock syncObject
            Dim newP As New palette(showManager)
            newP.Name = name
            newP.ID = paletteID
            createPaletteRecursive(name, showManager.groups, trackingOnly, newP, restrictAttributes)
            palettes.Add(newP)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Discards the palette's items and recaptures them from the current group state, keeping its
    ''' name and ID. Every palette sharing pID is rebuilt, not just the first.
    ''' </summary>
    Public Sub updatePalette(ByVal pID As System.Guid, ByVal trackingOnly As Boolean, ByVal restrictAttributes As AttributeList)
        SyncLock syncObject
            For i As Integer = 0 To palettes.Count - 1
                If palettes(i).ID = pID Then
                    palettes(i).paletteItems.Clear()
                    createPaletteRecursive(palettes(i).Name, showManager.groups, trackingOnly, palettes(i), restrictAttributes)
                End If
            Next
        End SyncLock
    End Sub

    ''' <summary>
    ''' Returns Nothing when no palette has the ID.
    ''' </summary>
    Public Function findPaletteByID(ByVal id As System.Guid) As palette
        SyncLock syncObject
            For i As Integer = 0 To palettes.Count - 1
                If palettes(i).ID = id Then
                    Return palettes(i).clone
                End If
            Next
            Return Nothing
        End SyncLock
    End Function

    ''' <summary>
    ''' Removes only the first palette with the ID. Exit For also stops the loop from indexing past
    ''' the shortened list, since its upper bound was fixed when the loop began.
    ''' </summary>
    Public Sub deletePalette(ByVal palID As System.Guid)
        SyncLock syncObject
            For i As Integer = 0 To palettes.Count - 1
                If palettes(i).ID = palID Then
                    palettes.RemoveAt(i)
                    Exit For
                End If
            Next
        End SyncLock
    End Sub

    Public Sub clearPalettes()
        SyncLock syncObject
            palettes.Clear()
        End SyncLock
    End Sub

    Public Sub setPaletteName(ByVal id As System.Guid, ByVal name As String)
        SyncLock syncObject
            For i As Integer = 0 To palettes.Count - 1
                If palettes(i).ID = id Then
                    palettes(i).Name = name
                    Exit For
                End If
            Next
        End SyncLock
    End Sub

    Public Sub removePaletteItem(ByVal id As System.Guid, ByVal item As System.Guid)
        SyncLock syncObject
            For i As Integer = 0 To palettes.Count - 1
                If palettes(i).ID = id Then
                    palettes(i).removePaletteItem(item)
                    Exit For
                End If
            Next
        End SyncLock
    End Sub

    Public Sub addPalette(ByVal p As palette)
        SyncLock syncObject
            palettes.Add(p)
        End SyncLock
    End Sub

    ''' <summary>
    ''' index is zero-based and must be below getPaletteCount, or the list throws.
    ''' </summary>
    Public Function getPalette(ByVal index As Integer) As palette
        SyncLock syncObject
            Return palettes(index).clone
        End SyncLock
    End Function

    Public Function getPalette(ByVal id As System.Guid) As palette
        SyncLock syncObject
            For i As Integer = 0 To palettes.Count - 1
                If palettes(i).ID = id Then
                    Return palettes(i).clone
                End If
            Next
        End SyncLock
        Return Nothing
    End Function

    ''' <summary>
    ''' Searches the items of every palette for the item ID and passes the owning palette to clone.
    ''' </summary>
    Public Function getPaletteItem(ByVal id As System.Guid) As paletteItem
        SyncLock syncObject
            For i As Integer = 0 To palettes.Count - 1
                For pc As Integer = 0 To palettes(i).paletteItems.Count - 1
                    If palettes(i).paletteItems(pc).ID = id Then
                        Return palettes(i).paletteItems(pc).clone(palettes(i))
                    End If
                Next
            Next
        End SyncLock
        Return Nothing
    End Function

    Public Function getPaletteCount() As Integer
        SyncLock syncObject
            Return palettes.Count
        End SyncLock
    End Function

    ''' <summary>
    ''' Walks each palette's items backwards, so RemoveAt never shifts an unvisited item into the
    ''' current slot where it would be skipped.
    ''' </summary>
    Public Sub removePalettesForGroup(ByVal id As System.Guid)
        SyncLock syncObject
            For Each pal As palette In palettes
                For i As Integer = pal.paletteItems.Count - 1 To 0 Step -1
                    If pal.paletteItems(i).GroupID = id Then
                        pal.paletteItems.RemoveAt(i)
                    End If
                Next
            Next
        End SyncLock
    End Sub

    ' Sanity check. If we deleted a group and we have a palette with deleted group,
    ' remove it from palettes.
    Public Sub CleanEmptyGroups()
        ' Uses the same backward walk as removePalettesForGroup, but drops items whose group can
        ' no longer be found in the tree instead of items matching one ID.
        SyncLock syncObject
            For Each pal As palette In palettes
                For i As Integer = pal.paletteItems.Count - 1 To 0 Step -1
                    If (showManager.groups.findByID(pal.paletteItems(i).GroupID) Is Nothing) Then
                        pal.paletteItems.RemoveAt(i)
                    End If
                Next
            Next
        End SyncLock
    End Sub

    ''' <summary>
    ''' Adds the items for group g, then recurses through its children into the same palette, so
    ''' items appear parent first and depth first. p.Name is reset to name at every level.
    ''' </summary>
    Private Sub createPaletteRecursive(ByVal name As String, ByVal g As group, ByVal trackingOnly As Boolean, ByVal p As palette, ByVal restrictAttributes As AttributeList)
        p.Name = name
        Dim groupID As System.Guid = g.getID
        
        ' When trackingOnly is False, every attribute allowed by restrictAttributes is added at
        ' each level, and the Pan and Tilt pairing is skipped.
        Dim alist As AttributeList = g.getOverrideData
        ' With trackingOnly, if Pan is tracked but Tilt is not and the restriction allows Tilt,
        ' Tilt is added using the group's current output value, and the same holds the other way
        ' round. A tracked half of the pair thus brings its partner along whenever the restriction
        ' permits it.
        If (trackingOnly) Then
            Dim PanAttr As AttributeData = alist.getAttribute(AttributeRegistry.getIndex("Pan"))
            Dim TiltAttr As AttributeData = alist.getAttribute(AttributeRegistry.getIndex("Tilt"))
            If (PanAttr.track And Not TiltAttr.track And restrictAttributes.getAttribute(AttributeRegistry.getIndex("Tilt")).track) Then
                ' we are tracking Pan, but not Tilt, do we need to display tilt anyway?
                TiltAttr.setValue(g.getOutputValue(AttributeRegistry.getIndex("Tilt")), -1)
                TiltAttr.track = True
            End If
            If (TiltAttr.track And Not PanAttr.track And restrictAttributes.getAttribute(AttributeRegistry.getIndex("Pan")).track) Then
                ' we are tracking Tilt, but not Pan, do we need to display pan anyway?
                PanAttr.setValue(g.getOutputValue(AttributeRegistry.getIndex("Pan")), -1)
                PanAttr.track = True
            End If
        End If
        For j As Integer = 0 To alist.getAttributeCount - 1
            ' An attribute becomes an item only if it is tracked in restrictAttributes and, when
            ' trackingOnly is True, also tracked in the group's override data.
            If ((Not trackingOnly Or alist.getAttributeByIndex(j).track) And restrictAttributes.getAttribute(alist.getAttributeByIndex(j).type).track) Then
                p.addItem(groupID, name, alist.getAttributeByIndex(j).value, alist.getAttributeByIndex(j).type)
            End If
        Next

        For i As Integer = 0 To g.getChildCount - 1
            createPaletteRecursive(name, g.getChild(i), trackingOnly, p, restrictAttributes)
        Next
    End Sub

    ''' <summary>
    ''' Applies the first palette with the ID to the given groups, following the group manager's
    ''' crossfade setting; an unknown ID does nothing.
    ''' </summary>
    Public Sub recallPalette(ByVal id As System.Guid, ByVal g As Generic.List(Of group))
        SyncLock syncObject
            For i As Integer = 0 To palettes.Count - 1
                If palettes(i).ID = id Then
                    palettes(i).recallPalette(g, False, showManager.groupManager.crossfadeEnabled)
                    Exit For
                End If
            Next
        End SyncLock
    End Sub

    ''' <summary>
    ''' Recalls the first matching palette onto the single group found by ID, passing True and False
    ''' to recallPalette instead of the crossfade setting.
    ''' </summary>
    Public Sub recallPaletteShadows(ByVal p As System.Guid, ByVal g As System.Guid)
        SyncLock syncObject
            For Each pal As palette In palettes
                If p = pal.ID Then
                    Dim groupList As New System.Collections.Generic.List(Of group)
                    groupList.Add(showManager.groups.findByID(g))
                    pal.recallPalette(groupList, True, False)
                    Exit For
                End If
            Next
        End SyncLock
    End Sub

    ''' <summary>
    ''' Returns an empty string when no palette has the ID.
    ''' </summary>
    Public Function getPaletteName(ByVal paletteID As System.Guid) As String
        SyncLock syncObject
            ' Get palette name from ID
            For Each pal As palette In palettes
                If pal.ID = paletteID Then
                    Return pal.Name
                End If
            Next
            Return ""
        End SyncLock
    End Function

    ''' <summary>
    ''' Sets the value of every matching item in every palette with the ID, rather than stopping at
    ''' the first match as the other editors do.
    ''' </summary>
    Public Sub setPaletteValue(ByVal paletteID As System.Guid, ByVal valueID As System.Guid, ByVal value As Integer)
        SyncLock syncObject
            For i As Integer = 0 To palettes.Count - 1
                If palettes(i).ID = paletteID Then
                    For ii As Integer = 0 To palettes(i).paletteItems.Count - 1
                        If palettes(i).paletteItems(ii).ID = valueID Then
                            palettes(i).paletteItems(ii).value = value
                        End If
                    Next
                End If
            Next
        End SyncLock
    End Sub
End Class
