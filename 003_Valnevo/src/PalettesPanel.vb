''' <summary>
''' Shows the show's palettes as clickable buttons arranged in named groups that the user orders,
''' and switches to an edit view where one palette's values for each fixture group appear as faders.
''' In the button view, buildButtons turns groupList into ButtonControls, and each paint lays them
''' out in rows through drawPalettes. Mouse handlers let buttons and whole groups be dragged to
''' reorder them, and getState/setState persist that arrangement as "Group" and "Palette" name-value
''' pairs. Choosing Modify from a button's menu sets bEditPalette; each paint then rebuilds
''' groupViews from contextPalette through buildGroups, and hitTest writes fader drags back to the
''' palette store. contextPalette, selectedGroup and ClickLoc carry the target of a context-menu
''' action from the mouse handler that opened the menu to the item's handler, and updateCuePalettes
''' is raised after palette values change.
''' </summary>
Public Class PalettesPanel
#Region "   Declarations"
    Private WithEvents btnAddPalette As ButtonControl
    Private WithEvents btnAddGroup As ButtonControl
    Dim spacing As Integer = 5
    Dim buttonWidth As Integer = 80
    Dim buttonHeight As Integer = 25
    Dim buttonSize As Size = New Size(80, 25)
    Private showManager As ShowData
    Dim context As New ContextMenu
    Dim paletteGroupcontext As New ContextMenu
    ''' <summary>
    ''' Selects between the button view (False) and the fader edit view (True); the mouse, paint and
    ''' build methods all branch on it.
    ''' </summary>
    Dim bEditPalette As Boolean
    Dim scrollOffset As Integer
    Dim startOffset As Integer
    Private trackHeight As Integer = 20
    Private indent As Integer = 15
    Private labelWidth As Integer = 100
    Private drawMargin As Integer = 5
    ''' <summary>
    ''' Fader layout for the edit view, rebuilt from contextPalette on every edit-mode paint; hit
    ''' tests and the attribute/group menus read whatever the latest build left here.
    ''' </summary>
    Dim groupViews As New List(Of groupView)
    Dim iconRect As Rectangle = New Rectangle(0, 0, 30, 30)
    ''' <summary>
    ''' ID of the palette whose button was last right-clicked; all four palette menu items and the
    ''' whole edit view act on this palette.
    ''' </summary>
    Dim contextPalette As Guid
    Dim cueChanged As Boolean
    Dim displayCueData As Boolean
    ''' <summary>
    ''' Raised with a palette ID after that palette's values or items change, so listeners can
    ''' refresh whatever uses it.
    ''' </summary>
    Public Event updateCuePalettes(ByVal p As Guid)
    ''' <summary>
    ''' One fixture group's block in the edit view; bounds spans the header row and all of its fader
    ''' rows.
    ''' </summary>
    Private Structure groupView
        Dim expanded As Boolean
        Dim Name As String
        Dim bounds As Rectangle
        Dim trackData As GroupData
        Dim tracks As List(Of AttributeTrack)
    End Structure
    ''' <summary>
    ''' One fader row: bounds is the full row, fadeBounds is the inset area that takes clicks, and
    ''' palette is the item the fader reads and writes.
    ''' </summary>
    Private Structure AttributeTrack
        Dim bounds As Rectangle
        Dim name As String
        Dim value As Integer
        Dim fadeBounds As Rectangle
        Dim palette As paletteItem
        Dim paletteName As String
    End Structure
    Private Structure effectView
        Dim name As String
        Dim id As Guid
        Dim bounds As Rectangle
    End Structure
    Private groupContext As New ContextMenu
    Private AttributeContext As New ContextMenu
    ''' <summary>
    ''' Location of the last edit-mode right-click; menu item handlers receive no mouse position, so
    ''' removeGroup and removeAttribute use this to find their target.
    ''' </summary>
    Private ClickLoc As Point
    ''' <summary>
    ''' Recomputed on every edit-mode paint; MouseUp and the tooltip code test against the last
    ''' painted position.
    ''' </summary>
    Private closeButton As Rectangle
    ''' <summary>
    ''' Set while a fader is being dragged and consumed on MouseUp, so a whole drag produces a
    ''' single save.
    ''' </summary>
    Private saveMe As Boolean
    Private buttons As New List(Of paletteButton)
    ''' <summary>
    ''' Display order of the groups, and also the order that getState saves.
    ''' </summary>
    Private groupList As New List(Of paletteGroup)
    ''' <summary>
    ''' Group whose header was last clicked; it receives new palettes, is the target of group
    ''' rename/delete, and marks where Add Group inserts.
    ''' </summary>
    Private selectedGroup As paletteGroup
    ''' <summary>
    ''' Root binding path; each palette button's path is extended with its group name, then its
    ''' palette name.
    ''' </summary>
    Private bindingPath As New BindingPath("Palettes Panel")
#End Region


#Region "   UI Handlers"

    Sub New(ByVal sm As ShowData)
        MyBase.New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()
        ContainerType = PanelTypes.Palette
        SetStyle(ControlStyles.ResizeRedraw, True)
        SetStyle(ControlStyles.DoubleBuffer, True)
        SetStyle(ControlStyles.AllPaintingInWmPaint, True)
        showManager = sm
        btnAddPalette = New ButtonControl(Me, bindingPath.append("Add Palette"))
        btnAddPalette.Name = "Add Palette"
        btnAddPalette.tooltip = "Add new palette."
        btnAddGroup = New ButtonControl(Me, bindingPath.append("Add Group"))
        btnAddGroup.Name = "Add Group"
        btnAddGroup.tooltip = "Add new palette group."
        buildButtons()
        ' Menu items are wired by index, so each AddHandler index must match the order of the Add
        ' calls above it.
        context.MenuItems.Add("Delete Palette")
        AddHandler context.MenuItems(0).Click, AddressOf deletePalette
        context.MenuItems.Add("Modify Palette")
        AddHandler context.MenuItems(1).Click, AddressOf modifyPalette
        context.MenuItems.Add("Update Palette")
        AddHandler context.MenuItems(2).Click, AddressOf updateEntirePalette
        context.MenuItems.Add("Rename Palette")
        AddHandler context.MenuItems(3).Click, AddressOf renamePalette
        groupContext.MenuItems.Add("Remove Group")
        AddHandler groupContext.MenuItems(0).Click, AddressOf removeGroup
        AttributeContext.MenuItems.Add("Remove Attribute")
        AddHandler AttributeContext.MenuItems(0).Click, AddressOf removeAttribute
        ignoreAutoRedraw = True
        paletteGroupcontext.MenuItems.Add("Delete Group")
        AddHandler paletteGroupcontext.MenuItems(0).Click, AddressOf deletePaletteGroup
        paletteGroupcontext.MenuItems.Add("Rename Group")
        AddHandler paletteGroupcontext.MenuItems(1).Click, AddressOf renamePaletteGroup

        ' Default layout: a single "Palettes" group holding every stored palette in store order.
        ' setState replaces it when a saved layout exists. buildButtons already ran above with an
        ' empty list, so the palette buttons appear on the next buildButtons call, such as from
        ' Resize or setState.
        Dim newGroupFromOldPalletes As New paletteGroup("Palettes")
        For i = 0 To showManager.palettes.getPaletteCount - 1
            Dim paletteButton As paletteButton = New paletteButton(newGroupFromOldPalletes)
            paletteButton.pPalette = showManager.palettes.getPalette(i).ID
            newGroupFromOldPalletes.palettes.Add(paletteButton)
        Next
        groupList.add(newGroupFromOldPalletes)
    End Sub

    ''' <summary>
    ''' Each group appends its own pairs to l in groupList order; setState reads them back expecting
    ''' each "Group" pair ahead of the "Palette" pairs that belong to it.
    ''' </summary>
    Public Overrides Function getState() As List(Of nameValuePair)
        Dim l As New List(Of nameValuePair)
        For Each group As paletteGroup In groupList
            group.getState(l)
        Next
        Return l
    End Function

    Public Overrides Sub setState(state As List(Of nameValuePair))
        ' Restoring replaces the whole layout, and the old selection would point at a group that
        ' no longer exists.
        groupList.Clear()
        selectedGroup = Nothing
        For Each nv As nameValuePair In state
            If nv.name = "Group" Then
                Dim newGroup As New paletteGroup(nv.value)
                groupList.Add(newGroup)
            ElseIf nv.name = "Palette" Then
                ' A "Palette" pair always goes into the group most recently created from a "Group"
                ' pair.
                Dim newPaletteButton As New paletteButton(groupList(groupList.Count - 1))
                ' Saved IDs with no matching palette in the store are skipped, so a layout never
                ' shows buttons for deleted palettes.
                If Not IsNothing(showManager.palettes.findPaletteByID(Guid.Parse(nv.value))) Then
                    newPaletteButton.pPalette = Guid.Parse(nv.value)
                    groupList(groupList.Count - 1).palettes.Add(newPaletteButton)
                End If
            End If
        Next
        buildButtons()
    End Sub

    Private Sub deletePalette(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Only Yes proceeds; both No and Cancel leave everything unchanged.
        If MsgBox("Are you sure you want to delete this palette?", MsgBoxStyle.YesNoCancel) = MsgBoxResult.Yes Then
            showManager.palettes.deletePalette(contextPalette)
            ' Removes the button from whichever group holds it. The Exit For is needed because
            ' enumeration cannot continue over a list that was just modified.
            For Each group As paletteGroup In groupList
                For Each b As paletteButton In group.palettes
                    If b.pPalette = contextPalette Then
                        group.palettes.Remove(b)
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

    Private Sub deletePaletteGroup(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Relies on selectedGroup having been set by the right-click on the group header that
        ' opened this menu.
        If MsgBox("Are you sure you want to delete this group? This will delete all palettes in this ", MsgBoxStyle.YesNoCancel) = MsgBoxResult.Yes Then
            ' Deletes every palette in the group from the store, not just the group's layout
            ' entry.
            For Each button As paletteButton In selectedGroup.palettes
                showManager.palettes.deletePalette(button.pPalette)

            Next
            groupList.Remove(selectedGroup)
            selectedGroup = Nothing
            buttons.Clear()
            buildButtons()
            showManager.files.save(True, True, False, True, True, "Palette Deleted")
            Me.Invalidate()
        End If
    End Sub

    Private Sub modifyPalette(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Enters edit mode. Clearing uiControls removes the palette buttons from drawing and
        ' hit-testing, and buildButtons does nothing while bEditPalette is True, so they come back
        ' only when Close in MouseUp ends edit mode.
        bEditPalette = True
        uiControls.Clear()
        Invalidate()
    End Sub

    Public Sub updateEntirePalette(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Starts from every attribute type; getAllTrackedAttributes then marks the ones tracked by
        ' the show's groups, which is the set the dialog offers.
        Dim listOfGroupAttributes As New AttributeList(showManager.groups.getTypeList)
        'Populate the list with the universe of attributes
        showManager.groups.getAllTrackedAttributes(listOfGroupAttributes)

        ' Pan and Tilt are always offered as a pair: if either one is tracked, the other is
        ' switched on too.
        If listOfGroupAttributes.getAttribute(AttributeRegistry.getIndex("Pan")).track Then
            listOfGroupAttributes.getAttribute(AttributeRegistry.getIndex("Tilt")).track = True
        ElseIf listOfGroupAttributes.getAttribute(AttributeRegistry.getIndex("Tilt")).track Then
            listOfGroupAttributes.getAttribute(AttributeRegistry.getIndex("Pan")).track = True

        End If

        Dim ad As AttributeDialog = New AttributeDialog(listOfGroupAttributes)
        If ad.ShowDialog() = Windows.Forms.DialogResult.OK Then
            showManager.palettes.updatePalette(contextPalette, True, ad.Attributes)
            buildButtons()
        End If
        ' The save and the event check below run whether or not the dialog was confirmed.
        saveData("Palette Updated", FileIO.saveType.palette)

        Dim p As palette = showManager.palettes.getPalette(contextPalette)
        ' The event is raised only when the palette still exists and holds at least one item.
        If Not IsNothing(p) AndAlso p.paletteItems.Count > 0 Then
            RaiseEvent updateCuePalettes(p.ID)

        End If
    End Sub

    Private Sub renamePalette(ByVal sender As Object, ByVal e As System.EventArgs)
        'Using Dialog to rename
        Dim dlg As TextDialog = New TextDialog(showManager.palettes.getPalette(contextPalette).Name)
        If dlg.ShowDialog() = Windows.Forms.DialogResult.OK Then
            ' Buttons are rebuilt because each button's caption and binding path come from the
            ' palette name.
            showManager.palettes.setPaletteName(contextPalette, dlg.Value)
            buttons.Clear()
            buildButtons()
            saveData("Palette Renamed", FileIO.saveType.palette)
            Invalidate()
        End If

    End Sub

    Private Sub renamePaletteGroup(ByVal sender As Object, ByVal e As System.EventArgs)
        'Using Dialog to rename
        Dim dlg As TextDialog = New TextDialog(selectedGroup.name)
        If dlg.ShowDialog() = Windows.Forms.DialogResult.OK Then
            ' Only the group name changes; buttons keep binding paths built from the old name
            ' until the next buildButtons. The save is UI data because groups live in this panel's
            ' state.
            selectedGroup.name = dlg.Value
            saveData("Palette Group Renamed", FileIO.saveType.ui)
            Invalidate()
        End If

    End Sub


    Private Sub addPalette(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles btnAddPalette.MouseUp
        'Using Dialog to get the name
        Dim dlg As TextDialog = New TextDialog("", "Enter palette name:")
        If dlg.ShowDialog() = Windows.Forms.DialogResult.OK Then
            Dim listOfGroupAttributes As New AttributeList(showManager.groups.getTypeList)
            'Populate the list with the universe of attributes
            showManager.groups.getAllTrackedAttributes(listOfGroupAttributes)

            ' Same Pan/Tilt pairing as in updateEntirePalette, so a new palette offers both or
            ' neither.
            If listOfGroupAttributes.getAttribute(AttributeRegistry.getIndex("Pan")).track Then
                listOfGroupAttributes.getAttribute(AttributeRegistry.getIndex("Tilt")).track = True
            ElseIf listOfGroupAttributes.getAttribute(AttributeRegistry.getIndex("Tilt")).track Then
                listOfGroupAttributes.getAttribute(AttributeRegistry.getIndex("Pan")).track = True

            End If

            Dim ad As AttributeDialog = New AttributeDialog(listOfGroupAttributes)
            If ad.ShowDialog() = Windows.Forms.DialogResult.OK Then
                showManager.palettes.createPalette(dlg.Value, Guid.NewGuid, True, ad.Attributes)
                ' Without a selected group, the new button goes into the first group, adding one
                ' first if every group was deleted.
                If IsNothing(selectedGroup) Then
                    If groupList.Count = 0 Then groupList.Add(New paletteGroup("Palettes"))
                    selectedGroup = groupList(0)
                End If
                Dim newPaletteButton As New paletteButton(selectedGroup)
                ' Takes the ID of the last palette in the store, which relies on createPalette
                ' adding the new palette at the end.
                newPaletteButton.pPalette = showManager.palettes.getPalette(showManager.palettes.getPaletteCount - 1).ID
                selectedGroup.palettes.Add(newPaletteButton)
                buildButtons()
                showManager.files.save(False, False, False, True, True, "Palette Created")
            End If
        End If

    End Sub

    Private Sub palettePanel_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseDown
        ' In edit mode, a left click sets a fader unless it lands on the scrollbar. A middle click
        ' records startOffset. A right click opens the attribute menu over a fader row, or the
        ' group menu elsewhere inside a group block.
        If bEditPalette Then
            If (e.Button = Windows.Forms.MouseButtons.Left) Then
                If Not vScrollBar.bounds.Contains(e.Location) Then
                    If hitTest(e.Location) Then
                        Invalidate()
                    End If
                End If
            ElseIf (e.Button = Windows.Forms.MouseButtons.Middle) Then
                startOffset = e.Y
                Invalidate()
            ElseIf (e.Button = Windows.Forms.MouseButtons.Right) Then
                ' Stored for the menu handlers, which locate their group and track by this point.
                ClickLoc = e.Location
                For Each group As groupView In groupViews
                    If group.bounds.Contains(e.Location) Then
                        For Each track As AttributeTrack In group.tracks
                            If track.bounds.Contains(e.Location) Then
                                Me.ContextMenu = AttributeContext
                                Me.ContextMenu.Show(Me, e.Location)
                                Exit Sub
                            End If
                        Next
                        Me.ContextMenu = groupContext
                        Me.ContextMenu.Show(Me, e.Location)
                        Exit Sub
                    End If
                Next
            End If
        Else
            If Not vScrollBar.bounds.Contains(e.Location) Then
                ' Cleared so a right click outside any group header shows no menu; only a header
                ' hit below assigns paletteGroupcontext.
                Me.ContextMenu = Nothing
                For Each group As paletteGroup In groupList

                    Dim hitTestData As paletteGroup.hitTestReturn = group.hitTest(e.Location)
                    ' A hit with no button means the group's own area. It becomes selected and can
                    ' be dragged (left) or given the group menu (right). Groups not hit at all are
                    ' deselected in the Else branch, while a group hit on a button keeps its
                    ' current state.
                    If hitTestData.isHit And hitTestData.hitButton Is Nothing Then
                        group.selected = True
                        selectedGroup = group

                        'Left-Click on Group Title Bar and Drag Moves it Up/Down
                        If e.Button = Windows.Forms.MouseButtons.Left Then
                            ' Offset from cursor to group origin, so that bounds.Y = e.Y +
                            ' dragOffset.Y keeps the grab point under the cursor. For example, a
                            ' group at Y=100 grabbed at Y=112 gives -12; moving the cursor to 150
                            ' puts the group at 138.
                            dragOffset = New Point(group.bounds.X - e.Location.X, group.bounds.Y - e.Location.Y)
                            group.startDrag = True
                        ElseIf e.Button = Windows.Forms.MouseButtons.Right Then
                            Me.ContextMenu = paletteGroupcontext
                        End If

                    ElseIf hitTestData.isHit And Not hitTestData.hitButton Is Nothing Then
                        ' Remembers the palette under the cursor as the target that MouseUp
                        ' announces through updateCuePalettes.
                        updatePalette = hitTestData.hitButton.pPalette

                    Else
                        group.selected = False
                    End If
                Next
            End If
        End If
        Invalidate()
    End Sub

    Private Sub removeGroup(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Finds the group block under ClickLoc and removes every item of contextPalette shown in
        ' it, which clears that fixture group's values from the palette.
        For Each group As groupView In groupViews
            If group.bounds.Contains(ClickLoc) Then
                For Each track As AttributeTrack In group.tracks
                    showManager.palettes.removePaletteItem(contextPalette, track.palette.ID)
                    RaiseEvent updateCuePalettes(track.palette.Parent.ID)

                Next
                ' buildGroups appends to groupViews, which is still being enumerated, so the loop
                ' must end right after it.
                buildGroups()
                Exit For
            End If
        Next
        showManager.files.save(True, False, False, True, False, "Palette Group Removed")
        Invalidate()
    End Sub

    Private Sub removeAttribute(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Removes only the single item behind the fader row under ClickLoc. Both loops exit right
        ' after buildGroups for the same enumeration reason as in removeGroup.
        For Each group As groupView In groupViews
            If group.bounds.Contains(ClickLoc) Then
                For Each track As AttributeTrack In group.tracks
                    If track.bounds.Contains(ClickLoc) Then
                        showManager.palettes.removePaletteItem(contextPalette, track.palette.ID)
                        buildGroups()
                        RaiseEvent updateCuePalettes(track.palette.Parent.ID)

                        Exit For
                    End If
                Next
                Exit For
            End If
        Next
        showManager.files.save(True, False, False, True, False, "Palette Attribute Removed")
        Invalidate()
    End Sub

    Private Sub palettePanel_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseUp
        If bEditPalette Then
            ' Every edit-mode release announces the palette last recorded in updatePalette,
            ' whether or not a fader moved.
            RaiseEvent updateCuePalettes(updatePalette)
            If saveMe Then
                showManager.files.save(True, False, False, True, False, "Palette Modified")
                saveMe = False
            End If
            ' Close returns to the button view: it resets the scrollbar and rebuilds the buttons
            ' that modifyPalette removed.
            If closeButton.Contains(e.Location) Then
                bEditPalette = False
                vScrollBar.enabled = False
                vScrollBar.scrollPos = 0
                buildButtons()
                Invalidate()
            End If
        Else
            ' A group that actually moved triggers a layout save. The drag flags on every group
            ' are cleared, including groups that were only clicked.
            For Each group As paletteGroup In groupList
                If group.dragging Then
                    showManager.files.saveInterface("Palette Group Moved", False)
                End If
                group.startDrag = False
                group.dragging = False
            Next
        End If
        Invalidate()
    End Sub

    Private Sub handleEditTooltips(pt As Point)
        ' Shows the Close tooltip, then the tooltip of the first fader under the point, if any.
        If closeButton.Contains(pt) Then
            setToolTip("Return to palette selection.", pt, False)
        End If
        For Each group As groupView In groupViews
            If group.bounds.Contains(pt) Then
                For Each track As AttributeTrack In group.tracks
                    If track.fadeBounds.Contains(pt) Then
                        setToolTip("Adjust " + track.name + " for this group, in this palette.", pt, False)
                        Exit Sub

                    End If
                Next

            End If
        Next

    End Sub

    Private Sub palettePanel_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseMove
        If bEditPalette Then
            handleEditTooltips(e.Location)
            If (e.Button = Windows.Forms.MouseButtons.Left) Then
                ' Left-drag moves faders the same way a click does, except while the scrollbar is
                ' being dragged.
                If Not vScrollBar.dragging Then
                    If hitTest(e.Location) Then
                        cueChanged = True
                        Invalidate()
                    End If
                End If
            End If
        Else
            Dim hitPalette As paletteButton = Nothing
            Dim hitGroup As paletteGroup = Nothing
            For Each group As paletteGroup In groupList
                If group.startDrag Then
                    ' bounds.Y still holds the start position, so this is the distance moved since
                    ' the grab, and the drag begins only past 10 px. With an offset of -12 on a
                    ' group at Y=100: e.Y=120 gives |100-120+12|=8 (no drag), and e.Y=125 gives 13
                    ' (drag). Once dragging, drawPalettes stops overwriting bounds.
                    If Math.Abs(group.bounds.Y - e.Location.Y - dragOffset.Y) > 10 Then
                        group.dragging = True
                    End If
                    If group.dragging Then
                        hitGroup = group
                        group.bounds.Y = e.Y + dragOffset.Y

                    End If
                    ' Only the first group with startDrag is handled, and its palette buttons are
                    ' not checked for drags on this move.
                    Exit For

                Else
                    For Each pButton As paletteButton In group.palettes
                        If pButton.startDrag Then
                            ' Same 10-pixel threshold for a palette button, measured on either
                            ' axis.
                            If Math.Abs(pButton.button.Bounds.X - e.Location.X - dragOffset.X) > 10 Or Math.Abs(pButton.button.Bounds.Y - e.Location.Y - dragOffset.Y) > 10 Then
                                pButton.dragging = True
                            End If
                            If pButton.dragging Then
                                hitPalette = pButton
                                pButton.button.X = e.X + dragOffset.X
                                pButton.button.Y = e.Y + dragOffset.Y
                            End If

                            Exit For
                        End If
                    Next
                End If
            Next
            If Not vScrollBar.bounds.Contains(e.Location) Then
                ' While a button is dragged, hovering over another button inserts the dragged one
                ' at that button's index, moving it between groups if needed. Hovering over a
                ' group's empty area appends it to that group, unless it is already there.
                If Not IsNothing(hitPalette) Then
                    For Each group As paletteGroup In groupList
                        Dim hitTestData As paletteGroup.hitTestReturn = group.hitTest(e.Location)
                        If hitTestData.isHit Then
                            If Not IsNothing(hitTestData.hitButton) Then
                                Dim interestingButton As paletteButton = hitTestData.hitButton
                                For i = 0 To interestingButton.parent.palettes.Count - 1
                                    If interestingButton.parent.palettes(i) Is interestingButton Then
                                        hitPalette.parent.palettes.Remove(hitPalette)
                                        interestingButton.parent.palettes.Insert(i, hitPalette)
                                        hitPalette.parent = interestingButton.parent
                                        Exit For
                                    End If
                                Next
                            Else
                                If Not hitPalette.parent Is group Then
                                    hitPalette.parent.palettes.Remove(hitPalette)
                                    group.palettes.Add(hitPalette)
                                    hitPalette.parent = group
                                End If

                            End If

                        End If
                        Invalidate()

                    Next
                End If

                If Not IsNothing(hitGroup) Then
                    ' Reorders groupList by each group's current top edge, so the dragged group
                    ' takes its slot live and the others move to new positions on the next
                    ' drawPalettes.
                    sortList(groupList)
                    ' Group Headers have changed positions
                End If

            End If


        End If
    End Sub

    Private Sub sortList(sortList As List(Of paletteGroup))
        ' Sorts groups by top edge, ascending.
        sortList.Sort(Function(elementA As paletteGroup, elementB As paletteGroup) elementA.bounds.Y.CompareTo(elementB.bounds.Y))

        Dim names As New List(Of String)
        For c = 0 To sortList.Count - 1
            names.Add(sortList(c).name)
        Next

    End Sub

    Private Sub palettePanel_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles Me.Paint


        ' Exceptions are logged so that a failure while drawing does not escape the paint handler.
        Try
            e.Graphics.Clear(uiElements.PanelDim.Color)
            If bEditPalette Then
                e.Graphics.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
                If Not IsNothing(contextPalette) Then
                    ' Edit view: the faders are rebuilt from the store on every paint, so they
                    ' always show current palette values.
                    groupViews.Clear()

                    buildGroups()

                    For c = 0 To groupViews.Count - 1
                        drawGroup(groupViews(c), e.Graphics)
                    Next
                End If
                Dim fmt As StringFormat = New StringFormat
                fmt.Alignment = StringAlignment.Center
                fmt.LineAlignment = StringAlignment.Center
                If groupViews.Count = 0 Then
                    Using noDataFont As New Font("Arial", 30, FontStyle.Bold), noDataBrush As New SolidBrush(Color.FromArgb(70, Color.White))
                        e.Graphics.DrawString("No Palette Data", noDataFont, noDataBrush, Me.Bounds, fmt)
                    End Using
                End If
                ' The title strip is painted after the content so scrolled fader rows disappear
                ' beneath it.
                e.Graphics.FillRectangle(uiElements.PanelLight, -2, -2, Me.Width + 2, buttonHeight + spacing * 2 + 2)
                Using linePen As New Pen(uiElements.PanelDim, 2)
                    e.Graphics.DrawLine(linePen, 0, buttonHeight + spacing * 2 + 1, Me.Width, buttonHeight + spacing * 2 + 1)
                End Using
                fmt.Alignment = StringAlignment.Near
                e.Graphics.DrawString(showManager.palettes.getPaletteName(contextPalette) + " Palette", uiElements.largeFont, uiElements.LightText, New Rectangle(spacing * 5, spacing, 100, buttonHeight), fmt)
                ' Close sits 50 px wide, 15 px from the right edge; MouseUp tests this rectangle.
                closeButton = New Rectangle(Me.Width - (spacing * 3) - 50, spacing, 50, buttonHeight)
                uiElements.addButton("Close", closeButton, e.Graphics, False)
                MyBase.container_Paint(sender, e)
            Else
                ' Button view order: layout and scroll, base controls, the dragged group on top,
                ' then the header strip and the two add buttons over everything.
                drawPalettes(e.Graphics)

                DrawControls(e.Graphics)

                drawDraggingGroup(e.Graphics)
                e.Graphics.FillRectangle(uiElements.PanelLight, 0, 0, Me.Width, buttonHeight + spacing * 2)
                Using linePen As New Pen(uiElements.PanelDim, 2)
                    e.Graphics.DrawLine(linePen, 0, buttonHeight + spacing * 2, Me.Width, buttonHeight + spacing * 2)
                End Using

                btnAddPalette.Bounds = New Rectangle(spacing * 4, spacing, buttonWidth, buttonHeight)
                btnAddGroup.Bounds = New Rectangle(btnAddPalette.Bounds.Right + spacing, spacing, buttonWidth, buttonHeight)
                btnAddPalette.draw(e.Graphics)
                btnAddGroup.draw(e.Graphics)
                MyBase.container_Paint(sender, e)
            End If
        Catch ex As Exception
            Valnevo.Log.logError(ex.Message, ex.StackTrace)

        End Try
    End Sub

    Private Sub drawPalettes(ByVal gr As Graphics)
        Dim yPos As Integer = buttonHeight + spacing * 3 - vScrollBar.scrollPos
        Dim draggingButton As ButtonControl = Nothing
        For Each group As paletteGroup In groupList
            ' Row capacity, never below 1. Example: Width 300 gives floor(290/85) = 3 buttons per
            ' row.
            Dim buttonsPerRow As Integer = Math.Floor((Width - spacing * 2) / (buttonWidth + spacing))
            If buttonsPerRow < 1 Then
                buttonsPerRow = 1
            End If
            ' Continuing the example, 7 palettes need ceil(7/3) = 3 rows. The height counts one
            ' extra row for the title: 30*4-5 = 115. An empty group gets 25, just the title area.
            Dim nbRows As Integer = Math.Ceiling(group.palettes.Count / buttonsPerRow)
            Dim newYPos As Integer = yPos + (((buttonHeight + spacing) * (nbRows + 1)) - spacing) + 2
            ' A dragged group keeps the bounds set by MouseMove instead of its slot in the list.
            If Not group.dragging Then
                group.bounds = New Rectangle(spacing, yPos, Width - (spacing * 2), ((buttonHeight + spacing) * (nbRows + 1)) - spacing)
            End If
            'Draw Selected Group in Red-colored Border
            If group.selected Then
                Using selectPen As New Pen(uiElements.ControlSelect, 3)
                    uiElements.addRoundedRectangle(New Rectangle(group.bounds.X, group.bounds.Y + 14, group.bounds.Width, group.bounds.Height - 14), gr, uiElements.PanelLight, selectPen, "", Nothing, Nothing)
                End Using
            Else
                uiElements.addRoundedRectangle(New Rectangle(group.bounds.X, group.bounds.Y + 14, group.bounds.Width, group.bounds.Height - 14), gr, uiElements.PanelLight, Pens.Transparent, "", Nothing, Nothing)
            End If
            gr.DrawString(group.name, uiElements.standardFont, uiElements.LightText, group.bounds.Location)
            ' Leftover width split on both sides to centre the buttons. In the example, 290 -
            ' (3*85+5) = 30, so each button shifts 15 px right.
            Dim offSet As Integer = group.bounds.Width - (buttonsPerRow * (buttonWidth + spacing) + spacing)
            offSet = offSet * 0.5
            For i = 0 To group.palettes.Count - 1


                ' Lays out buttons row-major below the 14-px title band. The dragged button keeps
                ' its cursor-driven position.
                If Not group.palettes(i).dragging Then
                    Dim xGroupPos As Integer = i Mod buttonsPerRow
                    Dim yGroupPos As Integer = Math.Floor(i / buttonsPerRow)
                    group.palettes(i).button.X = (xGroupPos * (buttonWidth + spacing)) + group.bounds.X + spacing + offSet
                    group.palettes(i).button.Y = (yGroupPos * (buttonHeight + spacing)) + (group.bounds.Y + 14) + spacing
                    group.palettes(i).button.Width = buttonWidth
                    group.palettes(i).button.Height = buttonHeight

                Else
                    draggingButton = group.palettes(i).button
                End If


            Next
            yPos = newYPos


        Next
        If Not IsNothing(draggingButton) Then
            ' The dragged button is moved to the end of uiControls, after every other control in
            ' that list.
            uiControls.Remove(draggingButton)
            uiControls.Add(draggingButton)


        End If
        ' yPos + scrollPos is the unscrolled content height. If it exceeds the panel, scrolling is
        ' enabled with that height as Max; otherwise the view returns to the top.
        If yPos + vScrollBar.scrollPos > Me.Height Then
            vScrollBar.enabled = True
            vScrollBar.Max = yPos + vScrollBar.scrollPos
        Else
            vScrollBar.enabled = False
            vScrollBar.scrollPos = 0
        End If

    End Sub


    ''' <summary>
    ''' Redraws each moved group after the base controls, using the same row math as drawPalettes,
    ''' with a dim fill and selection border. The group's buttons are redrawn at its current
    ''' position so the block follows the cursor.
    ''' </summary>
    Private Sub drawDraggingGroup(ByVal gr As Graphics)

        For Each group As paletteGroup In groupList
            If group.dragging Then

                Dim buttonsPerRow As Integer = Math.Floor((Width - spacing * 2) / (buttonWidth + spacing))
                If buttonsPerRow < 1 Then
                    buttonsPerRow = 1
                End If
                Dim nbRows As Integer = Math.Ceiling(group.palettes.Count / buttonsPerRow)
                Using selectPen As New Pen(uiElements.ControlSelect, 3)
                    uiElements.addRoundedRectangle(New Rectangle(group.bounds.X, group.bounds.Y + 14, group.bounds.Width, group.bounds.Height - 14), gr, uiElements.PanelDim, selectPen, "", Nothing, Nothing)
                    gr.DrawString(group.name, uiElements.standardFont, uiElements.LightText, group.bounds.Location)
                End Using
                Dim offSet As Integer = group.bounds.Width - (buttonsPerRow * (buttonWidth + spacing) + spacing)
                offSet = offSet * 0.5
                For i = 0 To group.palettes.Count - 1
                    If Not group.palettes(i).dragging Then
                        Dim xGroupPos As Integer = i Mod buttonsPerRow
                        Dim yGroupPos As Integer = Math.Floor(i / buttonsPerRow)
                        group.palettes(i).button.X = (xGroupPos * (buttonWidth + spacing)) + group.bounds.X + spacing + offSet
                        group.palettes(i).button.Y = (yGroupPos * (buttonHeight + spacing)) + (group.bounds.Y + 14) + spacing
                        group.palettes(i).button.Width = buttonWidth
                        group.palettes(i).button.Height = buttonHeight
                        group.palettes(i).button.draw(gr)
                    End If


                Next

            End If

        Next

    End Sub


    ''' <summary>
    ''' The background is padded 4 px beyond bounds; faders are drawn only for expanded groups.
    ''' </summary>
    Private Sub drawGroup(ByVal g As groupView, ByVal gr As Graphics)
        uiElements.addRoundedRectangle(New Rectangle(g.bounds.X - 4, g.bounds.Y - 4, g.bounds.Width + 8, g.bounds.Height + 8), gr, uiElements.PanelMid, Pens.Transparent, "", Nothing, Nothing)

        Using nameFont As New Font("Arial", 9, FontStyle.Bold)
            gr.DrawString(g.Name, nameFont, uiElements.LightText, g.bounds.X + 2, g.bounds.Y + 2)
        End Using

        If g.expanded Then
            Dim fmt As StringFormat = New StringFormat
            fmt.Alignment = StringAlignment.Center
            fmt.LineAlignment = StringAlignment.Center


            For i = 0 To g.tracks.Count - 1
                uiElements.addFader(g.tracks(i).name, g.tracks(i).fadeBounds, uiElements.PanelDim, g.tracks(i).value, gr, uiElements.ValueMode.Value_None)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Scales a fader value to 0–1 against 65535, the full scale that hitTest writes; for example,
    ''' 32768 gives about 0.5.
    ''' </summary>
    Private Function intToPercent(ByVal value As Integer) As Double
        Return value / 65535
    End Function

    ''' <summary>
    ''' Groups contextPalette's items by fixture group ID, marking each item's attribute as tracked
    ''' with its value, then lays out one groupView per group. Results are appended to groupViews,
    ''' which Paint clears before calling.
    ''' </summary>
    Public Sub buildGroups()
        If Not IsNothing(contextPalette) Then
            Dim gList As New List(Of GroupData)
            Dim p As palette

            p = showManager.palettes.getPalette(contextPalette)

            'Loop through SHOW data, find all assigned groups, create new entry for each.
            For Each pI As paletteItem In p.paletteItems

                ' Linear search for this group's entry; the first item seen for a group creates
                ' the entry.
                Dim index As Integer = -1
                For i = 0 To gList.Count - 1
                    If gList(i).groupID = pI.GroupID Then
                        index = i
                        Exit For
                    End If

                Next

                If index = -1 Then
                    Dim tD As GroupData = New GroupData(New List(Of Integer), True)
                    tD.groupID = pI.GroupID
                    gList.Add(tD)
                    index = gList.Count - 1
                End If

                'Add groups palette ITEMS data to the list
                gList(index).attributes.addAttribute(pI.Type)
                gList(index) = setValueByAttribute(gList(index), pI.Type, pI.value, pI.ID)
            Next

            ' Rows advance by trackHeight+3 = 23. Starting at 50 minus scroll, a group with 2
            ' tracked attributes ends at 50+69 = 119, then +10 (half a row) = 129, for a height of
            ' 79. The +10 gap puts the next group at 139.
            Dim yPos As Integer = buttonHeight + spacing * 5 - vScrollBar.scrollPos
            For i As Integer = 0 To gList.Count - 1
                Dim g As New groupView
                Dim startPos As Integer = yPos
                Dim tGroup As Group = showManager.groups.findByID(gList(i).groupID)
                ' The palette references a group the show no longer has, so it gets an empty name
                ' and the store is asked to drop such groups.
                If IsNothing(tGroup) Then
                    g.Name = ""
                    showManager.palettes.CleanEmptyGroups()
                Else
                    g.Name = tGroup.getPath
                End If

                g.trackData = gList(i)
                g.bounds.Width = Width - (indent * 2)
                g.bounds.X = indent
                g.bounds.Y = yPos
                g.expanded = True
                yPos += trackHeight + 3
                If g.expanded Then
                    ' AttributeTrack is a Structure, so each Add stores a copy and reusing t
                    ' across iterations is sound.
                    Dim t As New AttributeTrack
                    g.tracks = New List(Of AttributeTrack)

                    For j = 0 To g.trackData.attributes.getAttributeCount - 1
                        If g.trackData.attributes.getAttributeByIndex(j).track Then
                            t.name = AttributeRegistry.getName(g.trackData.attributes.getAttributeByIndex(j).type)
                            t.bounds = New Rectangle(indent, yPos, Width - indent - 10, trackHeight)
                            t.value = g.trackData.attributes.getAttributeByIndex(j).value

                            ' The fader is inset 5 px from the row start and 2 px top and bottom,
                            ' and stops 30 px short of the right edge.
                            t.fadeBounds = New Rectangle(t.bounds.X + drawMargin, t.bounds.Y + 2, Width - (t.bounds.X + drawMargin) - (indent * 2), trackHeight - 4)
                            t.palette = getPaletteItemByAttribute(g.trackData.attributes.getAttributeByIndex(j).type, gList(i).groupID)
                            g.tracks.Add(t)
                            yPos += trackHeight + 3
                        End If


                    Next
                    yPos = yPos + (trackHeight / 2)
                    g.bounds.Height = yPos - startPos
                    yPos += 10
                End If
                groupViews.Add(g)
            Next
            If yPos + vScrollBar.scrollPos > Me.Height Then
                vScrollBar.enabled = True
            Else
                vScrollBar.enabled = False
            End If
            vScrollBar.Max = yPos + vScrollBar.scrollPos
        End If
    End Sub

    ''' <summary>
    ''' Returns the first item of contextPalette matching both attribute type and group, or Nothing
    ''' if none does.
    ''' </summary>
    Private Function getPaletteItemByAttribute(ByVal attr As Integer, ByVal grp As Guid) As paletteItem
        Dim p As palette

        p = showManager.palettes.getPalette(contextPalette)


        For Each c As paletteItem In p.paletteItems
            If c.Type = attr And c.GroupID = grp Then
                Return c
            End If
        Next
        Return Nothing

    End Function

    ''' <summary>
    ''' Writes the item's value into the attribute and marks it tracked, so only attributes the
    ''' palette sets become fader rows; the result is written back into gList.
    ''' </summary>
    Private Function setValueByAttribute(ByVal g As GroupData, ByVal t As Integer, ByVal val As Integer, ByVal id As Guid) As GroupData
        g.attributes.getAttribute(t).setValue(val, 0)
        g.attributes.getAttribute(t).track = True
        Return g
    End Function


    Private Function hitTest(ByVal pt As Point) As Boolean
        Dim hit As Boolean

        For Each group As groupView In groupViews
            If group.bounds.Contains(pt) Then
                ' Any hit inside a group block flags a save, even one that misses every fader.
                saveMe = True
                For Each track As AttributeTrack In group.tracks
                    If track.fadeBounds.Contains(pt) Then
                        Dim val As Integer
                        ' The position across the fader is rounded to two decimals, giving 101
                        ' steps, then scaled to 0–65535. With X=20 and Width=201, a click at x=120
                        ' gives 100/200 = 0.5, and 32767.5 converts to 32768.
                        val = Math.Round((pt.X - track.fadeBounds.X) / (track.fadeBounds.Width - 1), 2) * 65535
                        showManager.palettes.setPaletteValue(track.palette.Parent.ID, track.palette.ID, val)
                        updatePalette = track.palette.Parent.ID
                        saveMe = True
                        hit = True
                        Exit For
                    End If

                Next
                If hit Then
                    Exit For
                End If

            End If
        Next
        If hit Then
            ' Refreshes groupViews right away so the faders show the stored value on the next
            ' paint.
            buildGroups()
            Invalidate()
        End If
        Return hit

    End Function

    Dim lastScroll As Integer = 0
    ''' <summary>
    ''' Palette announced through updateCuePalettes on edit-mode MouseUp; set by fader hits and
    ''' browse-mode button presses.
    ''' </summary>
    Private updatePalette As Guid
    ''' <summary>
    ''' Shared by group and button drags: the cursor-to-origin offset captured on press.
    ''' </summary>
    Private dragOffset As Point

    Public Sub buildButtons()

        ' Recreates one ButtonControl per palette in group order. Each gets MouseClick/MouseDown
        ' handlers and a binding path of group name, then palette name, and the two add buttons
        ' are added last. In edit mode it does nothing.
        If Not bEditPalette Then
            uiControls.Clear()
            buttons.Clear()
            Try

                For Each group As paletteGroup In groupList
                    Dim groupPath As BindingPath = bindingPath.append(group.name)

                    For Each paletteButton As paletteButton In group.palettes
                        Dim xname As String = showManager.palettes.getPaletteName(paletteButton.pPalette)
                        Dim newB As New ButtonControl(Me, groupPath.append(xname))
                        newB.Name = xname
                        uiControls.Add(newB)
                        newB.tooltip = "Recall " + newB.Name + " palette for selected fixtures."
                        AddHandler newB.MouseClick, AddressOf paletteButton_MouseUp
                        AddHandler newB.MouseDown, AddressOf paletteButton_MouseDown

                        paletteButton.button = newB
                        buttons.Add(paletteButton)
                    Next
                Next
                uiControls.Add(btnAddPalette)
                uiControls.Add(btnAddGroup)
                Invalidate()
            Catch ex As Exception
                ' A failure part-way through leaves only the buttons built so far in uiControls.
                Log.logError(ex.Message, ex.StackTrace)

            End Try

        End If

    End Sub

    Private Sub paletteButton_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        ' Marks the pressed button as a drag candidate and stores its offset; MouseMove turns it
        ' into a real drag after 10 px.
        If Not vScrollBar.bounds.Contains(e.Location) Then
            For Each group As paletteGroup In groupList
                For Each paletteButton As paletteButton In group.palettes
                    If paletteButton.button Is sender Then
                        paletteButton.startDrag = True
                        dragOffset = New Point(paletteButton.button.Bounds.X - e.Location.X, paletteButton.button.Bounds.Y - e.Location.Y)
                    End If
                Next
            Next

        End If
    End Sub

    ''' <summary>
    ''' Wired to MouseClick. A left click recalls the palette onto the selected fixture groups only
    ''' if the button was not dragged. Every button's drag flags are reset on a left click; a right
    ''' click resets those of its own button, the only one its press set, before the menu opens.
    ''' </summary>
    Private Sub paletteButton_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        For Each group As paletteGroup In groupList
            For Each paletteButton As paletteButton In group.palettes
                If paletteButton.button Is sender Then
                    If Not paletteButton.dragging Then
                        If e.Button = Windows.Forms.MouseButtons.Left Then
                            showManager.palettes.recallPalette(paletteButton.pPalette, showManager.selectedGroups)



                        ElseIf e.Button = Windows.Forms.MouseButtons.Right Then
                            ' Mono runs the chosen item inside Show, and Delete changes these
                            ' lists: the palette is set first and the loops end after the menu.
                            contextPalette = paletteButton.pPalette
                            paletteButton.startDrag = False
                            context.Show(Me, e.Location)
                            Exit Sub
                        End If
                    End If
                End If
                ' Each button that was actually dragged triggers one layout save before its flags
                ' are cleared.
                If paletteButton.dragging Then
                    showManager.files.saveInterface("Palettes Rearranged", False)
                End If
                paletteButton.dragging = False
                paletteButton.startDrag = False
            Next
        Next

    End Sub


    Private Sub palettePanel_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize
        ' Only rebuilds the controls; positions are computed by drawPalettes on the next paint.
        buildButtons()
    End Sub

    Private Sub btnAddGroup_MouseClick(sender As Object, e As MouseEventArgs) Handles btnAddGroup.MouseClick
        Dim dlg As TextDialog = New TextDialog("", "Enter group name:")
        If dlg.ShowDialog() = Windows.Forms.DialogResult.OK Then
            Dim newGroup As New paletteGroup(dlg.Value)
            If Not IsNothing(selectedGroup) Then
                ' The new group takes the selected group's index, pushing the selected group down
                ' one place; with nothing selected it goes last.
                groupList.Insert(groupList.IndexOf(selectedGroup), newGroup)
            Else
                groupList.Add(newGroup)
            End If
            showManager.files.saveInterface("Group Added", False)
        End If
    End Sub

#End Region


    ''' <summary>
    ''' Resets the layout to a single empty, selected "Palettes" group; palettes in the store are
    ''' not touched here.
    ''' </summary>
    Public Sub clearPalettes()
        groupList.Clear()
        Dim newGroup As New paletteGroup("Palettes")
        selectedGroup = newGroup
        groupList.Add(newGroup)
        buildButtons()
        saveData("Palette Cleared", FileIO.saveType.ui)
    End Sub

End Class
