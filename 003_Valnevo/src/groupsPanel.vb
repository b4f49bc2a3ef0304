' Draws the show's group hierarchy as nested grid containers and lets the user select, drag,
' resize, add, edit, reorder and delete groups and fixtures, with zoom and pan over the view.
' buildGroups makes one root groupContainer from showManager.groups. A BackgroundWorker calls
' BuildDraw on it about every 33 ms while Paint draws the result, and the two share zoom, center
' and the root container. Mouse events go either to the toolbar buttons or, by selectionMode, to
' one of the tool handlers. The selection lives in the ordered Guid list `selected`; it is pushed
' to the containers and announced through SelectionChanged. adjustmentGroup holds the last
' hit-test result and is the target of the context-menu actions, drags and select-by queries, and
' data changes end in showManager.files.save with a description string.
Imports System.IO
Imports System.Linq
Imports System.Xml.Serialization
Imports System.ComponentModel
Imports System.Diagnostics
Partial Public Class groupsPanel
    Inherits Container
    ''' <summary>
    ''' Source of the group tree, cues, settings and file saving. It must be set before buildGroups
    ''' runs, because that method reads showManager.groups.
    ''' </summary>
    Private showManager As ShowData
    ''' <summary>
    ''' Passed to every Group this panel creates, both plain groups and fixture groups.
    ''' </summary>
    Private effects As effectContainer
    ''' <summary>
    ''' Passed to each new Profile that HandleFixtureDialog builds for a fixture.
    ''' </summary>
    Private outputClass As Output
    ''' <summary>
    ''' Selected group IDs in selection order; shuffleSelection and reverseSelection depend on that
    ''' order. AddSelected and selectionToolMouseDown check for an existing ID before adding one,
    ''' while selectChildren, SelectBottom, selectBy and SelectByParameter add without checking.
    ''' </summary>
    Private selected As New List(Of Guid)
    Private buttonPanelHeight As Integer = 34
    Private buttonHeight As Integer = 24
    Private buttonWidth As Integer = 80
    Private buttonSpacing As Integer = 5

    Private draggedGroup As Group

    Private dragEnabled As Boolean
    Private groupContainers As groupContainer
    ''' <summary>
    ''' Context menu shown on right-click over a container in edit mode. Its items are addressed by
    ''' index in the constructor and in selectionToolMouseDown, so the order of the Add calls must
    ''' stay as it is.
    ''' </summary>
    Private contextEdit As New ContextMenu
    Private patchPanelShown As Boolean = False
    Private dragChannel As Integer = -1

    ''' <summary>
    ''' Win32 call that moves the mouse cursor to the given screen coordinates.
    ''' </summary>
    Public Declare Function SetCursorPos Lib "user32" (ByVal X As Integer, ByVal Y As Integer) As Integer

    ''' <summary>
    ''' When True, the constructor starts buildThread and Paint calls BuildDraw only on the first
    ''' paint. When False, Paint rebuilds the draw data on every paint.
    ''' </summary>
    Private bMultiThread As Boolean = True
    ''' <summary>
    ''' Cancellable worker whose DoWork loop keeps the root container's draw data current. The
    ''' Disposed handler stops it.
    ''' </summary>
    Private WithEvents buildThread As New BackgroundWorker
    ''' <summary>
    ''' Decides which tool handler MouseDown and MouseUp dispatch to. The four toggle handlers and
    ''' the B and S keys set it.
    ''' </summary>
    Private selectionMode As selectModes = selectModes.selection
    ''' <summary>
    ''' The four toolbar image buttons from top to bottom: home, release, edit and lock. MouseDown,
    ''' MouseMove and Resize reach them by index 0 to 3, so the list must keep that order and count.
    ''' </summary>
    Private buttons As New List(Of imageButton)
    ''' <summary>
    ''' Because imageButton is a structure, this list holds a separate copy of the lock button, and
    ''' Resize does not update that copy.
    ''' </summary>
    Private moveButtons As New List(Of imageButton)

    Private Enum selectModes
        selection
        boundingbox
        pan
        zoom
    End Enum

#Region "Public Structures"
    Private Structure GroupButton
        Dim rBounds As Rectangle
        Dim name As String
        Dim bType As ButtonType
    End Structure

    ''' <summary>
    ''' A toolbar button's pixel rectangle in panel coordinates and the name of the embedded image
    ''' that Paint draws into it through addEmbeddedImage.
    ''' </summary>
    Private Structure imageButton
        Dim bounds As Rectangle
        Dim name As String
    End Structure

    ''' <summary>
    ''' Carried by the ButtonPress event. In this class only Hold, from the lock button, and Delete,
    ''' from the two delete actions, are raised.
    ''' </summary>
    Enum ButtonType
        Hold
        ClearTracking
        AddGroup
        AddFixture
        Delete
        Edit
        MoveToNewGroup
    End Enum
#End Region

    'Navigational Variables
    Private zoom As Single = 1.0F
    ''' <summary>
    ''' View offset in content units. MouseMove adds drag deltas that are already divided by zoom,
    ''' and homeDispay resets it to the root bounds' origin.
    ''' </summary>
    Private center As New PointF(0, 0)
    ''' <summary>
    ''' Last mouse position. MouseDown sets it and every MouseMove replaces it, so each MouseMove
    ''' delta is measured from the previous event, not from the original press.
    ''' </summary>
    Private dragStart As PointF
    ''' <summary>
    ''' Result of the last hit test: the container hit and which part of it was hit. Drag and
    ''' resize, the context-menu actions, editGroup, HandleFixtureDialog and the select-by queries
    ''' all work on this container.
    ''' </summary>
    Private adjustmentGroup As groupContainer.hitTestReturn

    Private ButtonList As New List(Of GroupButton)

    Public Event ButtonPress(ByVal bType As ButtonType, ByVal grps As List(Of Guid))
    ''' <summary>
    ''' Raised by finishedAdding with Nothing and False after the cue chain has been flagged for
    ''' rebuilding.
    ''' </summary>
    Public Event RebuildCues(ByVal c As Cue, ByVal forceSave As Boolean)
    ''' <summary>
    ''' Handlers receive the panel's own `selected` list instance, so later changes to `selected`
    ''' are visible through the reference they were given.
    ''' </summary>
    Public Event SelectionChanged(ByVal g As List(Of Guid))
    Public Event releaseGroups()

    ''' <summary>
    ''' Hover text shown in the bottom info bar. MouseMove fills it from the group under the cursor
    ''' and clears it when no group is hit.
    ''' </summary>
    Private infoString As String
    Private infoBarHeight As Integer = 25


    ''' <summary>
    ''' Set while an edit-mode drag or resize is in progress. A left-button MouseUp saves once and
    ''' clears it, so a drag made of many MouseMove steps produces a single "Group UI Change" save.
    ''' </summary>
    Private saveInterface As Boolean
    ''' <summary>
    ''' True until the first Paint, which fits the view and builds the draw data synchronously
    ''' before clearing it.
    ''' </summary>
    Private bInitializing As Boolean = True
    Private toolbarPos As Point = New Point(15, 15)
    ''' <summary>
    ''' Recomputed from the current width in Resize. buildSelectionBar places the move bar from
    ''' Me.Width directly.
    ''' </summary>
    Private movebarPos As Point = New Point(Me.Width - 15, 15)

    ''' <summary>
    ''' Panel area used for toolbar hit tests. Paint recalculates its height from the last button
    ''' each time, so the starting height matters only until the first paint.
    ''' </summary>
    Private toolbar As New Rectangle(toolbarPos.X, toolbarPos.Y, 54, Me.Height * 0.5)
    ''' <summary>
    ''' Replaced by buildSelectionBar in the constructor and on every Resize.
    ''' </summary>
    Private moveBar As New Rectangle(movebarPos.X - 108, movebarPos.Y, 54, 54)
    ''' <summary>
    ''' editGroup writes the current grid size of the adjusted container into newGroupColumns and
    ''' newGroupRows before it checks anything else.
    ''' </summary>
    Public newGroupRows As Integer
    Public newGroupColumns As Integer
    Public newGroupID As Guid


    ''' <summary>
    ''' True while the M key is held; in that state middle-button or pan-tool dragging moves center
    ''' four times as far.
    ''' </summary>
    Private bMove As Boolean
    Private syncObject As New Object
    ''' <summary>
    ''' The panel's default ContextMenu, also shown explicitly on right-click over a container that
    ''' is not in edit mode.
    ''' </summary>
    Private contextSelect As New ContextMenu

    Private patchPanelBounds As Rectangle = New Rectangle(0, 0, 1, 1)
    ''' <summary>
    ''' Root binding path. Each toggle and GroupSelect appends its own name to it.
    ''' </summary>
    Private bindingPath As BindingPath = New BindingPath("Groups Panel")

    ''' <summary>
    ''' Read at the moment of use, so holding Shift or Ctrl during a click or menu choice adds to
    ''' the selection instead of replacing it.
    ''' </summary>
    Private ReadOnly Property multiSelect As Boolean
        Get
            Return My.Computer.Keyboard.ShiftKeyDown Or My.Computer.Keyboard.CtrlKeyDown
        End Get
    End Property

    ''' <summary>
    ''' Construction order matters: the dependencies are stored before buildGroups creates the root
    ''' container, and the worker starts only after groupContainers exists because DoWork uses it.
    ''' The context-menu handlers are then wired by item index.
    ''' </summary>
    Public Sub New(sm As ShowData, inEffects As effectContainer, inOutput As Output)

        ' This call is required by the designer.
        InitializeComponent()
        showManager = sm
        effects = inEffects
        outputClass = inOutput
        Me.ContainerType = PanelTypes.GroupsPanel


        ' Also calls homeDispay, which divides the panel size by the root container's bounds.
        Me.buildGroups()

        uiControls.Add(Me.SelectToggle)
        uiControls.Add(Me.BorderSelectToggle)
        uiControls.Add(Me.PanToggle)
        uiControls.Add(Me.ZoomToggle)

        Me.SelectToggle.buttonUpResource = "btnSelect.png"
        Me.SelectToggle.buttonDownResource = "btnSelect_down.png"
        Me.BorderSelectToggle.buttonUpResource = "btnBorderSelect.png"
        Me.BorderSelectToggle.buttonDownResource = "btnBorderSelect_down.png"
        Me.PanToggle.buttonUpResource = "btnMove.png"
        Me.PanToggle.buttonDownResource = "btnMove_down.png"
        Me.ZoomToggle.buttonUpResource = "btnZoom.png"
        Me.ZoomToggle.buttonDownResource = "btnZoom_down.png"
        ' Places the four toggles inside the move bar using the current panel width.
        Me.buildSelectionBar()

        ' Starts with the select tool shown as pressed without raising its event, which matches
        ' the default selectionMode.
        Me.SelectToggle.setValueSilently(True)

        ' Buttons are 40x40 and stacked with 7 px gaps starting 7 px inside toolbarPos. From
        ' (15,15) they land at y 22, 69, 116 and 163, so the last bottom is 203.
        Dim b As New imageButton
        b.bounds = New Rectangle(toolbarPos.X + 7, toolbarPos.Y + 7, 40, 40)
        b.name = "btnHome.png"
        Me.buttons.Add(b)

        ' b is a structure, so each Add stores a copy and reassigning b's fields afterwards leaves
        ' the earlier entries unchanged.
        b.bounds = New Rectangle(toolbarPos.X + 7, Me.buttons(0).bounds.Bottom + 7, 40, 40)
        b.name = "btnRelease.png"
        Me.buttons.Add(b)

        b.bounds = New Rectangle(toolbarPos.X + 7, Me.buttons(1).bounds.Bottom + 7, 40, 40)
        b.name = "btnEdit.png"
        Me.buttons.Add(b)

        b.bounds = New Rectangle(toolbarPos.X + 7, Me.buttons(2).bounds.Bottom + 7, 40, 40)
        b.name = "btnLocked.png"
        Me.buttons.Add(b)
        moveButtons.Add(b)

        ' Required for the CancelAsync call in the Disposed handler to set CancellationPending.
        Me.buildThread.WorkerSupportsCancellation = True
        If bMultiThread Then
            Me.buildThread.RunWorkerAsync()
        End If

        ' Index order is 0 Add Fixture, 1 Add Group, 2 Edit, 3 Delete, 4 Delete Contents, 5
        ' Reorder. selectionToolMouseDown enables items 0 and 4 by these indexes.
        Me.contextEdit.MenuItems.Add("Add Fixture")
        Me.contextEdit.MenuItems.Add("Add Group")
        Me.contextEdit.MenuItems.Add("Edit")
        Me.contextEdit.MenuItems.Add("Delete")
        Me.contextEdit.MenuItems.Add("Delete Contents")
        Me.contextEdit.MenuItems.Add("Reorder")
        Me.contextEdit.MenuItems(5).MenuItems.Add("Left to Right")
        Me.contextEdit.MenuItems(5).MenuItems.Add("Right to Left")
        Me.contextEdit.MenuItems(5).MenuItems.Add("Top to Bottom")
        Me.contextEdit.MenuItems(5).MenuItems.Add("Bottom to Top")

        AddHandler Me.contextEdit.MenuItems(0).Click, AddressOf Me.addFixture
        AddHandler Me.contextEdit.MenuItems(1).Click, AddressOf Me.addGroup
        AddHandler Me.contextEdit.MenuItems(2).Click, AddressOf Me.editGroup
        AddHandler Me.contextEdit.MenuItems(3).Click, AddressOf Me.deleteGroup
        AddHandler Me.contextEdit.MenuItems(4).Click, AddressOf Me.deleteGroupContents
        ' All four reorder items share one handler, which branches on the clicked item's Text, so
        ' those texts must match the strings tested in orderGroupChildren.
        AddHandler Me.contextEdit.MenuItems(5).MenuItems(0).Click, AddressOf Me.orderGroupChildren
        AddHandler Me.contextEdit.MenuItems(5).MenuItems(1).Click, AddressOf Me.orderGroupChildren
        AddHandler Me.contextEdit.MenuItems(5).MenuItems(2).Click, AddressOf Me.orderGroupChildren
        AddHandler Me.contextEdit.MenuItems(5).MenuItems(3).Click, AddressOf Me.orderGroupChildren

        Me.contextSelect.MenuItems.Add("Select Children")
        Me.contextSelect.MenuItems.Add("Select Bottom")
        Me.contextSelect.MenuItems.Add("Shuffle Selection")
        Me.contextSelect.MenuItems.Add("Reverse Selection")
        Me.contextSelect.MenuItems.Add("Select By")
        Me.contextSelect.MenuItems(4).MenuItems.Add("Intensity")
        Me.contextSelect.MenuItems(4).MenuItems.Add("Color")
        Me.contextSelect.MenuItems(4).MenuItems.Add("Profile")

        AddHandler Me.contextSelect.MenuItems(0).Click, AddressOf Me.selectChildren
        AddHandler Me.contextSelect.MenuItems(1).Click, AddressOf Me.SelectBottom
        AddHandler Me.contextSelect.MenuItems(2).Click, AddressOf Me.shuffleSelection
        AddHandler Me.contextSelect.MenuItems(3).Click, AddressOf Me.reverseSelection
        ' The three select-by items share selectBy, which picks the attribute from the item's
        ' Text.
        AddHandler Me.contextSelect.MenuItems(4).MenuItems(0).Click, AddressOf Me.selectBy
        AddHandler Me.contextSelect.MenuItems(4).MenuItems(1).Click, AddressOf Me.selectBy
        AddHandler Me.contextSelect.MenuItems(4).MenuItems(2).Click, AddressOf Me.selectBy

        Me.ContextMenu = contextSelect


    End Sub

    ''' <summary>
    ''' Puts the move bar 8 px in from the right edge, 160 px wide and 40 px high, and places four
    ''' 32 px toggles 4 px inside it, 8 px apart. For a width of 800 the bar starts at x 632 and the
    ''' toggles at 636, 676, 716 and 756, so the last one ends at 788, inside the bar's right edge
    ''' at 792.
    ''' </summary>
    Private Sub buildSelectionBar()
        Dim buttonMargin As Integer = 4
        Dim toolbarButtonSize As Integer = 32
        moveBar = New Rectangle(Me.Width - 168, 10, 160, toolbarButtonSize + (buttonMargin * 2))
        SelectToggle.Bounds = New Rectangle(moveBar.X + buttonMargin, moveBar.Y + buttonMargin, toolbarButtonSize, toolbarButtonSize)
        BorderSelectToggle.Bounds = New Rectangle(SelectToggle.Bounds.Right + (buttonMargin * 2), moveBar.Y + buttonMargin, toolbarButtonSize, toolbarButtonSize)
        PanToggle.Bounds = New Rectangle(BorderSelectToggle.Bounds.Right + (buttonMargin * 2), moveBar.Y + buttonMargin, toolbarButtonSize, toolbarButtonSize)
        ZoomToggle.Bounds = New Rectangle(PanToggle.Bounds.Right + (buttonMargin * 2), moveBar.Y + buttonMargin, toolbarButtonSize, toolbarButtonSize)
    End Sub

#Region "Selection Functions"
    ''' <summary>
    ''' Raises SelectionChanged with the list and then marks the containers, so listeners see the
    ''' new list before the containers are updated.
    ''' </summary>
    Private Sub selectGroups(ByVal lst As List(Of Guid))
        RaiseEvent SelectionChanged(lst)
        Me.groupContainers.setSelectionList(lst)
    End Sub

    ''' <summary>
    ''' Selects children of the currently selected group.
    ''' </summary>
    Private Sub selectChildren(sender As Object, e As EventArgs)


        If (Not Me.multiSelect) Then
            Me.selected.Clear()
            Me.groupContainers.clearSelected()
        End If

        For Each g In Me.showManager.selectedGroups
            If g.getChildCount > 0 Then

                For n = 0 To g.getChildCount - 1
                    Me.selected.Add(g.getChild(n).getID)
                Next
            Else
                Me.selected.Add(g.getID)
            End If
        Next


        Me.selectGroups(Me.selected)

    End Sub

    ''' <summary>
    ''' Overload with no arguments for callers that have no menu event, forwarding to the handler
    ''' with Nothing for both arguments.
    ''' </summary>
    Sub SelectBottom()
        SelectBottom(Nothing, Nothing)
    End Sub


    ''' <summary>
    ''' For each group in showManager.selectedGroups, getBottomMostChildren fills a fresh list, and
    ''' the IDs in it are appended to the selection.
    ''' </summary>
    Private Sub SelectBottom(sender As Object, e As EventArgs)


        If (Not Me.multiSelect) Then
            Me.selected.Clear()
            Me.groupContainers.clearSelected()
        End If

        For Each g In Me.showManager.selectedGroups
            Dim bottomGroups As New List(Of Group)
            g.getBottomMostChildren(bottomGroups)
            For Each b In bottomGroups
                Me.selected.Add(b.getID)
            Next

        Next


        Me.selectGroups(Me.selected)

    End Sub

    ''' <summary>
    ''' OrderBy computes one random key per ID and sorts by those keys, which shuffles the order. It
    ''' returns a new list, so `selected` now refers to a different instance from the one earlier
    ''' SelectionChanged handlers received.
    ''' </summary>
    Private Sub shuffleSelection(sender As Object, e As EventArgs)
        Dim bc As New Random
        Me.selected = Me.selected.OrderBy(Of Integer)(Function(g) bc.Next).ToList
        Me.selectGroups(Me.selected)
    End Sub

    ''' <summary>
    ''' Reverses the list in place, so references handed out earlier see the new order.
    ''' </summary>
    Private Sub reverseSelection(sender As Object, e As EventArgs)
        Me.selected.Reverse()
        Me.selectGroups(Me.selected)
    End Sub

    ''' <summary>
    ''' The reference is the adjusted container's group, and it must be a fixture (it must have a
    ''' profile) or nothing happens. First every bottom-level group in the whole show that matches
    ''' on paramater is collected; then, when filter is given, only those that also match on filter
    ''' are added. For example, paramater "Profile" with filter "Color" selects fixtures that have
    ''' the reference's profile name and also its color. An unrecognised paramater or filter adds
    ''' nothing, but the selection is still cleared (unless addToSelection) and the event still
    ''' raised.
    ''' </summary>
    Public Sub SelectByParameter(ByVal paramater As String, ByVal addToSelection As Boolean, Optional ByVal filter As String = Nothing)
        If (Not Me.adjustmentGroup.container Is Nothing) Then
            If (Not Me.adjustmentGroup.container.Group Is Nothing) Then
                If (Not Me.adjustmentGroup.container.Group.getProfile Is Nothing) Then
                    If (Not addToSelection) Then
                        Me.selected.Clear()
                        Me.groupContainers.clearSelected()
                    End If

                    Dim allGroups As New List(Of Group)
                    Me.showManager.groups.getBottomMostChildren(allGroups)
                    Dim groups As New List(Of Group)

                    For Each g In allGroups
                        If paramater = "Intensity" Then
                            If g.getIntensity = Me.adjustmentGroup.container.Group.getIntensity Then
                                groups.Add(g)
                            End If
                        ElseIf paramater = "Color" Then
                            If g.getColor = Me.adjustmentGroup.container.Group.getColor Then
                                groups.Add(g)
                            End If
                        ElseIf paramater = "Profile" Then
                            ' Profiles match by name, so separate Profile instances that carry the
                            ' same name count as equal.
                            If g.getProfile IsNot Nothing AndAlso g.getProfile.Name = Me.adjustmentGroup.container.Group.getProfile.Name Then
                                groups.Add(g)
                            End If
                        End If
                    Next
                    If filter IsNot Nothing Then
                        For Each g In groups
                            If filter = "Intensity" Then
                                If g.getIntensity = Me.adjustmentGroup.container.Group.getIntensity Then
                                    selected.Add(g.getID)
                                End If
                            ElseIf filter = "Color" Then
                                If g.getColor = Me.adjustmentGroup.container.Group.getColor Then
                                    selected.Add(g.getID)
                                End If
                            ElseIf filter = "Profile" Then
                                If g.getProfile IsNot Nothing AndAlso g.getProfile.Name = Me.adjustmentGroup.container.Group.getProfile.Name Then
                                    selected.Add(g.getID)
                                End If
                            End If
                        Next
                    Else
                        For Each g In groups
                            Me.selected.Add(g.getID)
                        Next
                    End If


                    Me.selectGroups(Me.selected)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Context-menu version of SelectByParameter without a second filter. Shift or Ctrl decides
    ''' whether the existing selection is kept, and the menu item's Text picks the attribute to
    ''' compare with the adjusted fixture.
    ''' </summary>
    Private Sub selectBy(sender As Object, e As EventArgs)
        If Me.adjustmentGroup.container IsNot Nothing AndAlso Me.adjustmentGroup.container.Group IsNot Nothing AndAlso Me.adjustmentGroup.container.Group.getProfile IsNot Nothing Then

            If (Not Me.multiSelect) Then
                Me.selected.Clear()
                Me.groupContainers.clearSelected()
            End If
            Dim mItem As MenuItem = sender
            Dim allGroups As New List(Of Group)
            Me.showManager.groups.getBottomMostChildren(allGroups)

            For Each g In allGroups
                If mItem.Text = "Intensity" Then
                    If g.getIntensity = Me.adjustmentGroup.container.Group.getIntensity Then
                        selected.Add(g.getID)
                    End If
                ElseIf mItem.Text = "Color" Then
                    If g.getColor = Me.adjustmentGroup.container.Group.getColor Then
                        selected.Add(g.getID)
                    End If
                ElseIf mItem.Text = "Profile" Then
                    If g.getProfile IsNot Nothing AndAlso g.getProfile.Name = Me.adjustmentGroup.container.Group.getProfile.Name Then
                        selected.Add(g.getID)
                    End If
                End If
            Next


            Me.selectGroups(Me.selected)
        End If


    End Sub
#End Region

    ''' <summary>
    ''' Sorts the adjusted container's children by their drawn position and passes the resulting ID
    ''' order to reorderChildren. "Left to Right" sorts by Y, then X, which gives rows in reading
    ''' order. With children at (0,0), (50,0) and (0,40) it yields (0,0), (50,0), (0,40), while "Top
    ''' to Bottom" yields (0,0), (0,40), (50,0). Rows are grouped only by identical Y values, and
    ''' OrderBy builds a new list, so the container's own children list keeps its order.
    ''' </summary>
    Private Sub orderGroupChildren(sender As Object, e As EventArgs)
        Dim mItem As MenuItem = sender
        Dim children As List(Of groupContainer) = Me.adjustmentGroup.container.children

        If mItem.Text = "Left to Right" Then
            children = children.OrderBy(Function(c) c.asDrawnBounds.Y).ThenBy(Function(c) c.asDrawnBounds.X).ToList
        ElseIf mItem.Text = "Right to Left" Then
            children = children.OrderBy(Function(c) c.asDrawnBounds.Y).ThenByDescending(Function(c) c.asDrawnBounds.X).ToList
        ElseIf mItem.Text = "Top to Bottom" Then
            children = children.OrderBy(Function(c) c.asDrawnBounds.X).ThenBy(Function(c) c.asDrawnBounds.Y).ToList
        ElseIf mItem.Text = "Bottom to Top" Then
            children = children.OrderBy(Function(c) c.asDrawnBounds.X).ThenByDescending(Function(c) c.asDrawnBounds.Y).ToList
        End If

        Dim childGuids As New List(Of Guid)

        For Each c In children
            childGuids.Add(c.Group.getID)
        Next

        Me.adjustmentGroup.container.Group.reorderChildren(childGuids)
        Me.showManager.files.save(False, True, False, False, True, "Groups Reordered")
    End Sub

    ''' <summary>
    ''' Appends IDs that are not already present, keeping the existing order, then resolves every
    ''' selected ID with findByID and hands the groups to setSelection. setSelection rebuilds
    ''' `selected` in that same order, skips IDs that findByID returns Nothing for, and makes the
    ''' last group's container the adjustment target.
    ''' </summary>
    Public Sub AddSelected(ByVal lst As List(Of Guid))
        For Each g In lst
            Dim found As Boolean = False
            For Each group In Me.selected
                If g = group Then found = True
            Next
            If Not found Then Me.selected.Add(g)
        Next

        Dim groups As New List(Of Group)
        For n = 0 To Me.selected.Count - 1
            groups.Add(Me.showManager.groups.findByID(Me.selected(n)))
        Next

        Me.setSelection(groups)


    End Sub

    ''' <summary>
    ''' Removes the first matching entry for each ID. The Exit For is needed because changing a List
    ''' during For Each makes the enumerator throw on its next step.
    ''' </summary>
    Public Sub RemoveSelected(ByVal lst As List(Of Guid))
        For Each g In lst
            For Each group In Me.selected
                If g = group Then
                    Me.selected.Remove(group)
                    Exit For
                End If
            Next
        Next

        Dim groups As New List(Of Group)
        For n = 0 To Me.selected.Count - 1
            groups.Add(Me.showManager.groups.findByID(Me.selected(n)))
        Next

        Me.setSelection(groups)

    End Sub

    ''' <summary>
    ''' setSelection with an empty list clears the container marks and raises SelectionChanged;
    ''' adjustmentGroup is left as it was.
    ''' </summary>
    Public Sub clearSelected()
        Me.selected.Clear()
        Dim g As New List(Of Group)
        Me.setSelection(g)
    End Sub

    ''' <summary>
    ''' Opens a non-modal fixture dialog with an empty address list. The result comes back through
    ''' HandleFixtureDialog, which reads adjustmentGroup when the dialog returns, so the fixture
    ''' goes into whatever container is adjusted at that moment. FinishedAdding then triggers the
    ''' save and cue rebuild.
    ''' </summary>
    Private Sub addFixture(sender As Object, e As EventArgs)
        If Not IsNothing(Me.adjustmentGroup) Then
            If Not IsNothing(Me.adjustmentGroup.container.Group) Then
                Dim list As New List(Of Output.UniverseAddress)
                Dim dialog As New fixtureDialog(list, Me.showManager, "", False)
                AddHandler dialog.DialogReturn, AddressOf HandleFixtureDialog
                AddHandler dialog.ReloadProfiles, AddressOf ReloadProfile
                AddHandler dialog.FinishedAdding, AddressOf finishedAdding
                dialog.Show()
            End If
        End If

    End Sub

    ''' <summary>
    ''' Asks for a name and grid size, starting from the last size used (4x4 at first). Each pass
    ''' creates a fresh Group and container and asks the parent grid for the first free 1x1 cell. On
    ''' success the group is attached, its inner grid gets the chosen columns and rows, the size is
    ''' remembered, edit mode is switched on and the show is saved. When there is no room the user
    ''' can resize the parent through editGroup and the loop tries again; answering No ends the loop
    ''' without adding anything.
    ''' </summary>
    Private Sub addGroup(sender As Object, e As EventArgs)
        If Not IsNothing(Me.adjustmentGroup) Then
            Dim parentGroup As Group = Me.adjustmentGroup.container.Group
            Dim d As New GroupDialog("", Me.lastGroupSize.Width, Me.lastGroupSize.Height)

            If d.ShowDialog = Windows.Forms.DialogResult.OK Then
                Dim n As String = d.Value

                While True
                    Dim g As New Group(n, Me.effects)
                    Dim newContainer As New groupContainer(g, New Rectangle(0, 0, 0, 0), Me.adjustmentGroup.container)
                    ' A returned X of -1 means no free cell was found; any other value is the cell
                    ' where the new container was placed.
                    Dim pos As Point = Me.adjustmentGroup.container.grid.setFirstAvailableField(newContainer, 1, 1)
                    If pos.X <> -1 Then
                        parentGroup.addChild(g)
                        newContainer.gridFootprint = New Rectangle(pos.X, pos.Y, 1, 1)
                        newContainer.grid.setSize(d.Columns, d.Rows)
                        Me.lastGroupSize.Width = d.Columns
                        Me.lastGroupSize.Height = d.Rows
                        newContainer.setEdit(True)
                        Me.adjustmentGroup.container.children.Add(newContainer)
                        Me.showManager.files.save(False, True, False, False, True, "Group Added")
                        Return
                    Else

                        Dim popup As MsgBoxResult = MsgBox("There is not enough room in this group, would you like to adjust it's size?", MsgBoxStyle.YesNo)
                        If popup = MsgBoxResult.Yes Then
                            Me.editGroup(Me, New EventArgs)
                        Else
                            Exit While
                        End If
                    End If
                End While

            End If
        End If

    End Sub

    ''' <summary>
    ''' Requires adjustmentGroup to hold a container, because its grid size is read before any
    ''' check, and it acts only when `selected` is not empty. A plain group gets a modal dialog for
    ''' its name and grid size. A fixture is stored in editFixtureGroup and gets a non-modal fixture
    ''' dialog prefilled from its profile, whose DialogReturn comes back to HandleFixtureDialog with
    ''' edit set to True.
    ''' </summary>
    Private Sub editGroup(sender As Object, e As EventArgs)

        newGroupColumns = Me.adjustmentGroup.container.grid.Columns
        newGroupRows = Me.adjustmentGroup.container.grid.Rows


        'Make sure there's something selected
        If Me.selected.Count > 0 Then
            Dim group As Group = Me.adjustmentGroup.container.Group

            If Not IsNothing(group) Then
                Dim prf As Profile = group.getProfile
                'Make sure we're not trying to edit a fixture
                If IsNothing(prf) Then

                    Dim d As New GroupDialog(group.getName, Me.adjustmentGroup.container.grid.Columns, Me.adjustmentGroup.container.grid.Rows)
                    d.TopMost = True
                    If d.ShowDialog = Windows.Forms.DialogResult.OK Then
                        Dim n As String = d.Value
                        ' The name is applied even when the resize below is refused.
                        group.setName(n)
                        ' canResize refuses sizes that would cut off occupied cells, so shrinking
                        ' a grid that still holds children there shows the message and leaves the
                        ' size unchanged.
                        If Me.adjustmentGroup.container.grid.canResize(d.Columns, d.Rows) Then
                            Me.adjustmentGroup.container.grid.setSize(d.Columns, d.Rows)
                            Me.showManager.files.save(False, True, False, False, True, "Group Modified")
                        Else
                            MsgBox("This group can't resize to " & d.Columns & "x" & d.Rows & ". The adjusted space is occupied.")
                        End If
                    End If
                Else

                    'We're editing a fixture
                    Me.editFixtureGroup = group
                    Dim path As String = prf.getPath
                    Dim dialog As New fixtureDialog(prf.getAddressList, Me.showManager, path, True)
                    dialog.invertPan = prf.invertPan
                    dialog.invertTilt = prf.invertTilt
                    dialog.radPatched.Checked = prf.isPatched
                    dialog.radUnpatched.Checked = Not prf.isPatched
                    dialog.txtName.Text = group.getName
                    AddHandler dialog.DialogReturn, AddressOf HandleFixtureDialog
                    AddHandler dialog.ReloadProfiles, AddressOf ReloadProfile
                    dialog.Show()
                End If
            End If

        End If
    End Sub

    Private Sub ReloadProfile(ByVal prf As String)
        Me.showManager.groups.reloadProfile(prf)
    End Sub

    ''' <summary>
    ''' Called when a fixture dialog returns. With edit False it adds a new fixture group under the
    ''' adjusted group, but only if that parent is not itself a fixture. With edit True it replaces
    ''' the profile of editFixtureGroup, which editGroup set, and saves. The profile file is loaded
    ''' from the "profiles\" folder joined with the returned profile name.
    ''' </summary>
    Private Sub HandleFixtureDialog(ByVal profile As String, ByVal addresses As List(Of Output.UniverseAddress), ByVal name As String, ByVal edit As Boolean, ByVal invertPan As Boolean, ByVal invertTilt As Boolean, ByVal patched As Boolean)
        Dim parentGroup As Group = Me.adjustmentGroup.container.Group

        If Not IsNothing(parentGroup) Then
            If Not edit Then

                'Make sure we don't try to add a fixture to a group that's already patched
                Dim patch As Profile = parentGroup.getProfile
                If IsNothing(patch) Then

                    Dim newGroup As New Group(name, Me.effects)
                    Dim g As New Profile(Me.outputClass, "profiles\" & profile)
                    g.setAddressList(addresses)
                    g.invertPan = invertPan
                    g.invertTilt = invertTilt
                    g.isPatched = patched
                    newGroup.setProfile(g)

                    Dim newContainer As New groupContainer(newGroup, New Rectangle(0, 0, 0, 0), Me.adjustmentGroup.container)
                    
                    Dim pos As Point = Me.adjustmentGroup.container.grid.setFirstAvailableField(newContainer, 1, 1)
                    ' A fixture's inner grid is a single cell.
                    newContainer.grid.setSize(1, 1)
                    ' The add path does not save here; finishedAdding, raised by the dialog,
                    ' performs the "Fixture Added" save.
                    If pos.X > -1 Then
                        newContainer.gridFootprint.Location = pos
                        newContainer.gridFootprint.Width = 1
                        newContainer.gridFootprint.Height = 1
                        newContainer.setEdit(True)
                        Me.adjustmentGroup.container.children.Add(newContainer)
                        parentGroup.addChild(newGroup)
                        parentGroup.updateAttributes()
                    Else
                        Dim popup As MsgBoxResult = MsgBox("There is not enough room in this group, would you like to adjust it's size?", MsgBoxStyle.YesNo)
                        If popup = MsgBoxResult.Yes Then
                            ' After the user resizes the parent, the method calls itself with the
                            ' same arguments, so the placement is retried and the prompt repeats
                            ' until a cell is free or the user answers No.
                            Me.editGroup(Me, New EventArgs)
                            HandleFixtureDialog(profile, addresses, name, edit, invertPan, invertTilt, patched)
                        End If
                    End If
                End If
            Else

                ' Edits the group captured by editGroup, not the adjusted container, although the
                ' parent null check above still reads adjustmentGroup.
                Dim g As Group = Me.editFixtureGroup
                Dim prfl As New Profile(Me.outputClass, "profiles\" & profile)

                g.setName(name)

                prfl.setAddressList(addresses)
                prfl.invertPan = invertPan
                prfl.invertTilt = invertTilt
                prfl.isPatched = patched
                g.setProfile(prfl)
                g.updateAttributes()

                Me.showManager.files.save(False, True, False, False, True, "Fixture Modified")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Saves, then walks the first-child chain of the cue tree and sets rebuilding on each cue
    ''' along it, but not on the root. For root, then A, then B, A and B are flagged. RebuildCues is
    ''' raised last.
    ''' </summary>
    Private Sub finishedAdding()
        Me.showManager.files.save(False, True, False, False, True, "Fixture Added")

        Dim c As Cue = Me.showManager.cues

        While c.getChildCount > 0
            c = c.getChild(0)
            c.rebuilding = True
        End While

        RaiseEvent RebuildCues(Nothing, False)

    End Sub

    ''' <summary>
    ''' Only Yes proceeds; No and Cancel do nothing. ButtonPress with Delete and the current
    ''' selection goes first so listeners can remove the groups from the data. Then the containers
    ''' are updated: a container with a parent has the selected children removed, while the root has
    ''' all of its children and its whole grid cleared.
    ''' </summary>
    Private Sub deleteGroup(sender As Object, e As EventArgs)
        Dim r = MsgBox("Are you sure?", MsgBoxStyle.YesNoCancel)
        If r = MsgBoxResult.Yes Then
            RaiseEvent ButtonPress(ButtonType.Delete, Me.selected)

            'checking to see if it can be deleted at all:
            If Not IsNothing(Me.adjustmentGroup.container.Parent) Then
                Me.groupContainers.deleteSelected()
            Else
                Me.groupContainers.children.Clear()
                Me.groupContainers.grid.clearRegion(0, 0, Me.groupContainers.grid.Columns, Me.groupContainers.grid.Rows)
            End If

        End If
    End Sub

    ''' <summary>
    ''' The child IDs are read from the Group before the containers and grid are cleared, and
    ''' ButtonPress with Delete is raised last with those IDs.
    ''' </summary>
    Private Sub deleteGroupContents(sender As Object, e As EventArgs)

        Dim r = MsgBox("Are you sure you want to delete the contents of this group?", MsgBoxStyle.YesNoCancel)
        If r = MsgBoxResult.Yes Then

            Dim gids As New List(Of Guid)
            With Me.adjustmentGroup.container
                For n = 0 To .Group.getChildCount - 1
                    gids.Add(.Group.getChild(n).getID)
                Next
                .children.Clear()
                .clearGrid()
                RaiseEvent ButtonPress(ButtonType.Delete, gids)
            End With
        End If

    End Sub


    ''' <summary>
    ''' The root container writes its state into the list, which is returned to the base container.
    ''' </summary>
    Public Overrides Function getState() As List(Of Container.nameValuePair)
        Dim l As New List(Of nameValuePair)
        Me.groupContainers.getState(l)
        Return l
    End Function
    ''' <summary>
    ''' The grid is cleared before the state is applied so that old cell claims do not block the
    ''' restored layout, and Invalidate asks for a repaint.
    ''' </summary>
    Public Overrides Sub setState(state As List(Of Container.nameValuePair))
        Me.groupContainers.clearGrid()
        Me.groupContainers.setState(state)
        Me.Invalidate()
    End Sub

    ''' <summary>
    ''' Replaces the root container with a new one built from the current group tree and the panel
    ''' size, creates its children and refits the view. The worker thread reads this field, so it
    ''' starts drawing from the new root.
    ''' </summary>
    Public Sub buildGroups()

        Me.groupContainers = New groupContainer(Me.showManager.groups, New Rectangle(0, 0, Me.Width, Me.Height), Nothing)
        Me.groupContainers.createChildren()
        Me.homeDispay()
    End Sub

    ''' <summary>
    ''' Replaces `selected` with the IDs of the non-null groups, in the given order, and marks the
    ''' containers. With a non-empty list the last group's container becomes the adjustment target
    ''' with hit type none. SelectionChanged is raised in both branches.
    ''' </summary>
    Public Sub setSelection(ByVal sel As List(Of Group))
        Me.selected.Clear()

        If sel.Count > 0 Then
            For n = 0 To sel.Count - 1
                If Not IsNothing(sel(n)) Then
                    Me.selected.Add(sel(n).getID)
                End If
            Next

            Me.groupContainers.clearSelected()
            Me.groupContainers.setSelectionList(Me.selected)
            Dim hTest As New groupContainer.hitTestReturn
            hTest.container = Me.groupContainers.findByGroup(sel(sel.Count - 1))
            hTest.type = groupContainer.hitType.none
            Me.adjustmentGroup = hTest
        Else
            Me.groupContainers.clearSelected()
        End If
        RaiseEvent SelectionChanged(Me.selected)
    End Sub


#Region "Form Overrides"

    ''' <summary>
    ''' Asks the worker to stop. Its loop checks CancellationPending on each pass, so it ends after
    ''' at most one more BuildDraw and sleep.
    ''' </summary>
    Private Sub groupsPanel_Disposed(sender As Object, e As EventArgs) Handles Me.Disposed
        Me.buildThread.CancelAsync()
    End Sub

    ''' <summary>
    ''' Plus and minus zoom by 10% of the current value, so the steps do not cancel out: 1.0 becomes
    ''' 1.1 and then 0.99. Enter toggles edit mode, and M turns on the faster pan until the key is
    ''' released.
    ''' </summary>
    Private Sub groupsPanel_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        If e.KeyCode = Keys.M Then
            Me.bMove = True
            Windows.Forms.Cursor.Current = Cursors.Hand
        ElseIf e.KeyCode = Keys.Add Or e.KeyCode = Keys.Oemplus Then
            zoom += zoom * 0.1F
        ElseIf e.KeyCode = Keys.Subtract Or e.KeyCode = Keys.OemMinus Then
            zoom -= zoom * 0.1F
        ElseIf e.KeyCode = Keys.Enter Then
            Me.setEditMode()
        End If

        If e.Alt Then
        End If
    End Sub



    ''' <summary>
    ''' B toggles between bounding-box and selection mode, S forces selection mode, and Home refits
    ''' the view. These keys change selectionMode without updating the toggle buttons.
    ''' </summary>
    Private Sub groupsPanel_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyUp
        If e.Alt Then
        End If

        If e.KeyCode = Keys.M Then
            Me.bMove = False
            Windows.Forms.Cursor.Current = Cursors.Arrow
        ElseIf e.KeyCode = Keys.B Then
            If Me.selectionMode <> selectModes.boundingbox Then
                Me.selectionMode = selectModes.boundingbox
                Windows.Forms.Cursor.Current = Cursors.Cross
            Else
                Me.selectionMode = selectModes.selection
                Windows.Forms.Cursor.Current = Cursors.Arrow
            End If
        ElseIf e.KeyCode = Keys.S Then
            Me.selectionMode = selectModes.selection
            Windows.Forms.Cursor.Current = Cursors.Arrow
        End If
        If e.KeyCode = Keys.Home Then
            Me.homeDispay()
        End If
    End Sub

    ''' <summary>
    ''' When containers are selected, every one of them is set to the opposite of the adjusted
    ''' container's edit flag, so a mixed group ends up in one state. When nothing is selected the
    ''' root's edit flag is toggled instead. Nothing happens without an adjusted container.
    ''' </summary>
    Private Sub setEditMode()
        If Not Me.adjustmentGroup.container Is Nothing Then

            Dim selectedChildrenList As New List(Of groupContainer)
            Me.groupContainers.getSelectedChildren(selectedChildrenList)

            If selectedChildrenList.Count > 0 Then

                Dim edit As Boolean = Not Me.adjustmentGroup.container.edit
                For n = 0 To selectedChildrenList.Count - 1
                    selectedChildrenList(n).setEdit(edit)
                Next
            Else


                Me.groupContainers.setEdit(Not Me.groupContainers.edit)
            End If
            Me.showManager.files.save(False, False, False, False, True, "Group Edit Mode Set")

        End If
    End Sub

    Private Sub homeDispay()
        ' Fits the axis with the smaller panel-to-content ratio, with a 10 percent margin. For a
        ' panel of 800x600 and bounds of 1000x500 the ratios are 0.8 and 1.2, so zoom = 800 /
        ' 1000 * 0.9 = 0.72.
        If Me.Width / Me.groupContainers.Bounds.Width < Me.Height / Me.groupContainers.Bounds.Height Then
            Me.zoom = Me.Width / Me.groupContainers.Bounds.Width * 0.9F
        Else
            Me.zoom = Me.Height / Me.groupContainers.Bounds.Height * 0.9F
        End If

        ' CInt rounds the bounds origin to a whole number before storing it in the float center.
        Me.center.X = CInt(Me.groupContainers.Bounds.X)
        Me.center.Y = CInt(Me.groupContainers.Bounds.Y)

        Me.groupContainers.updatePanelBounds(Bounds)
    End Sub

    ''' <summary>
    ''' A plain left click clears the selection first; Shift or Ctrl keeps it. A hit with any button
    ''' except middle selects the container, and a left click on a container that is already
    ''' selected deselects it instead. The hit, including which part was struck, becomes
    ''' adjustmentGroup, and a miss sets it to Nothing.
    ''' </summary>
    Private Sub selectionToolMouseDown(e As System.Windows.Forms.MouseEventArgs)
        If (Not Me.multiSelect) And (e.Button = Windows.Forms.MouseButtons.Left) Then
            Me.groupContainers.clearSelected()
            Me.selected.Clear()
        End If
        Me.groupContainers.setDragOffset(e.Location)
        Dim htest = Me.groupContainers.hitTest(e.Location, False, False)
        If ((Not IsNothing(htest.container)) And (Not e.Button = Windows.Forms.MouseButtons.Middle)) Then

            If Not Me.selected.Contains(htest.container.Group.getID) Then
                htest.container.selected = True
                Me.selected.Add(htest.container.Group.getID)
            Else
                If e.Button = Windows.Forms.MouseButtons.Left Then
                    htest.container.selected = False
                    Me.selected.Remove(htest.container.Group.getID)
                End If
            End If

            Me.adjustmentGroup = htest
            If e.Button = Windows.Forms.MouseButtons.Left Then
                If Not IsNothing(htest.container.Parent) Then
                    ' dragOffset is the parent's dragOffset minus the child's footprint origin.
                    ' With (5,3) and a footprint at (4,2) it is (1,1). MouseMove subtracts it from
                    ' the hovered cell to get the new footprint origin.
                    Me.dragOffset = New Point(htest.container.Parent.dragOffset.X - htest.container.gridFootprint.X, htest.container.Parent.dragOffset.Y - htest.container.gridFootprint.Y)
                End If
            ElseIf e.Button = Windows.Forms.MouseButtons.Right Then
                If Me.adjustmentGroup.container.edit Then
                    ' Add Fixture and Delete Contents are enabled only for groups without a
                    ' profile, since fixtures cannot hold children.
                    Me.contextEdit.MenuItems(0).Enabled = Me.adjustmentGroup.container.Group.getProfile Is Nothing
                    Me.contextEdit.MenuItems(4).Enabled = Me.adjustmentGroup.container.Group.getProfile Is Nothing
                    If Me.formActive Then
                        Me.contextEdit.Show(Me, e.Location)
                    End If
                Else

                    If Me.formActive Then
                        Me.contextSelect.Show(Me, e.Location)
                    End If
                End If

                RaiseEvent SelectionChanged(Me.selected)

            End If
        Else
            'group isn't dragging, clear selection
            Me.adjustmentGroup = Nothing
        End If


        ' Raised on every press, so a right-click hit raises SelectionChanged twice.
        RaiseEvent SelectionChanged(Me.selected)
    End Sub

    Private Sub selectionToolMouseUp(e As System.Windows.Forms.MouseEventArgs)

    End Sub

    ''' <summary>
    ''' Starts a rubber-band selection; Paint draws the band from borderStart to the cursor while
    ''' borderDragging is True.
    ''' </summary>
    Private Sub borderSelectMouseDown(e As System.Windows.Forms.MouseEventArgs)
        borderDragging = True
        borderStart = e.Location
    End Sub

    ''' <summary>
    ''' Normalises the two corners into a positive rectangle. A start of (100,50) and release at
    ''' (40,80) give X 40, width 60, Y 50, height 30. A left drag adds every contained group and
    ''' makes the last one the adjustment target; any other button removes contained groups and
    ''' keeps the rest. Container marks are always cleared and then reapplied from `selected`.
    ''' </summary>
    Private Sub borderSelectMouseUp(e As System.Windows.Forms.MouseEventArgs)
        borderDragging = False
        Dim borderRectangle As RectangleF = New RectangleF()
        If borderStart.X > e.X Then
            borderRectangle.X = e.X
            borderRectangle.Width = borderStart.X - e.X
        Else
            borderRectangle.X = borderStart.X
            borderRectangle.Width = e.X - borderStart.X
        End If
        If borderStart.Y > e.Y Then
            borderRectangle.Y = e.Y
            borderRectangle.Height = borderStart.Y - e.Y
        Else
            borderRectangle.Y = borderStart.Y
            borderRectangle.Height = e.Y - borderStart.Y
        End If

        Dim containers As New List(Of groupContainer)
        Me.groupContainers.getContainedByRectangle(borderRectangle, containers)
        Dim selectedGroups As New List(Of Guid)

        'In the event that the control is not pressed, remove all existing selections
        If (Not Me.multiSelect) And (e.Button = Windows.Forms.MouseButtons.Left) Then
            Me.selected.Clear()
        End If
        Me.groupContainers.clearSelected()

        For Each container As groupContainer In containers
            If e.Button = Windows.Forms.MouseButtons.Left Then
                Me.selected.Add(container.Group.getID)
                Me.adjustmentGroup.container = container
            Else
                Me.selected.Remove(container.Group.getID)
            End If
        Next

        Me.groupContainers.setSelectionList(Me.selected)

        RaiseEvent SelectionChanged(Me.selected)

    End Sub

    Private Sub zoomMouseDown(e As System.Windows.Forms.MouseEventArgs)
    End Sub

    ''' <summary>
    ''' Left click zooms in by 20% of the current value and right click zooms out by 20%, so in
    ''' followed by out goes from 1.0 to 1.2 to 0.96.
    ''' </summary>
    Private Sub zoomMouseUp(e As System.Windows.Forms.MouseEventArgs)
        If e.Button = Windows.Forms.MouseButtons.Left Then
            zoom += zoom * 0.2F
        ElseIf e.Button = Windows.Forms.MouseButtons.Right Then
            zoom -= zoom * 0.2F
        End If
        Dim click As New PointF(e.X - Me.center.X, e.Y - Me.center.Y)

    End Sub

    Private Sub panMouseDown(e As System.Windows.Forms.MouseEventArgs)

    End Sub
    Private Sub panMouseUp(e As System.Windows.Forms.MouseEventArgs)

    End Sub


    ''' <summary>
    ''' dragStart is recorded first so the first MouseMove delta is measured from the press point.
    ''' Toolbar buttons are checked in order, and the first hit runs its action and skips the tool
    ''' dispatch. Presses on the move bar are left to the toggle controls.
    ''' </summary>
    Private Sub groupsPanel_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseDown

        Me.dragStart = e.Location

        If Me.toolbar.Contains(e.Location) Then
            Dim bounds As Rectangle = Me.buttons(0).bounds
            If bounds.Contains(e.Location) Then
                homeDispay()
                Exit Sub
            End If

            bounds = Me.buttons(1).bounds
            If bounds.Contains(e.Location) Then
                RaiseEvent releaseGroups()
                Exit Sub
            End If

            bounds = Me.buttons(2).bounds
            If bounds.Contains(e.Location) Then
                setEditMode()
                Exit Sub
            End If

            bounds = Me.buttons(3).bounds
            If bounds.Contains(e.Location) Then
                RaiseEvent ButtonPress(ButtonType.Hold, Me.selected)
                Exit Sub
            End If


        ElseIf Me.moveBar.Contains(e.Location) Then

        Else
            Select Case Me.selectionMode
                Case selectModes.selection
                    selectionToolMouseDown(e)
                Case selectModes.boundingbox
                    borderSelectMouseDown(e)
                Case selectModes.pan
                    panMouseDown(e)
                Case selectModes.zoom
                    zoomMouseDown(e)
            End Select

        End If


    End Sub

    Private Sub groupsPanel_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseMove
        ' Delta is the previous position minus the current one, divided by zoom, so it is in
        ' content units and opposite to the mouse motion. At zoom 2, moving from (100,100) to
        ' (110,100) gives (-5,0), so center.X drops by 5, or by 20 with M held.
        Dim delta As New PointF((Me.dragStart.X - e.X) / Me.zoom, ((Me.dragStart.Y - e.Y) / Me.zoom))

        Me.dragStart = New PointF(e.X, e.Y)

        If Me.selectionMode = selectModes.boundingbox Then
            Me.Cursor = Cursors.Cross

        ElseIf Me.selectionMode = selectModes.pan Then

            ' Each tool cursor is built once from its resource handle and cached in a field, then
            ' reused on later moves.
            If Me.panCursor Is Nothing Then
                Me.panCursor = New Cursor(New Cursor(My.Resources.MoveCursor.Handle).CopyHandle())
            End If
            Me.Cursor = Me.panCursor
        ElseIf Me.selectionMode = selectModes.zoom Then
            If Me.zoomCursor Is Nothing Then
                Me.zoomCursor = New Cursor(New Cursor(My.Resources.ZoomCursor.Handle).CopyHandle())
            End If
            Me.Cursor = Me.zoomCursor
        Else
            Me.Cursor = Cursors.Default
        End If

        ' Middle-button dragging pans in any mode; left-button dragging pans only with the pan
        ' tool.
        If e.Button = Windows.Forms.MouseButtons.Middle Or (e.Button = Windows.Forms.MouseButtons.Left And Me.selectionMode = selectModes.pan) Then

            If bMove Then
                Me.center.X += delta.X * 4
                Me.center.Y += delta.Y * 4
            Else
                Me.center.X += delta.X
                Me.center.Y += delta.Y
            End If
        ElseIf e.Button = Windows.Forms.MouseButtons.Left Then

            ' Zoom dragging follows the larger axis of the step: a rightward or upward step zooms
            ' in by 4% and any other step zooms out by 4%, once per MouseMove event.
            If bZoom Then
                Dim dragValue As Single

                If Math.Abs(delta.X) > Math.Abs(delta.Y) Then
                    dragValue = -delta.X
                Else
                    dragValue = delta.Y
                End If

                If dragValue > 0 Then
                    zoom += zoom * 0.04F
                Else
                    zoom -= zoom * 0.04F
                End If
            End If

            ' Dragging reshapes the layout only in selection mode and only when the adjusted
            ' container is in edit mode. saveInterface makes MouseUp save the result.
            If ((Not IsNothing(Me.adjustmentGroup.container))) And (Me.selectionMode = selectModes.selection) Then
                If Me.adjustmentGroup.container.edit Then
                    Me.saveInterface = True
                    If (Not IsNothing(Me.adjustmentGroup.container.Parent)) Then

                        'Right, I'm dragging.
                        'I want to know if I can drop myself anywhere at all.
                        Dim hTest As groupContainer.hitTestReturn = Me.groupContainers.hitTest(e.Location, False, False)
                        Dim dragged As groupContainer = Me.adjustmentGroup.container

                        'If the top group isn't adjusting shape
                        If adjustmentGroup.type = groupContainer.hitType.center Then

                            ' When the hit test finds the dragged container itself, the test is
                            ' repeated from its parent, so the container is not taken as its own
                            ' drop target.
                            If hTest.container Is Me.adjustmentGroup.container Then
                                hTest = Me.adjustmentGroup.container.Parent.hitTest(e.Location, False, True)
                            End If


                            If (Not IsNothing(hTest.container)) Then

                                'only move if I'm not moving a group into a child group
                                If (Not dragged.Group.containsChild(hTest.container.Group)) Then

                                    ' The dragged container's cells are cleared first so
                                    ' isRegionAvailable does not count them as occupied. Both
                                    ' branches below claim cells again, at the new position or at
                                    ' the old footprint.
                                    dragged.Parent.grid.clearRegion(dragged.gridFootprint.X, dragged.gridFootprint.Y, dragged.gridFootprint.Width, dragged.gridFootprint.Height)
                                    'check to see if I can drop myself into hTest.group, then drop
                                    If hTest.container.Group.getProfile Is Nothing AndAlso (hTest.container.grid.isRegionAvailable(hTest.gridX - Me.dragOffset.X, hTest.gridY - Me.dragOffset.Y, dragged.gridFootprint.Width, dragged.gridFootprint.Height)) Then
                                        dragged.gridFootprint.X = hTest.gridX - Me.dragOffset.X
                                        dragged.gridFootprint.Y = hTest.gridY - Me.dragOffset.Y
                                        ' Reparenting happens only when the target differs from
                                        ' the current parent. The data group is moved, and the
                                        ' container is moved from the old parent's children list
                                        ' to the new one's.
                                        If (dragged.Group.getParent IsNot hTest.container.Group) Then

                                            dragged.Group.moveToGroup(hTest.container.Group)

                                            dragged.Parent.children.Remove(Me.adjustmentGroup.container)
                                            hTest.container.children.Add(Me.adjustmentGroup.container)


                                        End If

                                        Me.groupContainers.recalculateDepth()
                                        dragged.Parent = hTest.container
                                        dragged.Parent.grid.setField(hTest.gridX - Me.dragOffset.X, hTest.gridY - Me.dragOffset.Y, dragged.gridFootprint.Width, dragged.gridFootprint.Height, Me.adjustmentGroup.container)

                                    Else
                                        dragged.Parent.grid.setField(dragged.gridFootprint.X, dragged.gridFootprint.Y, dragged.gridFootprint.Width, dragged.gridFootprint.Height, Me.adjustmentGroup.container)
                                    End If
                                End If

                            End If
                        Else
                            ' For a resize, the parent grid is hit-tested and adjustBounds gets
                            ' the handle type plus the cell under the cursor, but only when the
                            ' test hits something.
                            hTest = dragged.Parent.hitTest(e.Location, False, True)

                            If hTest.type <> groupContainer.hitType.none Then
                                'Adjust the current bounds defined by dragParent.grid
                                dragged.adjustBounds(Me.adjustmentGroup.type, hTest.gridX, hTest.gridY)

                            End If

                        End If
                    Else
                        ' The root has no parent, so its handles resize the master bounds directly
                        ' by the content-unit delta.
                        If Not Me.adjustmentGroup.type = groupContainer.hitType.center Then
                            Me.adjustmentGroup.container.adjustMasterBounds(Me.adjustmentGroup.type, delta, False)
                        End If

                    End If

                End If

            End If

        Else
            ' With no button held, hovering shows tooltips for the toolbar buttons or name and
            ' fixture details for the group under the cursor.
            If Me.toolbar.Contains(e.Location) Then
                Dim bounds As Rectangle = Me.buttons(0).bounds
                If bounds.Contains(e.Location) Then
                    Me.setToolTip("Home Groups Panel (Home)", e.Location, False) : Exit Sub
                End If

                bounds = Me.buttons(1).bounds
                If bounds.Contains(e.Location) Then
                    Me.setToolTip("Release Selected (R)", e.Location, False) : Exit Sub
                End If

                bounds = Me.buttons(2).bounds
                If bounds.Contains(e.Location) Then
                    Me.setToolTip("Edit Selected (Enter)", e.Location, False) : Exit Sub
                End If

                bounds = Me.buttons(3).bounds
                If bounds.Contains(e.Location) Then
                    Me.setToolTip("Lock Groups", e.Location, False) : Exit Sub
                End If

            Else

                Dim group As groupContainer.hitTestReturn = Me.groupContainers.hitTest(e.Location, True, False)
                If Not IsNothing(group.container) Then


                    Dim p As Profile = group.container.Group.getProfile
                    Dim prfType As String = ""
                    Dim prfAdd As String = ""
                    If (Not IsNothing(p)) Then
                        prfType = "Type: " & p.Name
                        ' Addresses are shown 1-based, and the universe is added only when its
                        ' index is above 0. Universe 1 with address 0 shows "Address:2\1";
                        ' universe 0 with address 9 shows "Address:10".
                        If p.getAddressList.Count > 0 Then
                            If p.getAddressList()(0).Universe > 0 Then
                                prfAdd = "Address:" & (p.getAddressList()(0).Universe + 1) & "\" & (p.getAddressList()(0).Address + 1)
                            Else
                                prfAdd = "Address:" & (p.getAddressList()(0).Address + 1)
                            End If

                        End If
                        Me.setToolTip("Name: " & group.container.Group.getName & vbNewLine & prfType & vbNewLine & prfAdd, e.Location, False)
                    Else
                        Me.setToolTip("Name: " & group.container.Group.getName, e.Location, False)
                    End If
                    ' The same details go into the info bar, separated by spaces. For plain groups
                    ' prfType and prfAdd stay empty.
                    Me.infoString = "Name: " & group.container.Group.getName & "    " & prfType & "    " & prfAdd
                Else
                    Me.infoString = ""
                End If

            End If

        End If

    End Sub

    ''' <summary>
    ''' Tool handlers run only when the release is outside both bars. A release over a bar during a
    ''' rubber-band drag cancels the band without selecting anything.
    ''' </summary>
    Private Sub groupsPanel_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseUp
        If Not Me.moveBar.Contains(e.Location) And Not Me.toolbar.Contains(e.Location) Then
            Select Case Me.selectionMode
                Case selectModes.selection
                    selectionToolMouseUp(e)
                Case selectModes.boundingbox
                    borderSelectMouseUp(e)
                Case selectModes.pan
                    panMouseUp(e)
                Case selectModes.zoom
                    zoomMouseUp(e)
            End Select
        ElseIf Me.borderDragging Then
            Me.borderDragging = False
        End If

        ' A left release saves a pending layout change once and resets the M-pan and zoom-drag
        ' flags and the cursor.
        If e.Button = Windows.Forms.MouseButtons.Left Then

            If Me.saveInterface Then
                Me.saveInterface = False
                Me.showManager.files.save(False, True, False, False, True, "Group UI Change")
            End If

            If Me.bMove Or bZoom Then
                Windows.Forms.Cursor.Current = Cursors.Arrow
                bMove = False
                bZoom = False
            End If

        End If
    End Sub

    ''' <summary>
    ''' Each wheel event zooms by 10% of the current value whatever its Delta size; a positive Delta
    ''' zooms in and zero or negative zooms out.
    ''' </summary>
    Private Sub groupsPanel_MouseWheel(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseWheel
        If e.Delta > 0 Then
            zoom += zoom * 0.1F
        Else
            zoom -= zoom * 0.1F
        End If
        Dim click As New PointF(e.X - Me.center.X, e.Y - Me.center.Y)
    End Sub

    ''' <summary>
    ''' Exceptions while drawing the groups and the bars are logged, and the base paint, rubber band
    ''' and evaluation banner are still drawn after them. The paint timer wraps the whole method.
    ''' </summary>
    Private Sub groupsPanel_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles Me.Paint
        Me.startPaintTimer()
        Try

            ' The first paint fits the view and builds the draw data on the UI thread. After that,
            ' BuildDraw runs here only when the worker is not used.
            If Me.bInitializing Then
                Me.homeDispay()
                Me.groupContainers.BuildDraw(Me.zoom, Me.center, Me.Bounds)
                Me.bInitializing = False
            ElseIf Not Me.bMultiThread Then
                Me.groupContainers.BuildDraw(Me.zoom, Me.center, Me.Bounds)
            End If


            If Me.showManager.settings.simplifyInterface Then
                e.Graphics.SmoothingMode = Drawing2D.SmoothingMode.None
                e.Graphics.CompositingQuality = Drawing2D.CompositingQuality.HighSpeed
                e.Graphics.TextRenderingHint = Drawing.Text.TextRenderingHint.SingleBitPerPixelGridFit
            Else
                e.Graphics.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
                e.Graphics.CompositingQuality = Drawing2D.CompositingQuality.Default
                e.Graphics.TextRenderingHint = Drawing.Text.TextRenderingHint.SystemDefault
            End If

            e.Graphics.Clear(Color.Black)
            Me.groupContainers.Draw(e.Graphics, zoom, center, Me.Bounds)


            ' Bottom info bar 25 px high in black at alpha 160, with the text inset 20 px and
            ' vertically centred.
            Dim bounds As New Rectangle(0, Me.Height - infoBarHeight, Me.Width, infoBarHeight)
            Using infoBrush As New SolidBrush(Color.FromArgb(160, Color.Black))
                e.Graphics.FillRectangle(infoBrush, bounds)
            End Using

            Dim sf As New StringFormat()
            sf.LineAlignment = StringAlignment.Center
            sf.Alignment = StringAlignment.Near
            bounds.X += 20 : bounds.Width -= 20

            Using infoFont As New Font("Arial", 10)
                e.Graphics.DrawString(Me.infoString, infoFont, uiElements.LightText, bounds, sf)
            End Using
            sf.Dispose()

            Dim fillBrush As New SolidBrush(Color.FromArgb(170, Color.Black))
            ' The toolbar height runs from its top to the last button's bottom plus the 7 px
            ' margin. With the default layout that is 203 + 7 - 15 = 195.
            Me.toolbar.Height = Me.buttons(Me.buttons.Count - 1).bounds.Bottom + 7 - Me.toolbar.Y
            uiElements.addRoundedRectangle(Me.toolbar, e.Graphics, fillBrush, Pens.Transparent)
            uiElements.addRoundedRectangle(Me.moveBar, e.Graphics, fillBrush, Pens.Transparent)
            fillBrush.Dispose()

            For n = 0 To Me.buttons.Count - 1
                uiElements.addEmbeddedImage(Me.buttons(n).name, Me.buttons(n).bounds, e.Graphics)
            Next
        Catch ex As Exception
            Log.logError(ex.Message, ex.StackTrace)
        End Try

        MyBase.container_Paint(sender, e)

        ' The band uses the current cursor position in client coordinates, normalised the same way
        ' as in borderSelectMouseUp, and is drawn as a white dashed line of 5 px on and 5 px off.
        If Me.borderDragging Then
            Dim borderRectangle As New RectangleF()
            Dim mousepos As PointF = Me.PointToClient(System.Windows.Forms.Control.MousePosition)
            If Me.borderStart.X > mousepos.X Then
                borderRectangle.X = mousepos.X
                borderRectangle.Width = Me.borderStart.X - mousepos.X
            Else
                borderRectangle.X = Me.borderStart.X
                borderRectangle.Width = mousepos.X - Me.borderStart.X
            End If
            If Me.borderStart.Y > mousepos.Y Then
                borderRectangle.Y = mousepos.Y
                borderRectangle.Height = Me.borderStart.Y - mousepos.Y
            Else
                borderRectangle.Y = Me.borderStart.Y
                borderRectangle.Height = mousepos.Y - Me.borderStart.Y
            End If

            Dim pen As New Pen(Brushes.White, 1)
            pen.DashStyle = Drawing2D.DashStyle.Dash
            pen.DashPattern = New Single() {5, 5}

            e.Graphics.DrawRectangle(pen, borderRectangle.X, borderRectangle.Y, borderRectangle.Width, borderRectangle.Height)
            pen.Dispose()
        End If
        ' A 150x20 banner centred at the top appears only when evaluation mode and output shutoff
        ' are both on.
        If Me.showManager.EvaluationMode And Me.showManager.OutputShutoff Then
            Dim w = 150
            Dim box As New Rectangle(Me.Width / 2 - w / 2, 10, w, 20)
            Dim sf As New StringFormat
            sf.Alignment = StringAlignment.Center
            sf.LineAlignment = StringAlignment.Center
            e.Graphics.DrawString("Evaluation Mode", uiElements.largeFont, Brushes.Orange, box, sf)
        End If

        Me.stopPaintTimer()

    End Sub

    ''' <summary>
    ''' The root container gets the new panel bounds and the toolbar rectangles are recomputed. Each
    ''' imageButton is copied out, changed and written back, because a structure returned by a List
    ''' indexer is a copy.
    ''' </summary>
    Private Sub groupsPanel_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize

        If Not IsNothing(groupContainers) Then
            groupContainers.updatePanelBounds(Me.Bounds)
        End If

        Me.movebarPos = New Point(Me.Width - 15, 15)

        ' The positions depend only on toolbarPos, so the result is the same stack at y 22, 69,
        ' 116 and 163 with each resize. Only the selection bar actually moves, following the
        ' width.
        If Me.buttons.Count > 0 Then
            Dim update As imageButton = Me.buttons(0)
            update.bounds = New Rectangle(Me.toolbarPos.X + 7, Me.toolbarPos.Y + 7, 40, 40)
            Me.buttons(0) = update

            update = Me.buttons(1)
            update.bounds = New Rectangle(Me.toolbarPos.X + 7, Me.buttons(0).bounds.Bottom + 7, 40, 40)
            Me.buttons(1) = update

            update = Me.buttons(2)
            update.bounds = New Rectangle(Me.toolbarPos.X + 7, Me.buttons(1).bounds.Bottom + 7, 40, 40)
            Me.buttons(2) = update

            update = Me.buttons(3)
            update.bounds = New Rectangle(Me.toolbarPos.X + 7, Me.buttons(2).bounds.Bottom + 7, 40, 40)
            Me.buttons(3) = update

            Me.buildSelectionBar()
        End If

    End Sub
#End Region


    ''' <summary>
    ''' Runs on the worker thread, rebuilding the draw data from the current zoom, center and Bounds
    ''' about 30 times a second until cancellation is requested. Exceptions are swallowed so the
    ''' loop keeps going, and because the Sleep is inside the Try, a throwing BuildDraw is retried
    ''' straight away without waiting.
    ''' </summary>
    Private Sub buildThread_DoWork(sender As Object, e As DoWorkEventArgs) Handles buildThread.DoWork
        While True
            If Me.buildThread.CancellationPending Then
                Exit While
            Else
                Try
                    Me.groupContainers.BuildDraw(Me.zoom, Me.center, Me.Bounds)
                    System.Threading.Thread.Sleep(33)
                Catch
                End Try
            End If
        End While
    End Sub

    ''' <summary>
    ''' The four tool toggles behave as radio buttons: each handler sets selectionMode and silently
    ''' sets itself on and the other three off, so no value events are raised.
    ''' </summary>
    Private WithEvents SelectToggle As ToggleControl = New ToggleControl(Me, bindingPath.Append("Select Tool"))
    Private WithEvents BorderSelectToggle As ToggleControl = New ToggleControl(Me, bindingPath.Append("Border Select Tool"))
    Private WithEvents PanToggle As ToggleControl = New ToggleControl(Me, bindingPath.Append("Pan Tool"))
    Private WithEvents ZoomToggle As ToggleControl = New ToggleControl(Me, bindingPath.Append("Zoom Tool"))

    ''' <summary>
    ''' Although named MouseUp, these handlers are attached to the toggles' MouseDown events.
    ''' </summary>
    Private Sub SelectToggle_MouseUp(sender As Object, e As MouseEventArgs) Handles SelectToggle.MouseDown
        Me.selectionMode = selectModes.selection
        Me.SelectToggle.setValueSilently(True)
        Me.BorderSelectToggle.setValueSilently(False)
        Me.PanToggle.setValueSilently(False)
        Me.ZoomToggle.setValueSilently(False)
    End Sub
    Private Sub BorderSelectToggle_MouseUp(sender As Object, e As MouseEventArgs) Handles BorderSelectToggle.MouseDown
        Me.selectionMode = selectModes.boundingbox
        Me.SelectToggle.setValueSilently(False)
        Me.BorderSelectToggle.setValueSilently(True)
        Me.PanToggle.setValueSilently(False)
        Me.ZoomToggle.setValueSilently(False)
    End Sub
    Private Sub PanToggle_MouseUp(sender As Object, e As MouseEventArgs) Handles PanToggle.MouseDown
        Me.selectionMode = selectModes.pan
        Me.SelectToggle.setValueSilently(False)
        Me.BorderSelectToggle.setValueSilently(False)
        Me.PanToggle.setValueSilently(True)
        Me.ZoomToggle.setValueSilently(False)
    End Sub
    Private Sub ZoomToggle_MouseUp(sender As Object, e As MouseEventArgs) Handles ZoomToggle.MouseDown
        Me.selectionMode = selectModes.zoom
        Me.SelectToggle.setValueSilently(False)
        Me.BorderSelectToggle.setValueSilently(False)
        Me.PanToggle.setValueSilently(False)
        Me.ZoomToggle.setValueSilently(True)
    End Sub

    ''' <summary>
    ''' Index input bound under "Group Shortcuts". The keyboard state when the value changes decides
    ''' the call: Shift calls SelectGroupShortcut with True, Ctrl calls UpdateGroupShortcut, and no
    ''' modifier calls SelectGroupShortcut with False.
    ''' </summary>
    Private WithEvents GroupSelect As IndexBindable = New IndexBindable(bindingPath.Append("Group Shortcuts"))
    Private Sub GroupSelect_ValueChanged(sender As Object, value As Double) Handles GroupSelect.ValueChanged
        If My.Computer.Keyboard.ShiftKeyDown Then
            Me.showManager.SelectGroupShortcut(value, True)
        ElseIf My.Computer.Keyboard.CtrlKeyDown Then
            Me.showManager.UpdateGroupShortcut(value)
        Else
            Me.showManager.SelectGroupShortcut(value, False)
        End If
    End Sub
    ''' <summary>
    ''' Columns and rows offered by the next Add Group dialog, updated after each successful
    ''' addGroup.
    ''' </summary>
    Private lastGroupSize As Size = New Size(4, 4)
    ''' <summary>
    ''' Fixture group being edited through the non-modal fixture dialog, read by HandleFixtureDialog
    ''' when edit is True.
    ''' </summary>
    Private editFixtureGroup As Group
    ''' <summary>
    ''' Grid-cell offset of the grab point within the dragged child, set on left click and
    ''' subtracted from the target cell during a drag.
    ''' </summary>
    Private dragOffset As Point

#Region "New Interface"
    '####### ZOOM AND DRAG ##########
    Private borderDragging As Boolean = False
    Private borderStart As PointF
    ''' <summary>
    ''' When True, left-button dragging zooms in MouseMove. MouseUp resets it together with bMove.
    ''' </summary>
    Private bZoom As Boolean
    Private panCursor As Cursor
    Private zoomCursor As Cursor
    Private sw As New Stopwatch
    Private timeList As New List(Of Long)

#End Region

End Class
