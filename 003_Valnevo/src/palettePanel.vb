''' <summary>
''' Shows palettes as buttons arranged in named groups, and switches to an edit mode that shows one
''' fader per tracked attribute of each fixture group. In normal mode, groupList owns the layout:
''' buildButtons flattens it into uiControls and the buttons list, button clicks recall a palette or
''' open the context menu, and mouse moves drag buttons between groups or reorder groups by their Y
''' position. Context-menu handlers act on contextPalette, which a right-click sets, and on
''' selectedGroup, then rebuild the buttons and save. In edit mode, groupViews drive hit testing and
''' drawing, and fader drags write values straight into the show's palette and set saveMe, which the
''' next mouse-up turns into one save and one updateCuePalettes event.
''' </summary>
Public Class palettePanel
    Inherits container


    Private WithEvents btnAddPalette As uiButton
    Private WithEvents btnAddGroup As uiButton
    Private spacing As Int32
    Private buttonWidth As Int32
    Private buttonHeight As Int32
    Private buttonSize As Size
    ''' <summary>
    ''' Edit-mode layout, one entry per fixture group. hitTest, handleEditTooltips, removeGroup and
    ''' removeAttribute all search it by point, so its bounds must match what drawGroup last
    ''' painted.
    ''' </summary>
    Private groupViews As List(Of groupView)
    Private Structure effectView
        Dim name As String
        Dim id As Guid
        Dim bounds As Rectangle
    End Structure
    Private Structure groupView
        Dim expanded As Boolean
        Dim Name As String
        Dim bounds As Rectangle
        Dim trackData As groupData
        Dim tracks As List(Of AttributeTrack)
    End Structure
    ''' <summary>
    ''' One fader row in edit mode: fadeBounds is the area that is both drawn and hit-tested, value
    ''' is the level the fader shows, and palette is the palette item that a drag writes to.
    ''' </summary>
    Private Structure AttributeTrack
        Dim bounds As Rectangle
        Dim name As String
        Dim value As Int32
        Dim fadeBounds As Rectangle
        Dim palette As paletteItem
        Dim paletteName As String
    End Structure
    Private iconRect As Rectangle
    ''' <summary>
    ''' Palette that the context-menu actions work on. A right-click on a palette button sets it, so
    ''' delete, rename and update handlers need that click to have happened first.
    ''' </summary>
    Private contextPalette As Guid
    Private context As ContextMenu
    Private cueChanged As Boolean
    Private displayCueData As Boolean
    Private groupContext As ContextMenu
    Private AttributeContext As ContextMenu
    ''' <summary>
    ''' Point that removeGroup and removeAttribute test against groupViews to choose what to remove.
    ''' </summary>
    Private ClickLoc As Point
    Private closeButton As Rectangle
    ''' <summary>
    ''' Pending-save flag that hitTest sets during fader drags. The next mouse-up clears it after
    ''' one save, so a long drag is not saved once per mouse move.
    ''' </summary>
    Private saveMe As Boolean
    Private paletteGroupcontext As ContextMenu
    Private showManager As showData
    Private bEditPalette As Boolean
    Private scrollOffset As Int32
    Private startOffset As Int32
    Private trackHeight As Int32
    Private drawMargin As Int32
    Private buttons As List(Of paletteButton)
    Private groupList As List(Of paletteGroup)
    Private selectedGroup As paletteGroup
    Private lastScroll As Int32
    ''' <summary>
    ''' Offset from the mouse to the origin of the dragged group or button. MouseMove adds it back
    ''' so the item keeps its grab point under the cursor.
    ''' </summary>
    Private dragOffset As Point

    Public Event updateCuePalettes(p As Guid)

    ''' <summary>
    ''' Each group appends its own pairs, so the output order follows groupList, and setState
    ''' depends on that order.
    ''' </summary>
    Public Overrides Function getState() As System.Collections.Generic.List(Of nameValuePair)
        Dim result As New List(Of nameValuePair)

        For Each g In groupList
            g.getState(result)
        Next

        Return result
    End Function
    ''' <summary>
    ''' Each "Palette" pair goes into the group created most recently, so a "Group" pair must come
    ''' before any "Palette" pair, or groupList(Count - 1) fails on an empty list. Palette IDs that
    ''' the show no longer holds are dropped without notice.
    ''' </summary>
    Public Overrides Sub setState(state As System.Collections.Generic.List(Of nameValuePair))
        groupList.Clear()
        selectedGroup = Nothing

        For Each p In state
            If p.name = "Group" Then
                Dim newGroup As New paletteGroup(p.value)
                groupList.Add(newGroup)
            ElseIf p.name = "Palette" Then
                Dim newButton As New paletteButton(groupList(groupList.Count - 1))
                Dim selPalette As palette = showManager.palettes.findPaletteByID(Guid.Parse(p.value))
                If Not IsNothing(selPalette) Then
                    newButton.pPalette = Guid.Parse(p.value)
                    groupList(groupList.Count - 1).palettes.Add(newButton)
                End If
            End If
        Next

        buildButtons()
    End Sub
    ''' <summary>
    ''' After the delete, removes the palette's button from every group that holds it.
    ''' </summary>
    Private Sub deletePalette(sender As Object, e As System.EventArgs)
        If MsgBox("Are you sure you want to delete this palette?", MsgBoxStyle.YesNoCancel) = MsgBoxResult.Yes Then
            showManager.palettes.deletePalette(contextPalette)
            For Each g In groupList
                For Each p In g.palettes
                    If p.pPalette = contextPalette Then
                        ' Removing an item while a For Each runs over that list would break the
                        ' enumeration, so the loop stops right after the Remove. Only the inner
                        ' loop exits, and the search goes on through the remaining groups.
                        g.palettes.Remove(p)
                        Exit For
                    End If
                Next
            Next
            buttons.Clear()
            buildButtons()
            showManager.files.save(True, True, False, True, True, "Palette Deleted")
            Me.Invalidate()
        End If
    End Sub
    ''' <summary>
    ''' Needs selectedGroup to be set. It deletes every palette in the group from the show data,
    ''' then drops the group from the layout.
    ''' </summary>
    Private Sub deletePaletteGroup(sender As Object, e As System.EventArgs)
        If MsgBox("Are you sure you want to delete this group? This will delete all palettes in this ", MsgBoxStyle.YesNoCancel) = MsgBoxResult.Yes Then
            For Each p In selectedGroup.palettes
                showManager.palettes.deletePalette(p.pPalette)
            Next
            groupList.Remove(selectedGroup)
            selectedGroup = Nothing
            buttons.Clear()
            buildButtons()
            showManager.files.save(True, True, False, True, True, "Palette Deleted")
            Me.Invalidate()
        End If
    End Sub
    Private Sub modifyPalette(sender As Object, e As System.EventArgs)
        ' buildButtons does nothing while this flag is set, so clearing uiControls here hides the
        ' palette buttons until the close button ends edit mode.
        bEditPalette = True
        uiControls.Clear()
        Me.Invalidate()
    End Sub
    Public Sub updateEntirePalette(sender As Object, e As System.EventArgs)
        ' Starts from the attributes that any fixture group tracks. Pan and Tilt are then coupled:
        ' if either is tracked, both are, so a position palette always stores both axes.
        Dim attrList As New AttributeList(showManager.groups.getTypeList)
        showManager.groups.getAllTrackedAttributes(attrList)
        If attrList.getAttribute(AttributeRegistry.getIndex("Pan")).track Then
            attrList.getAttribute(AttributeRegistry.getIndex("Tilt")).track = True
        ElseIf attrList.getAttribute(AttributeRegistry.getIndex("Tilt")).track Then
            attrList.getAttribute(AttributeRegistry.getIndex("Pan")).track = True
        End If
        Dim Dialog As New attributeDialog(attrList)
        If Dialog.ShowDialog() = DialogResult.OK Then
            showManager.palettes.updatePalette(contextPalette, True, Dialog.Attributes)
            buildButtons()
        End If
        ' The save runs even when the dialog was cancelled. The event is raised only if the
        ' palette still exists and holds at least one item.
        saveData("Palette Updated", fileIO.saveType.palette)
        Dim t = showManager.palettes.getPalette(contextPalette)
        If Not IsNothing(t) Then
            If t.paletteItems.Count > 0 Then RaiseEvent updateCuePalettes(t.ID)
        End If
    End Sub
    Private Sub renamePalette(sender As Object, e As System.EventArgs)
        Dim newName As New textDialog(showManager.palettes.getPalette(contextPalette).Name)
        If newName.ShowDialog = DialogResult.OK Then
            showManager.palettes.setPaletteName(contextPalette, newName.Value)
            buttons.Clear()
            buildButtons()
            saveData("Palette Renamed", fileIO.saveType.palette)
            Me.Invalidate()
        End If
    End Sub
    Private Sub renamePaletteGroup(sender As Object, e As System.EventArgs)
        Dim newName As New textDialog(selectedGroup.name)
        If newName.ShowDialog = DialogResult.OK Then
            selectedGroup.name = newName.Value
            saveData("Palette Group Renamed", fileIO.saveType.ui)
            Me.Invalidate()
        End If
    End Sub
    ''' <summary>
    ''' Creates the palette in the show data first, then adds a button for it to the selected group,
    ''' or to the first group.
    ''' </summary>
    Private Sub addPalette(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles btnAddPalette.MouseUp
        Dim newName As New textDialog("", "Enter palette name:")
        If newName.ShowDialog = DialogResult.OK Then
            Dim attrList As New AttributeList(showManager.groups.getTypeList)
            showManager.groups.getAllTrackedAttributes(attrList)
            If attrList.getAttribute(AttributeRegistry.getIndex("Pan")).track Then
                attrList.getAttribute(AttributeRegistry.getIndex("Tilt")).track = True
            ElseIf attrList.getAttribute(AttributeRegistry.getIndex("Tilt")).track Then
                attrList.getAttribute(AttributeRegistry.getIndex("Pan")).track = True
            End If
            Dim Dialog As New attributeDialog(attrList)
            If Dialog.ShowDialog() = DialogResult.OK Then
                showManager.palettes.createPalette(newName.Value, Guid.NewGuid, True, Dialog.Attributes)
                ' Falls back to the first group, adding one first if groupList is empty.
                If IsNothing(selectedGroup) Then
                    If groupList.Count = 0 Then groupList.Add(New paletteGroup("Palettes"))
                    selectedGroup = groupList(0)
                End If
                Dim newButton As New paletteButton(selectedGroup)
                ' Reads the new palette back by the last index, so this step relies on
                ' createPalette adding to the end of the palette list.
                newButton.pPalette = showManager.palettes.getPalette(showManager.palettes.getPaletteCount - 1).ID
                selectedGroup.palettes.Add(newButton)
                buildButtons()
                showManager.files.save(False, False, False, True, True, "Palette Created")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Removes from the context palette every item in the fixture group under ClickLoc, and raises
    ''' one update event per track. Only the first matching group is handled, and the save runs even
    ''' if no group was hit.
    ''' </summary>
    Private Sub removeGroup(sender As Object, e As System.EventArgs)
        For Each g In groupViews
            If g.bounds.Contains(ClickLoc) Then
                For Each p In g.tracks
                    showManager.palettes.removePaletteItem(contextPalette, p.palette.ID)
                    RaiseEvent updateCuePalettes(p.palette.Parent.ID)
                Next
                Call buildGroups()
                Exit For
            End If
        Next
        showManager.files.save(True, False, False, True, False, "Palette Group Removed")
        Me.Invalidate()
    End Sub
    ''' <summary>
    ''' Same search as removeGroup, but removes only the single track whose bounds contain ClickLoc.
    ''' </summary>
    Private Sub removeAttribute(sender As Object, e As System.EventArgs)
        For Each g In groupViews
            If g.bounds.Contains(ClickLoc) Then
                For Each p In g.tracks
                    If p.bounds.Contains(ClickLoc) Then
                        showManager.palettes.removePaletteItem(contextPalette, p.palette.ID)
                        Call buildGroups()
                        RaiseEvent updateCuePalettes(p.palette.Parent.ID)
                        Exit For
                    End If
                Next
                Exit For
            End If
        Next
        showManager.files.save(True, False, False, True, False, "Palette Attribute Removed")
        Me.Invalidate()
    End Sub
    ''' <summary>
    ''' In edit mode, flushes the pending fader changes as one event and one save, then checks the
    ''' close button. Outside edit mode, ends any group drag and saves the layout if a group
    ''' actually moved.
    ''' </summary>
    Private Sub palettePanel_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseUp
        If bEditPalette Then
            If saveMe Then RaiseEvent updateCuePalettes(updatePalette)
            If saveMe = True Then
                showManager.files.save(True, False, False, True, False, "Palette Modified")
                saveMe = False
            End If
            If closeButton.Contains(e.Location) Then
                bEditPalette = False
                ' Leaving edit mode turns off the scroll bar and rewinds it to 0 before the
                ' palette buttons are rebuilt.
                Me.vScrollBar.enabled = False
                vScrollBar.scrollPos = 0
                Call buildButtons()
                Me.Invalidate()
            End If
        Else
            For Each g In groupList
                If g.dragging Then
                    showManager.files.saveInterface("Palette Group Moved", False)
                End If
                g.startDrag = False
                g.dragging = False
            Next
        End If
        Me.Invalidate()
    End Sub
    ''' <summary>
    ''' The close-button tooltip may be set first and then replaced when the point also lies on a
    ''' fader. The first fader hit ends the search.
    ''' </summary>
    Private Sub handleEditTooltips(pt As Point)
        If closeButton.Contains(pt) Then
            Call setToolTip("Return to palette selection.", pt, False)
        End If
        For Each g In groupViews
            If g.bounds.Contains(pt) Then
                For Each a In g.tracks
                    If a.fadeBounds.Contains(pt) Then
                        Call setToolTip("Adjust " + a.name + " for this group, in this palette.", pt, False)
                        Exit Sub
                    End If
                Next
            End If
        Next
    End Sub
    Private Sub palettePanel_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseMove
        If bEditPalette Then
            handleEditTooltips(e.Location)
            ' With the left button held, each move sets the fader under the cursor, so dragging
            ' across a fader sweeps its value. Moves are ignored while the scroll bar itself is
            ' being dragged.
            If e.Button = Windows.Forms.MouseButtons.Left Then
                If Not vScrollBar.dragging Then
                    If hitTest(e.Location) Then
                        cueChanged = True
                        Me.Invalidate()
                    End If
                End If
                Exit Sub
            End If
        Else
            Dim pButton As paletteButton = Nothing
            Dim pGroup As paletteGroup = Nothing
            For Each g In groupList
                If g.startDrag Then
                    ' A drag starts only after the item's top would move more than 10 pixels from
                    ' where it is. Example: bounds.Y 100 with dragOffset.Y -20; the mouse at Y 132
                    ' gives |100 - 132 + 20| = 12, so dragging begins and the new Y is 112.
                    If Math.Abs(g.bounds.Y - e.Location.Y - dragOffset.Y) > 10 Then
                        g.dragging = True
                    End If
                    If g.dragging Then
                        pGroup = g
                        g.bounds.Y = e.Y + dragOffset.Y
                    End If
                    ' Only the first group that is in a drag state is handled. Its palettes are
                    ' not checked for a button drag.
                    Exit For
                Else
                    For Each p In g.palettes
                        If p.startDrag Then
                            If Math.Abs(p.button.Bounds.X - e.Location.X - dragOffset.X) > 10 Or _
                                Math.Abs(p.button.Bounds.Y - e.Location.Y - dragOffset.Y) > 10 Then
                                p.dragging = True
                            End If
                            If p.dragging Then
                                pButton = p
                                p.button.X = e.X + dragOffset.X
                                p.button.Y = e.Y + dragOffset.Y
                            End If
                            ' Leaves only the loop over this group's palettes, so later groups are
                            ' still scanned, and the last dragging button found wins.
                            Exit For
                        End If
                    Next
                End If
            Next
            ' Reordering is skipped while the mouse is over the scroll bar.
            If Not vScrollBar.bounds.Contains(e.Location) Then
                If Not IsNothing(pButton) Then
                    For Each g In groupList
                        Dim test = g.hitTest(e.Location)
                        If test.isHit Then
                            ' Dropping onto another button puts the dragged button at that
                            ' button's index in that button's group. Dropping onto an empty part
                            ' of a different group appends it there.
                            If Not IsNothing(test.hitButton) Then
                                With test.hitButton
                                    For i = 0 To .parent.palettes.Count - 1
                                        If .parent.palettes(i) Is test.hitButton Then
                                            pButton.parent.palettes.Remove(pButton)
                                            .parent.palettes.Insert(i, pButton)
                                            pButton.parent = .parent
                                            Exit For
                                        End If
                                    Next
                                End With
                            Else
                                If Not pButton.parent Is g Then
                                    pButton.parent.palettes.Remove(pButton)
                                    g.palettes.Add(pButton)
                                    pButton.parent = g
                                End If
                            End If
                        End If
                        Me.Invalidate()
                    Next
                End If
                ' While a group is being dragged, groupList is re-sorted by its live Y, so the
                ' saved order follows the drag.
                If Not IsNothing(pGroup) Then
                    Call sortList(groupList)
                End If

            End If
        End If
    End Sub
    ''' <summary>
    ''' Orders groups top to bottom by bounds.Y. List.Sort is not stable, so the order of groups
    ''' with equal Y is not guaranteed.
    ''' </summary>
    Private Sub sortList(ByVal sortList As List(Of paletteGroup))
        sortList.Sort(Function(elementA As paletteGroup, _
            ByVal elementB As paletteGroup)
                            Return elementA.bounds.Y.CompareTo(elementB.bounds.Y)
                        End Function)
        Dim strings As List(Of String) = New List(Of String)()
        For i = 0 To sortList.Count - 1
            strings.Add(sortList(i).name)
        Next
    End Sub
    Private Sub drawDraggingGroup(gr As Graphics)
        For Each g In groupList
            If g.dragging Then
                ' Number of columns that fit across the panel, at least 1. Example: Width 300,
                ' spacing 5, buttonWidth 90 gives floor(290 / 95) = 3.
                Dim columns As Int32 = Math.Max(1, Math.Floor((Width - spacing * 2) / (buttonWidth + spacing)))
                Dim rows As Int32 = Math.Ceiling(g.palettes.Count / columns)
                Dim groupRect As New Rectangle(g.bounds.X, g.bounds.Y + 14, g.bounds.Width, g.bounds.Height - 14)
                Using groupPen As New Pen(uiElements.ControlSelect, 3)
                    uiElements.addRoundedRectangle(groupRect, gr, uiElements.PanelDim, groupPen, "", Nothing)
                    gr.DrawString(g.name, uiElements.standardFont, uiElements.LightText, g.bounds.Location)
                End Using
                ' Leftover width, split between both sides to center the grid. Example:
                ' bounds.Width 300 with 3 columns leaves 300 - 290 = 10, so xOffset is 5.
                ' Assigning the halved value to an Int32 rounds halves to even.
                Dim xOffset As Int32 = g.bounds.Width - (columns * (buttonWidth + spacing) + spacing)
                xOffset = xOffset * 0.5
                For i = 0 To g.palettes.Count - 1
                    ' The button under the mouse keeps its drag position; every other button is
                    ' placed in the grid below the 14-pixel name header.
                    If Not g.palettes(i).dragging Then
                        Dim col As Int32 = i Mod columns
                        Dim row As Int32 = Math.Floor(i / columns)
                        g.palettes(i).button.X = col * (buttonWidth + spacing) + g.bounds.X + spacing + xOffset
                        g.palettes(i).button.Y = row * (buttonHeight + spacing) + (g.bounds.Y + 14) + spacing
                        g.palettes(i).button.Width = buttonWidth
                        g.palettes(i).button.Height = buttonHeight
                        g.palettes(i).button.draw(gr)
                    End If
                Next
            End If
        Next
    End Sub
    Private Sub drawGroup(g As groupView, gr As Graphics)
        Dim sf As StringFormat
        ' The background extends 4 pixels past the group's bounds on every side, so the hit area
        ' stays inside the visible panel.
        Dim groupRect As New Rectangle(g.bounds.X - 4, g.bounds.Y - 4, g.bounds.Width + 8, g.bounds.Height + 8)
        uiElements.addRoundedRectangle(groupRect, gr, uiElements.PanelMid, Pens.Transparent, "", Nothing)
        Using nameFont As New Font("Arial", 9, FontStyle.Bold)
            gr.DrawString(g.Name, nameFont, uiElements.LightText, g.bounds.X + 2, g.bounds.Y + 2)
        End Using
        ' Faders are drawn only for expanded groups; a collapsed group shows just its name.
        If g.expanded Then
            sf = New StringFormat
            sf.Alignment = StringAlignment.Center
            sf.LineAlignment = StringAlignment.Center
            For i = 0 To g.tracks.Count - 1
                uiElements.addFader(g.tracks(i).name, g.tracks(i).fadeBounds, uiElements.PanelDim, g.tracks(i).value, gr, uiElements.ValueMode.Value_None)
            Next
            sf.Dispose()
        End If
    End Sub
    ''' <summary>
    ''' Maps the 16-bit level range to a fraction: 0 gives 0.0, 65535 gives 1.0, and 32768 gives
    ''' about 0.5.
    ''' </summary>
    Private Function intToPercent(value As Int32) As Double
        Return value / 65535
    End Function
    ''' <summary>
    ''' Returns the first item of the context palette whose attribute type and fixture group both
    ''' match, or Nothing if none does.
    ''' </summary>
    Private Function getPaletteItemByAttribute(attr As Int32, grp As Guid) As paletteItem
        Dim p As palette = showManager.palettes.getPalette(contextPalette)
        For Each item In p.paletteItems
            If item.Type = attr And item.GroupID = grp Then
                Return item
            End If
        Next
        Return Nothing
    End Function
    ''' <summary>
    ''' Sets the attribute's value and marks it as tracked, so the change is carried into anything
    ''' built from this groupData.
    ''' </summary>
    Private Function setValueByAttribute(g As groupData, t As Int32, val As Int32, id As Guid) As groupData
        g.attributes.getAttribute(t).setValue(val, 0)
        g.attributes.getAttribute(t).track = True
        Return g
    End Function

    ''' <summary>
    ''' Palette last changed by a fader drag. The next mouse-up sends it in updateCuePalettes.
    ''' </summary>
    Private updatePalette As Guid
    Private Function hitTest(pt As Point) As Boolean
        Dim result As Boolean
        For Each a In groupViews
            If a.bounds.Contains(pt) Then
                ' Any point inside a group marks the panel for saving, even when it misses every
                ' fader.
                saveMe = True
                For Each f In a.tracks
                    If f.fadeBounds.Contains(pt) Then
                        ' The position is rounded to hundredths before scaling, so faders move in
                        ' 101 steps. Example: fadeBounds X 10 and Width 101 with pt.X 60 gives 50
                        ' / 100 = 0.50, and 32767.5 rounds to even, giving 32768. The rightmost
                        ' pixel gives exactly 65535.
                        Dim val As Int32 = Math.Round(Math.Round((pt.X - f.fadeBounds.X) / (f.fadeBounds.Width - 1), 2) * 65535)
                        showManager.palettes.setPaletteValue(f.palette.Parent.ID, f.palette.ID, val)
                        updatePalette = f.palette.Parent.ID
                        saveMe = True
                        result = True
                        Exit For
                    End If
                Next
                If result Then Exit For
            End If
        Next
        ' After a value change, the views are rebuilt with buildGroups so the faders show the
        ' stored value.
        If result Then
            Call buildGroups()
            Me.Invalidate()
        End If
        Return result
    End Function
    Private indent As Int32
    Private labelWidth As Int32
    ''' <summary>
    ''' Outside edit mode, rebuilds uiControls from scratch: the two fixed buttons first, then one
    ''' uiButton per palette in group order. It also refills the flat buttons list. Errors are
    ''' logged, not thrown, so the panel may end up with only some buttons.
    ''' </summary>
    Public Sub buildButtons()
        If bEditPalette = False Then

            uiControls.Clear()
            uiControls.Add(btnAddPalette)
            uiControls.Add(btnAddGroup)
            buttons.Clear()
            Try
                For Each g In groupList
                    For Each p In g.palettes
                        Dim newButton As New uiButton(Me)

                        ' The caption comes from the show data, so a rename shows up after a
                        ' rebuild.
                        newButton.Name = showManager.palettes.getPaletteName(p.pPalette)
                        uiControls.Add(newButton)
                        newButton.tooltip = "Recall " + newButton.Name + " palette for selected fixtures."

                        AddHandler newButton.MouseClick, AddressOf paletteButton_MouseUp
                        AddHandler newButton.MouseDown, AddressOf paletteButton_MouseDown
                        p.button = newButton
                        buttons.Add(p)
                    Next
                Next
                Me.Invalidate()
            Catch ex As Exception
                log.logError(ex.Message, ex.StackTrace)
            End Try
        End If
    End Sub
    ''' <summary>
    ''' A button that was dragged does not recall its palette or open the menu. Left-click recalls
    ''' the palette onto the selected fixture groups; right-click opens the context menu and records
    ''' which palette it acts on.
    ''' </summary>
    Private Sub paletteButton_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        For Each g In groupList
            For Each p In g.palettes
                If p.button Is sender Then
                    If p.dragging = False Then
                        If e.Button = Windows.Forms.MouseButtons.Left Then
                            showManager.palettes.recallPalette(p.pPalette, showManager.selectedGroups)
                        ElseIf e.Button = Windows.Forms.MouseButtons.Right Then
                            Me.ContextMenu = context
                            Me.ContextMenu.Show(Me, e.Location)
                            contextPalette = p.pPalette
                        End If
                    End If
                End If
                ' Drag flags are reset on every palette button, not only the sender, so no drag
                ' state outlives a mouse release.
                If p.dragging Then showManager.files.saveInterface("Palettes Rearranged", False)
                p.dragging = False
                p.startDrag = False
            Next
        Next
    End Sub
    ''' <summary>
    ''' Rebuilds the button set because the layout depends on the panel width.
    ''' </summary>
    Private Sub palettePanel_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize
        buildButtons()
    End Sub

    Private Sub btnAddGroup_MouseClick(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles btnAddGroup.MouseClick
        Dim newName As New textDialog("", "Enter group name:")
        If newName.ShowDialog = DialogResult.OK Then
            Dim g As New paletteGroup(newName.Value)
            ' The new group goes just before the selected group, or at the end when none is
            ' selected. Buttons are not rebuilt, because a new group has no palettes.
            If Not IsNothing(selectedGroup) Then
                groupList.Insert(groupList.IndexOf(selectedGroup), g)
            Else
                groupList.Add(g)
            End If
            showManager.files.saveInterface("Group Added", False)
        End If
    End Sub
    ''' <summary>
    ''' Resets the layout to one empty "Palettes" group and selects it, so addPalette has a target.
    ''' This method changes only the grouping; it does not delete anything from the show's palette
    ''' list.
    ''' </summary>
    Public Sub clearPalettes()
        groupList.Clear()
        Dim g As New paletteGroup("Palettes")
        selectedGroup = g
        groupList.Add(g)
        Call buildButtons()
        saveData("Palette Cleared", fileIO.saveType.ui)
    End Sub

End Class
