''' <summary>
''' Keeps the show's palettes in one list and runs every read and change of it under a single lock.
''' A palette is built by walking the group tree from showManager.groups downward and storing one
''' item per chosen attribute value, tagged with the group's ID; updatePalette rebuilds an existing
''' palette in place the same way. Lookups return copies made by clone, while the rename, remove,
''' value and recall methods find the stored palette by ID and act on it directly. Recall hands the
''' stored palette to its own recallPalette, either as a normal recall that may crossfade or as a
''' shadow for one group. removePalettesForGroup and CleanEmptyGroups drop items tied to a given
''' group or to groups no longer found.
''' </summary>
Public Class PaletteManager

    ''' <summary>
    ''' Kept in insertion order and searched linearly by ID; IDs are not checked for uniqueness, so
    ''' with duplicates most lookups and deletePalette act on the first match, while updatePalette
    ''' and setPaletteValue act on every match.
    ''' </summary>
    Private palettes As New List(Of palette)

    Private showManager As ShowData
    ''' <summary> Locking object for thread safety </summary>
    Private syncObject As New Object

    Public Sub New(ByVal sm As ShowData)
        showManager = sm
    End Sub

    ''' <summary>
    ''' The caller supplies the ID, and recording always starts at the root group
    ''' showManager.groups, so the palette covers the whole tree.
    ''' </summary>
    Public Sub createPalette(ByVal name As String, ByVal paletteID As Guid, ByVal trackingOnly As Boolean, ByVal restrictAttributes As AttributeList)
        SyncLock syncObject
            Dim newP As New palette(showManager)
            newP.Name = name
            newP.ID = paletteID
            createPaletteRecursive(name, showManager.groups, trackingOnly, newP, restrictAttributes)
            palettes.Add(newP)
        End SyncLock
    End Sub

    Public Sub updatePalette(ByVal pID As Guid, ByVal trackingOnly As Boolean, ByVal restrictAttributes As AttributeList)
        SyncLock syncObject
            For i As Integer = 0 To palettes.Count - 1
                If palettes(i).ID = pID Then
                    ' createPaletteRecursive only appends, so without this Clear every update
                    ' would duplicate items; the rebuilt items get fresh Guids, so earlier item
                    ' IDs stop resolving.
                    palettes(i).paletteItems.Clear()
                    createPaletteRecursive(palettes(i).Name, showManager.groups, trackingOnly, palettes(i), restrictAttributes)
                End If
            Next
        End SyncLock
    End Sub

    Public Function findPaletteByID(ByVal id As Guid) As palette
        SyncLock syncObject
            For i As Integer = 0 To palettes.Count - 1
                ' The caller receives a copy, so changing it does not touch the stored palette.
                If palettes(i).ID = id Then Return palettes(i).clone
            Next
        End SyncLock
        ' Nothing means no palette has this ID.
        Return Nothing
    End Function

    Public Sub deletePalette(ByVal palID As Guid)
        SyncLock syncObject
            For r = 0 To palettes.Count - 1
                If palettes(r).ID = palID Then
                    ' Exiting right after RemoveAt keeps the forward loop from reading shifted or
                    ' missing indices; leaving the SyncLock block this way still releases the
                    ' lock.
                    palettes.RemoveAt(r)
                    Exit Sub
                End If
            Next
        End SyncLock
    End Sub

    Public Sub clearPalettes()
        SyncLock syncObject
            palettes.Clear()
        End SyncLock
    End Sub

    Public Sub setPaletteName(ByVal id As Guid, ByVal name As String)
        SyncLock syncObject
            For p = 0 To palettes.Count - 1
                If palettes(p).ID = id Then
                    palettes(p).Name = name
                    Exit Sub
                End If
            Next
        End SyncLock
    End Sub

    Public Sub removePaletteItem(ByVal id As Guid, ByVal item As Guid)
        SyncLock syncObject
            For p = 0 To palettes.Count - 1
                If palettes(p).ID = id Then
                    palettes(p).removePaletteItem(item)
                    Exit Sub
                End If
            Next
        End SyncLock
    End Sub

    Public Sub addPalette(ByVal p As palette)
        SyncLock syncObject
            ' The object itself is stored, not a copy, so later changes the caller makes to it
            ' show up here.
            palettes.Add(p)
        End SyncLock
    End Sub

    Public Function getPalette(ByVal index As Integer) As palette
        SyncLock syncObject
            ' An index outside 0 to getPaletteCount - 1 makes the List indexer throw
            ' ArgumentOutOfRangeException.
            Return palettes(index).clone
        End SyncLock
    End Function

    Public Function getPalette(ByVal id As Guid) As palette
        SyncLock syncObject
            For p = 0 To palettes.Count - 1
                If palettes(p).ID = id Then Return palettes(p).clone
            Next
        End SyncLock
        Return Nothing
    End Function

    Public Function getPaletteItem(ByVal id As Guid) As paletteItem
        SyncLock syncObject
            For p As Integer = 0 To palettes.Count - 1
                For i As Integer = 0 To palettes(p).paletteItems.Count - 1
                    ' The copy keeps the item's ID, but its Parent is the stored palette rather
                    ' than a copy.
                    If palettes(p).paletteItems(i).ID = id Then Return palettes(p).paletteItems(i).clone(palettes(p))
                Next
            Next
        End SyncLock
        Return Nothing
    End Function

    Public Function getPaletteCount() As Integer
        SyncLock syncObject
            ' The result is assigned to the function name inside the lock and returned once the
            ' lock is released.
            getPaletteCount = palettes.Count
        End SyncLock
    End Function

    Public Sub removePalettesForGroup(ByVal id As Guid)
        SyncLock syncObject
            For Each p In palettes
                ' Walking backwards keeps RemoveAt from shifting unvisited items; with matches at
                ' 1 and 2 of four items, i=3 stays, 2 and 1 are removed, 0 stays.
                For i As Integer = p.paletteItems.Count - 1 To 0 Step -1
                    If p.paletteItems(i).GroupID = id Then p.paletteItems.RemoveAt(i)
                Next
            Next
        End SyncLock
    End Sub

    Public Sub CleanEmptyGroups()
        SyncLock syncObject
            For Each p In palettes
                For i As Integer = p.paletteItems.Count - 1 To 0 Step -1
                    ' An item is dropped once its group can no longer be found in the show's group
                    ' tree.
                    If showManager.groups.findByID(p.paletteItems(i).GroupID) Is Nothing Then
                        p.paletteItems.RemoveAt(i)
                    End If
                Next
            Next
        End SyncLock
    End Sub

    ''' <summary>
    ''' Recursively creates recorded attributes for the given palette
    ''' </summary>
    ''' <param name="name">Name of the palette</param>
    ''' <param name="g">The group to check</param>
    ''' <param name="trackingOnly">True records only tracking values, false records everything</param>
    ''' <param name="p">The palette</param>
    ''' <param name="restrictAttributes">A list of attributes to record, in this case, ONLY those tracking will be taken.</param>
    ''' <remarks></remarks>
    Private Sub createPaletteRecursive(ByVal name As String, ByVal g As Group, ByVal trackingOnly As Boolean, ByVal p As palette, ByVal restrictAttributes As AttributeList)
        ' Name is set again at every level of the descent, so the name passed in must be the
        ' palette's.
        p.Name = name
        Dim gID As Guid = g.getID()
        ' With trackingOnly False every attribute of this level is stored, then the descent into
        ' child groups runs.
        If trackingOnly Then
            'restrictAttributes is an attributeList that restricts what attributes are palettized
            'pan and tilt follow each other when the other one is allowed
            Dim groupAttributes As AttributeList = g.getOverrideData
            Dim examplePan As AttributeData = groupAttributes.getAttribute(AttributeRegistry.getIndex("Pan"))
            Dim exampleTilt As AttributeData = groupAttributes.getAttribute(AttributeRegistry.getIndex("Tilt"))
            ' Pan and tilt are paired: if only pan is tracked and the restriction allows tilt,
            ' tilt takes the group's current output value and becomes tracked, so both get
            ' recorded; the next check does the same the other way round.
            If examplePan.track And exampleTilt.track = False And restrictAttributes.getAttribute(AttributeRegistry.getIndex("Tilt")).track = True Then
                exampleTilt.setValue(g.getOutputValue(AttributeRegistry.getIndex("Tilt")), -1.0)
                exampleTilt.track = True
            End If
            If exampleTilt.track And examplePan.track = False And restrictAttributes.getAttribute(AttributeRegistry.getIndex("Pan")).track = True Then
                examplePan.setValue(g.getOutputValue(AttributeRegistry.getIndex("Pan")), -1.0)
                examplePan.track = True
            End If
            For i As Integer = 0 To groupAttributes.getAttributeCount - 1
                ' Both the group and restrictAttributes must track the type; with Pan and Color
                ' tracked on the group and only Pan allowed, just Pan is recorded, plus Tilt via
                ' the pairing above if allowed.
                If groupAttributes.getAttributeByIndex(i).track And restrictAttributes.getAttribute(groupAttributes.getAttributeByIndex(i).type).track Then
                    p.addItem(gID, name, groupAttributes.getAttributeByIndex(i).value, groupAttributes.getAttributeByIndex(i).type)
                End If
            Next
        Else
            ' restrictAttributes is ignored on this path; every override attribute is recorded.
            Dim allAttributes As AttributeList = g.getOverrideData
            For i As Integer = 0 To allAttributes.getAttributeCount - 1
                p.addItem(gID, name, allAttributes.getAttributeByIndex(i).value, allAttributes.getAttributeByIndex(i).type)
            Next
        End If
        'and apply to all children!
        For i As Integer = 0 To g.getChildCount - 1
            ' The descent is depth-first, so a parent's items come before its children's in
            ' paletteItems.
            createPaletteRecursive(name, g.getChild(i), trackingOnly, p, restrictAttributes)
        Next
    End Sub

    Public Sub recallPalette(ByVal id As Guid, ByVal g As List(Of Group))
        SyncLock syncObject
            For p = 0 To palettes.Count - 1
                If palettes(p).ID = id Then
                    ' A normal recall clears existing shadows first and fades only when the group
                    ' manager has crossfade turned on.
                    palettes(p).recallPalette(g, False, showManager.groupManager.crossfadeEnabled)
                    Exit Sub
                End If
            Next
        End SyncLock
    End Sub

    ''' <summary>
    ''' Recalls a palette as a shadow parent for a group
    ''' </summary>
    ''' <param name="p">Palette ID of the palette to recall</param>
    ''' <param name="g">Group ID of the group to recall the palette as a shadow for</param>
    ''' <remarks></remarks>
    Public Sub recallPaletteShadows(ByVal p As Guid, ByVal g As Guid)
        SyncLock syncObject
            For Each pal In palettes
                If p = pal.ID Then
                    Dim grouparray As New List(Of Group)
                    ' The single group is wrapped in a list because palette.recallPalette takes
                    ' one; passing shadow True skips clearing shadows and setting overrides.
                    grouparray.Add(showManager.groups.findByID(g))
                    pal.recallPalette(grouparray, True, False)
                    Exit Sub
                End If
            Next
        End SyncLock
    End Sub

    Public Function getPaletteName(ByVal paletteID As Guid) As String
        SyncLock syncObject
            For Each pal In palettes
                If pal.ID = paletteID Then
                    Return pal.Name
                End If
            Next
            ' An empty string is returned when no palette has this ID.
            Return ""
        End SyncLock
    End Function

    Public Function getPaletteGuid(ByVal paletteName As String) As Guid
        SyncLock syncObject
            For Each pal In palettes
                ' The match is case-sensitive and the first palette with the name wins, since
                ' names are not unique; Guid.Empty signals no match.
                If pal.Name.Equals(paletteName) Then
                    Return pal.ID
                End If
            Next
            Return Guid.Empty
        End SyncLock
    End Function

    Public Sub setPaletteValue(ByVal paletteID As Guid, ByVal valueID As Guid, ByVal value As Integer)
        SyncLock syncObject
            For i As Integer = 0 To palettes.Count - 1
                If palettes(i).ID = paletteID Then
                    ' There is no early exit, so every item with valueID in every palette carrying
                    ' paletteID is updated.
                    For j As Integer = 0 To palettes(i).paletteItems.Count - 1
                        If palettes(i).paletteItems(j).ID = valueID Then
                            palettes(i).paletteItems(j).value = value
                        End If
                    Next
                End If
            Next
        End SyncLock
    End Sub

End Class
