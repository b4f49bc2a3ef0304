' Draws and edits the most recently selected cue: a strip of effect buttons, then one block per
' group with its palette rows and its tracked attributes, each attribute showing its current value
' and its keyframes on a timeline scaled to the cue's length. Every paint rebuilds the layout
' lists (effectViews, groupViews, paletteList) from the cue through buildEffects and buildGroups.
' The mouse, keyboard and context-menu handlers hit-test against whatever those lists held after
' the last paint. Edits go into the cue's tracking data when tracking is on, otherwise into its
' cue data, and are announced through updateCue and saved with saveData. A horizontal drag on a
' track moves the selected keyframes or scrubs time through TimeChanged, while a vertical drag on
' a value box changes that attribute's value.
Imports System.Drawing.Drawing2D
Public Class CueEditorPanel
    Inherits Valnevo.Container
    'Layout
    Dim trackHeight As Integer = 18
    ''' <summary>
    ''' Layout in pixels: indent is the left edge of every group, palette row and value box, and
    ''' buildGroups stacks rows of trackHeight pixels trackHeight + 3 apart.
    ''' </summary>
    Dim indent As Integer = 20
    Dim labelWidth As Integer = 100
    Dim trackFont As New Font("Arial", 9)
    Dim groupFont As New Font("Arial", 10)
    'Data
    Dim showManager As ShowData
    ''' <summary>
    ''' The cue being shown. buildGroups replaces it on each paint with the last entry of
    ''' showManager.selectedCues, or with Nothing when no cue is selected.
    ''' </summary>
    Dim selectedCue As Cue
    Dim scrollOffset As Integer
    Dim startOffset As Integer
    ''' <summary>
    ''' Rebuilt from the cue on each paint. Hit tests and menu handlers read these lists, so they
    ''' see the layout as last drawn.
    ''' </summary>
    Dim groupViews As New List(Of groupView)
    Dim effectViews As New List(Of effectView)
    Dim iconRect As New Rectangle(0, 0, 30, 30)
    'Effects
    Dim effectTrackHeight As Integer = 30
    ''' <summary>
    ''' Effects sit in one strip above the groups: each button is effectWidth wide with effectMargin
    ''' before it. The strip's height, effectTrackHeight, also pushes the first group down.
    ''' </summary>
    Dim effectWidth As Integer = 100
    Dim effectMargin As Integer = 5
    'Menus
    Dim groupContext As New ContextMenu, AttributeContext As New ContextMenu, PaletteContext As New ContextMenu
    'Cue
    Dim cueChanged As Boolean
    ''' <summary>
    ''' Length and start of the cue, in the same units as TimeHandler.time. buildGroups refreshes
    ''' them, and they map times to x positions on every track.
    ''' </summary>
    Dim cueLength As Double
    Dim cueStart As Double
    Dim displayCueData As Boolean
    Dim startKeyDrag As Double
    'Select
    Dim clickLoc As Point
    ''' <summary>
    ''' Set by hitTest when a value box is pressed: the group and attribute type being adjusted and
    ''' the value it held. While clickedGroup is not Nothing, timeline hits are ignored so the drag
    ''' cannot also scrub. Mouse-up clears it.
    ''' </summary>
    Dim clickedGroup As Guid
    Dim clickedType As Integer
    Dim clickedValue As Integer = 0
    ''' <summary>
    ''' True while Ctrl is held, so clicking a keyframe adds it to the selection instead of
    ''' replacing the selection.
    ''' </summary>
    Dim multiSelect As Boolean
    ''' <summary>
    ''' Ids of the selected keyframes. Delete removes them, and a drag moves all of them to the same
    ''' time.
    ''' </summary>
    Dim selectedKeys As New List(Of Guid)
    Dim selectedGroup As groupView
    ''' <summary>
    ''' Distinct palette ids in the order buildGroups first meets them. A palette's position here
    ''' picks its swatch colour, so a palette row and the tracks linked to it share a colour.
    ''' </summary>
    Dim paletteList As New List(Of Guid)
    'Events
    Event updateCue(ByVal c As Cue)
    Event updateOutput()
    ''' <summary>
    ''' Every raise in this class passes scrubbing as True. updateOutput is raised when a value box
    ''' is pressed.
    ''' </summary>
    Event TimeChanged(ByVal t As Double, ByVal scrubbing As Boolean)
    'Cues
    Sub New(ByVal sm As ShowData)
        MyBase.New()
        ' This call is required by the designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
        showManager = sm
        Me.ContainerType = Valnevo.Container.PanelTypes.CueEditor
        ' Items are later looked up by position (0 to 2 in groupContext, 0 and 1 in
        ' AttributeContext, 0 in PaletteContext), so the order of these Add calls must be kept.
        groupContext.MenuItems.Add("Remove Group")
        AddHandler groupContext.MenuItems(0).Click, AddressOf removeGroup
        groupContext.MenuItems.Add("Add Group")
        AddHandler groupContext.MenuItems(1).Click, AddressOf addGroup
        groupContext.MenuItems.Add("Add Attribute")
        ' The Add Attribute submenu is filled each time the group menu opens, because the
        ' attributes offered depend on which group was right-clicked.
        AddHandler groupContext.Popup, AddressOf createAttributeList
        ' Add Group stays disabled, although its submenu is still rebuilt on each popup.
        groupContext.MenuItems(1).Enabled = False
        AttributeContext.MenuItems.Add("Remove Attribute")
        AddHandler AttributeContext.MenuItems(0).Click, AddressOf removeAttribute
        AttributeContext.MenuItems.Add("Unlink From Palette")
        AddHandler AttributeContext.MenuItems(1).Click, AddressOf unlinkAttribute
        PaletteContext.MenuItems.Add("Remove Palette")
        AddHandler PaletteContext.MenuItems(0).Click, AddressOf removePalette
        ' Widths depend on Width, so the panel repaints on resize. Double buffering with all
        ' painting in WM_PAINT keeps the full repaint after each Invalidate from flickering.
        Me.SetStyle(ControlStyles.ResizeRedraw, True)
        Me.SetStyle(ControlStyles.DoubleBuffer, True)
        Me.SetStyle(ControlStyles.AllPaintingInWmPaint, True)
    End Sub

    ''' <summary>
    ''' Only a change of cue resets the selection and the scroll position. buildGroups calls this on
    ''' every paint with the same cue, and that must leave both untouched.
    ''' </summary>
    Sub setCue(ByVal c As Cue)
        groupViews.Clear()
        If selectedCue IsNot c Then
            selectedKeys.Clear()
            vScrollBar.scrollPos = 0
        End If
        selectedCue = c
    End Sub

    Private Sub cueEditor_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        If e.Control Then
            multiSelect = True
        End If
    End Sub

    Private Sub cueEditor_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyUp
        ' Delete removes every selected keyframe id from every attribute of every group in the
        ' active data set (tracking or cue). It then writes the list back, saves once and empties
        ' the selection.
        If e.KeyCode = Keys.Delete AndAlso Not IsNothing(selectedCue) Then
            Dim gl As List(Of GroupData)
            If selectedCue.getTracking Then
                gl = selectedCue.getTrackingData
            Else
                gl = selectedCue.getCueData
            End If
            Dim id As Guid
            For i = 0 To selectedKeys.Count - 1
                id = selectedKeys(i)
                For f = 0 To gl.Count - 1
                    For n = 0 To gl(f).attributes.getAttributeCount - 1
                        gl(f).attributes.getAttributeByIndex(n).removeKeyframe(id)
                    Next
                Next
            Next
            If selectedCue.getTracking Then
                selectedCue.setTrackingData(gl)
            Else
                selectedCue.setCueData(gl)
            End If
            saveData("Cue Keyframe Deleted", FileIO.saveType.cue)
            selectedKeys.Clear()
        End If
        ' multiSelect ends on the release of any key once Ctrl is no longer held.
        If Not e.Control Then
            multiSelect = False
        End If
    End Sub
    Private Sub cueEditor_MouseDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseDoubleClick

    End Sub

    ''' <summary>
    ''' mousepos is the pointer in client coordinates and is read by the painting code for tooltips.
    ''' startDrag is where the left button went down, and lastPos is the latest move position.
    ''' </summary>
    Private mousepos, startDrag, lastPos As Point
    ''' <summary>
    ''' Limits how often scrubbing raises TimeChanged; see hitTest.
    ''' </summary>
    Private scrubGate As New Stopwatch
    Private Sub cueViewer_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseDown
        ' clickLoc is stored for every button because the context-menu handlers run later and use
        ' it to find the clicked group, palette or track again.
        clickLoc = e.Location
        If e.Button = Windows.Forms.MouseButtons.Left Then
            startDrag = e.Location
            ' A left click that hits a track or a value box repaints at once so the new selection
            ' shows.
            If hitTest(e.Location) Then Me.Invalidate() : Exit Sub
        ElseIf e.Button = Windows.Forms.MouseButtons.Right Then
            ' A right-click opens the most specific menu: a palette row first, then an attribute
            ' track, otherwise the group menu. A click outside every group opens nothing.
            For Each g In groupViews
                If g.bounds.Contains(e.Location) Then
                    If Not IsNothing(g.palettes) Then
                        For Each p In g.palettes
                            If p.bounds.Contains(e.Location) Then
                                Me.ContextMenu = PaletteContext
                                Me.ContextMenu.Show(Me, e.Location)
                                Exit Sub
                            End If
                        Next
                    End If
                    For Each at In g.tracks
                        If at.bounds.Contains(e.Location) Then
                            ' Unlink From Palette is offered only for a track whose palette id is
                            ' set.
                            If at.palette <> Nothing Then
                                AttributeContext.MenuItems(1).Enabled = True
                            Else
                                AttributeContext.MenuItems(1).Enabled = False
                            End If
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
    End Sub
    Private Sub cueViewer_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseMove
        mousepos = Me.PointToClient(Cursor.Position)
        ' Mouse moves are ignored while the scrollbar is being dragged.
        If Not vScrollBar.dragging Then
            lastPos = e.Location
            If e.Button = Windows.Forms.MouseButtons.Left Then
                ' The test uses the height of the original press, startDrag.Y, so a drag stays on
                ' the row it began on even when the pointer drifts vertically. Passing drag=True
                ' keeps the current selection.
                If hitTest(New Point(e.Location.X, startDrag.Y), True) = True Then
                    If clickedGroup <> Nothing Then
                        If clickLoc.Y <> e.Y Then
                            ' Each pixel moved up adds 256 to the value, and each pixel down
                            ' subtracts 256. For example, 3 pixels up adds 768, which is one step
                            ' per pixel of the value/256 display. clickLoc.Y then moves to e.Y, so
                            ' the next event adds only the new distance.
                            clickedValue += (clickLoc.Y - e.Y) * 256
                            selectedCue.setTrackingValue(clickedGroup, clickedType, clickedValue)
                            cueChanged = True
                            clickLoc.Y = e.Y
                        End If
                    End If
                End If
            End If
        End If
    End Sub

    Private Sub cueViewer_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseUp
        clickedGroup = Nothing
        ' Changes made during a drag are announced and saved once on release, not on every move.
        If cueChanged Then
            RaiseEvent updateCue(selectedCue)
            saveData("Cue Modified", FileIO.saveType.cue)
            cueChanged = False
        End If
    End Sub

#Region "Menu"

    Private Sub removeGroup(ByVal sender As Object, ByVal e As System.EventArgs)
        For Each g In groupViews
            If g.bounds.Contains(clickLoc) Then
                If Not IsNothing(g.palettes) Then
                    ' Palettes are removed by index from last to first, so the indices still to be
                    ' removed stay valid as the list shrinks.
                    For p = g.palettes.Count - 1 To 0 Step -1
                        selectedCue.removePaletteByIndex(g.id, p)
                    Next
                End If
                selectedCue.removeTrackingGroup(g.id)
                ' The layout is rebuilt at once so groupViews matches the cue before the repaint.
                Me.buildGroups()
                Me.Invalidate()
                RaiseEvent updateCue(selectedCue)
                saveData("Group Removed From Cue", FileIO.saveType.cue)
                Exit For
            End If
        Next
    End Sub
    Private Sub addGroup(ByVal sender As Object, ByVal e As System.EventArgs)

    End Sub

    ''' <summary>
    ''' Rebuilds the Add Group submenu as a tree that mirrors the show's group hierarchy. Each
    ''' recursive call nests a group's children under the item just added for it.
    ''' </summary>
    Private Sub createGroupList()
        groupContext.MenuItems(1).MenuItems.Clear()
        addGroupsToList(showManager.groups, groupContext.MenuItems(1))
    End Sub
    Private Sub addGroupsToList(ByVal g As Group, ByVal m As MenuItem)
        m.MenuItems.Add(g.getName)
        For i = 0 To g.getChildCount - 1
            addGroupsToList(g.getChild(i), m.MenuItems(m.MenuItems.Count - 1))
        Next
    End Sub
    ''' <summary>
    ''' Runs as the group menu opens. It empties the attribute submenu and refills it from the group
    ''' under clickLoc, keeping that group in selectedGroup for the click handler.
    ''' </summary>
    Private Sub createAttributeList(ByVal sender As Object, ByVal e As System.EventArgs)
        createGroupList()
        groupContext.MenuItems(2).MenuItems.Clear()
        For Each g In groupViews
            If g.bounds.Contains(clickLoc) Then
                selectedGroup = g
                getProfiles(showManager.groups.findByID(g.id))
            End If
        Next
    End Sub
    ''' <summary>
    ''' A group with a profile contributes its profile's attributes. A group without one contributes
    ''' those of its children, recursively, and a childless group without a profile adds nothing.
    ''' </summary>
    Private Sub getProfiles(ByVal g As Group)
        Dim p As Profile = g.getProfile
        If IsNothing(p) Then
            Dim c As Integer = g.getChildCount
            If c > 0 Then
                For i = 0 To c - 1
                    getProfiles(g.getChild(i))
                Next
                Exit Sub
            End If
        Else
            addAttributesToList(g, p)
        End If
    End Sub
    Private Sub addAttributesToList(ByVal g As Group, ByVal prf As Profile)
        For j = 0 To prf.Attributes.getAttributeCount - 1
            Dim a As String = AttributeRegistry.getName(prf.Attributes.getAttributeByIndex(j).type)
            Dim attrExists As Boolean = False
            ' Names already in the submenu are skipped, so each attribute name gets one item and
            ' one Click handler even when several groups or profiles share it.
            For k = 0 To groupContext.MenuItems(2).MenuItems.Count - 1
                If groupContext.MenuItems(2).MenuItems(k).Text = a Then
                    attrExists = True
                    Exit For
                End If
            Next
            If attrExists = False Then
                groupContext.MenuItems(2).MenuItems.Add(AttributeRegistry.getName(prf.Attributes.getAttributeByIndex(j).type))
                AddHandler groupContext.MenuItems(2).MenuItems(groupContext.MenuItems(2).MenuItems.Count - 1).Click, AddressOf addAttributeToGroup
            End If
        Next
    End Sub
    Private Sub addAttributeToGroup(ByVal sender As Object, ByVal e As System.EventArgs)
        ' The item's text is mapped back to an attribute index through AttributeRegistry and
        ' matched against the target group's type list. The matching position i then indexes the
        ' group's tracking attributes, where the attribute is marked tracked and given the value 0
        ' at the cue's start time.
        Dim a As String = CType(sender, MenuItem).Text
        Dim targetGroup As Group = showManager.groups.findByID(selectedGroup.id)
        Dim typeList As List(Of Integer) = targetGroup.getTypeList
        For i = 0 To typeList.Count - 1
            If typeList(i) = AttributeRegistry.getIndex(a) Then
                Dim gl As List(Of GroupData) = selectedCue.getTrackingData
                For j = 0 To gl.Count - 1
                    If gl(j).groupID = selectedGroup.id Then
                        gl(j).attributes.getAttributeByIndex(i).track = True
                        gl(j).attributes.getAttributeByIndex(i).setValue(0, selectedCue.getStartTime(False))
                        saveData("Added Cue Attribute", FileIO.saveType.cue)
                    End If
                Next
                selectedCue.setTrackingData(gl)
            End If
        Next
    End Sub
    Private Sub removePalette(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Finds the palette row under clickLoc and removes it from the cue by its position in the
        ' group's palette list. buildGroups fills that list in the same order as the group data's
        ' palettes.
        For Each g In groupViews
            If g.bounds.Contains(clickLoc) Then
                For i = 0 To g.palettes.Count - 1
                    Dim p As paletteView = g.palettes(i)
                    If p.bounds.Contains(clickLoc) Then
                        selectedCue.removePaletteByIndex(g.id, i)
                        Me.buildGroups()
                        Me.Invalidate()
                        RaiseEvent updateCue(selectedCue)
                        saveData("Palette Removed From Cue", FileIO.saveType.cue)
                        Exit Sub
                    End If
                Next
                ' A group contained clickLoc but none of its palettes did, so the search ends at
                ' the first such group.
                Exit Sub
            End If
        Next
    End Sub
    Private Sub removeAttribute(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Uses the same lookup as removePalette but over attribute tracks, and removes tracking of
        ' that attribute type from the group.
        For Each g In groupViews
            If g.bounds.Contains(clickLoc) Then
                For i = 0 To g.tracks.Count - 1
                    Dim at As AttributeTrack = g.tracks(i)
                    If at.bounds.Contains(clickLoc) Then
                        selectedCue.removeTrackingByAttribute(g.id, g.tracks(i).attrType)
                        Me.buildGroups()
                        Me.Invalidate()
                        RaiseEvent updateCue(selectedCue)
                        saveData("Attribute Removed From Cue", FileIO.saveType.cue)
                        Exit Sub
                    End If
                Next
                Exit Sub
            End If
        Next
    End Sub
    Private Sub unlinkAttribute(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Uses the same lookup over attribute tracks, and breaks that attribute's link to its
        ' palette in this group.
        For Each g In groupViews
            If g.bounds.Contains(clickLoc) Then
                For i = 0 To g.tracks.Count - 1
                    Dim at As AttributeTrack = g.tracks(i)
                    If at.bounds.Contains(clickLoc) Then
                        selectedCue.unlinkPaletteByAttribute(g.id, g.tracks(i).attrType)
                        Me.buildGroups()
                        Me.Invalidate()
                        RaiseEvent updateCue(selectedCue)
                        saveData("Attribute Unlinked From Palette", FileIO.saveType.cue)
                        Exit Sub
                    End If
                Next
                Exit Sub
            End If
        Next
    End Sub
#End Region

#Region "Paint"

    Private Sub cueViewer_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles Me.Paint
        Try
            startPaintTimer()
            ' simplifyInterface gives up anti-aliasing and text quality for drawing speed.
            If showManager.settings.simplifyInterface Then
                e.Graphics.SmoothingMode = SmoothingMode.None
                e.Graphics.CompositingQuality = CompositingQuality.HighSpeed
                e.Graphics.TextRenderingHint = Drawing.Text.TextRenderingHint.SingleBitPerPixelGridFit
            Else
                e.Graphics.SmoothingMode = SmoothingMode.AntiAlias
                e.Graphics.CompositingQuality = CompositingQuality.Default
                e.Graphics.TextRenderingHint = Drawing.Text.TextRenderingHint.SystemDefault
            End If
            e.Graphics.Clear(uiElements.PanelLight.Color)
            If Not IsNothing(selectedCue) Then
                ' Both layouts are rebuilt from the cue on every paint, so changes made elsewhere
                ' show on the next repaint.
                effectViews.Clear()
                buildEffects()
                drawEffects(e.Graphics)
                groupViews.Clear()
                buildGroups()
                For i = 0 To groupViews.Count - 1
                    drawGroup(groupViews(i), e.Graphics)
                Next
            End If
            If groupViews.Count > 0 Then
                Dim l As groupView = groupViews(groupViews.Count - 1)
                ' The scrollbar is enabled only when the bottom of the last group, measured
                ' without scrolling, lies below the panel's bottom edge.
                If l.bounds.Bottom + vScrollBar.scrollPos > Me.Height Then
                    vScrollBar.enabled = True
                Else
                    vScrollBar.enabled = False
                End If
            End If
            ' With no effects and no groups, the panel shows a placeholder and turns the scrollbar
            ' off.
            If groupViews.Count = 0 And effectViews.Count = 0 Then
                Dim strFmt As New StringFormat
                e.Graphics.DrawString("No Cue Data", groupFont, uiElements.ContentLight, New Point(5, 5), strFmt)
                vScrollBar.enabled = False
            End If
            MyBase.container_Paint(sender, e)
            stopPaintTimer()
        Catch ex As Exception
            Log.logError(ex.Message, ex.StackTrace)
        End Try
    End Sub
    Private Sub drawEffects(ByVal gr As Graphics)
        Dim centerFmt As New StringFormat
        centerFmt.Alignment = StringAlignment.Center
        centerFmt.LineAlignment = StringAlignment.Center
        centerFmt.FormatFlags = StringFormatFlags.NoWrap
        ' Each effect is drawn as a button labelled with Common.getFilenameFromPath of its name,
        ' and shows a tooltip when the pointer is over it.
        For Each eff In effectViews
            uiElements.addButton(Common.getFilenameFromPath(eff.name, False), eff.bounds, gr, False)
            If eff.bounds.Contains(mousepos) Then Me.setToolTip(Common.getFilenameFromPath(eff.name, False) & " effect.", mousepos, False)
        Next
    End Sub
    Private Sub drawGroup(ByVal g As groupView, ByVal gr As Graphics)
        ' The background extends 8 pixels left of the group's bounds, 4 above and 4 below, and 2
        ' to the right.
        uiElements.addRoundedRectangle(New Rectangle(g.bounds.X - 8, g.bounds.Y - 4, g.bounds.Width + 10, g.bounds.Height + 8), gr, uiElements.PanelDim, Pens.Transparent, "", Nothing, Nothing)
        gr.DrawString(g.Name, groupFont, uiElements.LightText, g.bounds.X + 2, g.bounds.Y + 1)
        If g.expanded Then
            Dim r As Rectangle = iconRect
            If g.bounds.Height < r.Height + trackHeight + trackHeight / 2 Then
                r.Height = g.bounds.Height - trackHeight - trackHeight / 2
                r.Width = g.bounds.Height - trackHeight - trackHeight / 2
            End If
            Dim strFmt As New StringFormat
            strFmt.Alignment = StringAlignment.Center
            strFmt.LineAlignment = StringAlignment.Center
            Dim drawGroupHover As Boolean
            Dim groupHover As String = ""
            If Not IsNothing(g.palettes) Then
                'Draw palette.
                For i = 0 To g.palettes.Count - 1
                    gr.FillRectangle(uiElements.ContentLight, g.palettes(i).bounds)
                    ' The swatch colour comes from the palette's position in paletteList, the same
                    ' index used for linked tracks. The swatch is a square inset 2 pixels inside
                    ' the row.
                    Using swatch As New SolidBrush(uiElements.ColorFromInt(getPaletteIndex(g.palettes(i).id), 16, 1))
                        gr.FillRectangle(swatch, New Rectangle(g.palettes(i).bounds.X + 2, g.palettes(i).bounds.Y + 2, g.palettes(i).bounds.Height - 4, g.palettes(i).bounds.Height - 4))
                    End Using
                    gr.DrawString(g.palettes(i).name & " Palette", trackFont, uiElements.LightText, g.palettes(i).bounds, strFmt)
                    If g.palettes(i).bounds.Contains(mousepos) Then
                        Me.setToolTip(Common.getFilenameFromPath("Palette """ & g.palettes(i).name, False) & """ applied to this group.", mousepos, False)
                    End If
                Next
            End If
            Dim strFmt2 As New StringFormat
            For i = 0 To g.tracks.Count - 1
                If g.tracks(i).palette = Nothing Then
                    gr.FillRectangle(uiElements.ContentMid, g.tracks(i).bounds)
                Else
                    gr.FillRectangle(uiElements.ContentMid, g.tracks(i).bounds)
                    Using swatch As New SolidBrush(uiElements.ColorFromInt(getPaletteIndex(g.tracks(i).palette), 16, 0.8))
                        gr.FillRectangle(swatch, New Rectangle(g.tracks(i).bounds.X + 2, g.tracks(i).bounds.Y + 2, g.tracks(i).bounds.Height - 4, g.tracks(i).bounds.Height - 4))
                    End Using
                End If
                strFmt2.FormatFlags = StringFormatFlags.NoWrap
                strFmt2.Alignment = StringAlignment.Center
                strFmt2.LineAlignment = StringAlignment.Center
                ' The first letter of the attribute name is upper-cased for display, so the name
                ' needs at least one character.
                Dim fl As String = g.tracks(i).name.Substring(0, 1)
                Dim rest As String = g.tracks(i).name.Substring(1, g.tracks(i).name.Length - 1)
                gr.DrawString(fl.ToUpper & rest, trackFont, uiElements.LightText, g.tracks(i).labelBounds, strFmt2)
                If g.tracks(i).bounds.Contains(mousepos) Then
                    If g.tracks(i).palette = Nothing Then
                        Me.setToolTip(fl.ToUpper & rest & " attribute.", mousepos, False)
                    Else
                        Me.setToolTip(fl.ToUpper & rest & " attribute linked to palette """ & showManager.palettes.getPaletteName(g.tracks(i).palette) & """.", mousepos, False)
                    End If
                End If
                ' Depending on the display mode, the value box shows the raw 16-bit value, a
                ' percentage of 65535, or the value divided by 256. For example, 32768 shows as
                ' 32768, 50 or 128.
                If uiElements.currentValueMode = uiElements.ValueMode.Value_16_Bit Then
                    uiElements.addRoundedRectangle(g.tracks(i).fadeBounds, gr, uiElements.ContentMid, Pens.Black, g.trackData.attributes.getAttribute(g.tracks(i).attrType).value.ToString, Nothing, Nothing)
                ElseIf uiElements.currentValueMode = uiElements.ValueMode.Value_Percent Then
                    uiElements.addRoundedRectangle(g.tracks(i).fadeBounds, gr, uiElements.ContentMid, Pens.Black, Math.Floor(g.trackData.attributes.getAttribute(g.tracks(i).attrType).value / 65535 * 100).ToString, Nothing, Nothing)
                Else
                    uiElements.addRoundedRectangle(g.tracks(i).fadeBounds, gr, uiElements.ContentMid, Pens.Black, Math.Floor(g.trackData.attributes.getAttribute(g.tracks(i).attrType).value / 256).ToString, Nothing, Nothing)
                End If
                ' Keyframes are drawn only on tracks not linked to a palette. Keys at or after the
                ' cue's end are counted instead, and the count is shown beside a bar at the
                ' track's right end.
                If g.tracks(i).palette = Nothing Then
                    For n = 0 To g.tracks(i).keys.Count - 1
                        drawKeyframe(gr, g.tracks(i).keys(n))
                    Next
                    If g.tracks(i).keysPastEnd > 0 Then
                        gr.FillRectangle(uiElements.ControlSelect, New Rectangle(g.tracks(i).bounds.Right - 1, g.tracks(i).bounds.Top, 3, g.tracks(i).bounds.Height))
                        gr.DrawString(g.tracks(i).keysPastEnd.ToString, uiElements.largeFont, uiElements.ControlSelect, g.tracks(i).bounds.Right + 3, g.tracks(i).bounds.Y)
                    End If
                    If g.tracks(i).fadeBounds.Contains(mousepos) Then
                        Me.setToolTip("Adjust keyframe values for this attribute", mousepos, False)
                    End If
                Else
                    If g.tracks(i).fadeBounds.Contains(mousepos) Then
                        Me.setToolTip("Current value set by palette", mousepos, False)
                    End If
                End If
                ' The playhead appears only while the current time lies within the cue. Its x is
                ' the elapsed time times pixels per unit: a 400-pixel track and a 10-unit cue at
                ' 2.5 units elapsed put it 100 pixels in.
                If TimeHandler.time >= cueStart And TimeHandler.time <= cueStart + cueLength Then
                    Dim lfactor As Double = g.tracks(i).bounds.Width / cueLength
                    Using cursorPen As New Pen(uiElements.ControlSelect)
                        gr.DrawLine(cursorPen, New Point(g.tracks(i).bounds.X + CInt((TimeHandler.time - cueStart) * lfactor), g.tracks(i).bounds.Y), New Point(g.tracks(i).bounds.X + CInt((TimeHandler.time - cueStart) * lfactor), g.tracks(i).bounds.Bottom))
                    End Using
                End If
            Next
            If drawGroupHover Then
                strFmt.FormatFlags = StringFormatFlags.NoWrap
                Dim r1 As New Rectangle(PointToClient(Cursor.Position), New Size(80, 20))
                Using hoverBrush As New SolidBrush(Color.FromArgb(180, Color.DimGray))
                    gr.FillRectangle(hoverBrush, r1)
                End Using
                gr.DrawString(groupHover, groupFont, uiElements.LightText, r1, strFmt)
            End If
        End If
    End Sub
    Private Sub drawKeyframe(ByVal gr As Graphics, ByVal key As keyframeObject, Optional ByVal selected As Boolean = False)
        ' Draws a diamond through the midpoints of the key's top, right, bottom and left edges.
        ' Selected keys get the select brush and a white 2-pixel outline, and other keys get the
        ' dimmed brush.
        Using p As New GraphicsPath
        Dim points(3) As Point
        Dim b As Rectangle = key.bounds
        If key.bounds.Contains(mousepos) Then
            Me.setToolTip("Attribute keyframe.", mousepos, False)
        End If
        points(0).X = b.Width / 2 + b.X
        points(0).Y = b.Y
        points(1).X = b.Right
        points(1).Y = b.Y + CInt(b.Height / 2)
        points(2).X = b.Width / 2 + b.X
        points(2).Y = b.Bottom
        points(3).X = b.X
        points(3).Y = b.Y + CInt(b.Height / 2)
        p.AddPolygon(points)
        p.CloseFigure()
        Dim sb As SolidBrush
        If selectedKeys.Contains(key.id) Then
            sb = uiElements.ControlSelect
            Using outlinePen As New Pen(Brushes.White, 2)
                gr.DrawPath(outlinePen, p)
            End Using
        Else
            sb = uiElements.ControlSelectDim
        End If
        gr.FillPath(sb, p)
        End Using
    End Sub

    ''' <summary>
    ''' Layout of one keyframe: a square of trackHeight - 4 = 14 pixels centred on its time, plus
    ''' its id, value and time.
    ''' </summary>
    Private Structure keyframeObject
        Dim bounds As Rectangle
        Dim id As Guid
        Dim value As Integer
        Dim time As Double
    End Structure
    ''' <summary>
    ''' Layout of one tracked attribute. fadeBounds is the value box, bounds the timeline and
    ''' labelBounds where the name is drawn. palette is the linked palette id, or the empty Guid
    ''' when the attribute is not linked.
    ''' </summary>
    Private Structure AttributeTrack
        Dim bounds As Rectangle
        Dim name As String
        Dim attrType As Integer
        Dim keys As List(Of keyframeObject)
        Dim labelBounds As Rectangle
        Dim fadeBounds As Rectangle
        Dim keysPastEnd As Integer
        Dim palette As Guid
    End Structure
    Private Function intToPercent(ByVal value As Integer) As Double
        Return value / 65535
    End Function
#End Region

#Region "Functions"

    Private Sub buildGroups()
        ' The cue shown is the last entry of selectedCues.
        If showManager.selectedCues.Count > 0 Then
            setCue(showManager.selectedCues(showManager.selectedCues.Count - 1))
        Else : selectedCue = Nothing
        End If
        If Not IsNothing(selectedCue) Then
            cueLength = selectedCue.getLength
            cueStart = selectedCue.getStartTime(False)
' Restart point: a group id in the cue that no longer exists in the show is removed from the cue,
' and the whole build starts over because the list being walked came from the cue.
restart:
            groupViews.Clear()
            Dim gl As List(Of GroupData)
            If selectedCue.getTracking Then
                gl = selectedCue.getTrackingData
            Else
                gl = selectedCue.getCueData
            End If
            ' Groups start below the effect strip (30 + 8 pixels) and move up by the scroll
            ' position.
            Dim cY As Integer = effectTrackHeight + 8 - vScrollBar.scrollPos

            paletteList.Clear()
            For i = 0 To gl.Count - 1
                Dim grp As New groupView
                Dim startY As Integer = cY
                Dim g As Group = showManager.groups.findByID(gl(i).groupID)
                If IsNothing(g) Then
                    selectedCue.removeGroupData(gl(i).groupID)
                    GoTo restart
                End If
                grp.Name = g.getPath()
                grp.trackData = gl(i)
                grp.bounds.Width = Width
                grp.bounds.X = indent
                grp.bounds.Y = cY
                grp.id = gl(i).groupID

                grp.expanded = True
                ' The name row, each palette row and each tracked attribute take trackHeight + 3 =
                ' 21 pixels each, then half a row is added. For example, one palette and two
                ' tracks give a height of 21 + 21 + 42 + 9 = 93, and the next group starts 10
                ' pixels below.
                cY += trackHeight + 3
                If gl(i).palettes.Count > 0 Then
                    grp.palettes = New List(Of paletteView)
                    For j = 0 To gl(i).palettes.Count - 1
                        If Not paletteList.Contains(gl(i).palettes(j)) Then paletteList.Add(gl(i).palettes(j))
                        Dim pp As New paletteView
                        pp.id = gl(i).palettes(j)
                        pp.name = showManager.palettes.getPaletteName(pp.id)
                        pp.bounds = New Rectangle(indent, cY, Width - indent - 25, trackHeight)
                        grp.palettes.Add(pp)
                        cY += trackHeight + 3
                    Next
                End If
                If grp.expanded Then
                    ' One AttributeTrack value is reused for every attribute. Being a structure,
                    ' it is copied into grp.tracks by Add, and keys gets a new list for each
                    ' attribute, so the entries stay separate.
                    Dim at As New AttributeTrack
                    grp.tracks = New List(Of AttributeTrack)
                    For j = 0 To grp.trackData.attributes.getAttributeCount - 1
                        Dim a As AttributeData = grp.trackData.attributes.getAttributeByIndex(j)
                        If a.track = True Then
                            at.name = AttributeRegistry.getName(a.type)
                            at.attrType = a.type
                            at.palette = a.paletteID
                            ' The value box is 40 pixels wide from the indent, ending at 60. The
                            ' timeline starts 5 pixels later at 65 and ends 25 pixels short of the
                            ' panel's right edge.
                            at.fadeBounds = New Rectangle(indent, cY, 40, trackHeight)
                            at.bounds = New Rectangle(at.fadeBounds.Right + 5, cY, Width - (at.fadeBounds.Right + 5) - 25, trackHeight)
                            at.labelBounds = at.bounds
                            at.keysPastEnd = 0
                            ' Pixels per unit of time; cueLength must be non-zero for the key
                            ' positions to be finite.
                            Dim factor As Double = at.bounds.Width / cueLength
                            at.keys = New List(Of keyframeObject)
                            For Each val As AttributeData.keyframe In a.values
                                If val.time < cueStart + cueLength Then
                                    Dim k As New keyframeObject
                                    k.value = val.value
                                    ' A key is centred on its time: left edge = track left + (time
                                    ' - start) × factor - 7. With factor 40 and 2.5 units in, the
                                    ' centre is 100 pixels in and the left edge at 93.
                                    k.bounds = New Rectangle(CInt(at.bounds.X + (val.time - cueStart) * factor) - CInt((trackHeight - 4) * 0.5), at.bounds.Y + 2, trackHeight - 4, trackHeight - 4)
                                    k.id = val.id
                                    k.time = val.time
                                    at.keys.Add(k)
                                Else
                                    at.keysPastEnd += 1
                                End If
                            Next
                            grp.tracks.Add(at)
                            cY += trackHeight + 3
                        End If
                    Next
                    cY = cY + trackHeight / 2
                    grp.bounds.Height = cY - startY
                    cY += 10
                End If
                groupViews.Add(grp)
            Next
            ' Max is the content height without scrolling, because cY already had the scroll
            ' position subtracted.
            vScrollBar.Max = cY + vScrollBar.scrollPos
        End If
    End Sub
    Private Sub buildEffects()
        ' The m-th effect, counting from 1, sits at x = 10 + m·5 + (m-1)·100, giving 15, 120 and
        ' 225. Each button is 24 pixels tall, 3 pixels down in the strip, and scrolls with the
        ' groups.
        If Not IsNothing(selectedCue) Then
            Dim e As List(Of EffectData) = selectedCue.getEffects
            Dim m As Integer
            For Each eff In e
                m += 1
                Dim effView As New effectView
                effView.name = eff.name
                effView.bounds = New Rectangle(10 + (m * effectMargin) + ((m - 1) * effectWidth), -vScrollBar.scrollPos + effectTrackHeight * 0.1, effectWidth, effectTrackHeight * 0.8)
                effectViews.Add(effView)
            Next
        End If
    End Sub
    ''' <summary>
    ''' Layout of one group. palettes stays Nothing when the group has no palettes, and callers
    ''' check for that.
    ''' </summary>
    Private Structure groupView
        Dim expanded As Boolean
        Dim Name As String
        Dim id As Guid
        Dim bounds As Rectangle
        Dim trackData As GroupData
        Dim tracks As List(Of AttributeTrack)
        Dim palettes As List(Of paletteView)
    End Structure
    Private Structure paletteView
        Dim id As Guid
        Dim name As String
        Dim bounds As Rectangle
    End Structure
    Private Structure effectView
        Dim name As String
        Dim id As Guid
        Dim bounds As Rectangle
    End Structure
    ''' <summary>
    ''' Returns an empty string for the empty Guid without asking the palette store.
    ''' </summary>
    Private Function getPaletteName(ByVal paletteID As Guid) As String
        If paletteID <> Nothing Then
            Return showManager.palettes.getPaletteName(paletteID)
        Else
            Return ""
        End If
    End Function
    ''' <summary>
    ''' Position of a palette in paletteList, or -1 when it is not there.
    ''' </summary>
    Private Function getPaletteIndex(ByVal paletteID As Guid) As Integer
        For i = 0 To paletteList.Count - 1
            If paletteList(i) = paletteID Then
                Return i
            End If
        Next
        Return -1
    End Function

    ''' <summary>
    ''' Shared by mouse-down (drag False) and mouse-move (drag True). Returns True when the point
    ''' hit a timeline or a value box.
    ''' </summary>
    Private Function hitTest(ByVal pt As Point, Optional ByVal drag As Boolean = False) As Boolean
        For Each g In groupViews
            For Each at In g.tracks
                For Each key In at.keys
                    ' A plain click without Ctrl first drops the selection of every key on the
                    ' shown tracks.
                    If multiSelect = False And drag = False Then
                        selectedKeys.Remove(key.id)
                    End If
                Next
            Next
        Next
        For Each g In groupViews
            If g.bounds.Contains(pt) Then
                For Each at In g.tracks
                    ' Timeline hits count only while no value box is being adjusted.
                    If at.bounds.Contains(pt) And clickedGroup = Nothing Then
                        Dim dx As Double = pt.X - at.bounds.X
                        Dim factor As Double = at.bounds.Width / (cueLength)
                        ' dx becomes the time under the pointer, (pt.X - track left) / factor +
                        ' cueStart. For example, 120 pixels in with factor 40 gives cueStart + 3.
                        dx = (dx / factor) + cueStart
                        Dim keyClicked As Boolean = False
                        For Each key In at.keys
                            If drag = False Then
                                ' On a click, the first unselected key under the point is selected
                                ' and dx snaps to that key's time, so the scrub lands exactly on
                                ' it.
                                If key.bounds.Contains(pt) And keyClicked = False Then
                                    If selectedKeys.Contains(key.id) = False Then
                                        selectedKeys.Add(key.id)
                                        dx = key.time
                                        keyClicked = True
                                    End If
                                End If
                            End If
                        Next
                        ' While dragging, each selected key is set to dx in every attribute of
                        ' every group, so all selected keys land on the same time.
                        If drag Then
                            Dim gl As List(Of GroupData)
                            If selectedCue.getTracking Then
                                gl = selectedCue.getTrackingData
                            Else
                                gl = selectedCue.getCueData
                            End If
                            Dim id As Guid
                            For i = 0 To selectedKeys.Count - 1
                                id = selectedKeys(i)
                                For f = 0 To gl.Count - 1
                                    For n = 0 To gl(f).attributes.getAttributeCount - 1
                                        gl(f).attributes.getAttributeByIndex(n).setTime(id, dx)
                                        cueChanged = True
                                    Next
                                Next
                            Next

                            If selectedCue.getTracking Then
                                selectedCue.setTrackingData(gl)
                            Else
                                selectedCue.setCueData(gl)
                            End If
                            ' When keys are selected, a drag moves them and does not scrub.
                            If selectedKeys.Count > 0 Then
                                keyClicked = True
                            End If
                        End If
                        ' During a drag, the first move only starts the stopwatch. Each later move
                        ' raises TimeChanged if ticks have passed since the last restart, then
                        ' restarts the stopwatch.
                        If drag And keyClicked = False Then
                            scrubGate.Stop()
                            If scrubGate.ElapsedTicks > 0 Then
                                RaiseEvent TimeChanged(dx, True)
                                scrubGate.Reset()
                                scrubGate.Start()
                            ElseIf Not scrubGate.IsRunning Then
                                scrubGate.Start()
                            End If
                            Return True
                        ElseIf Not drag Then
                            RaiseEvent TimeChanged(dx, True)
                            Return True
                        End If
                    ElseIf at.fadeBounds.Contains(startDrag) And at.palette = Nothing Then
                        Dim gl As List(Of GroupData)
                        If selectedCue.getTracking Then
                            gl = selectedCue.getTrackingData
                        Else
                            gl = selectedCue.getCueData
                        End If
                        For i = 0 To gl.Count - 1
                            If gl(i).groupID = g.trackData.groupID Then
                                Dim gl2 As GroupData = gl(i)
                                For j = 0 To gl2.attributes.getAttributeCount - 1
                                    If at.name = AttributeRegistry.getName(gl2.attributes.getAttributeByIndex(j).type) Then
                                        clickedGroup = gl(i).groupID
                                        clickedType = gl2.attributes.getAttributeByIndex(j).type
                                        clickedValue = gl2.attributes.getAttributeByIndex(j).value
                                        Exit For
                                    End If
                                Next
                                If selectedCue.getTracking Then
                                    selectedCue.setTrackingData(gl)
                                Else
                                    selectedCue.setCueData(gl)
                                End If
                                RaiseEvent updateOutput()
                                cueChanged = True
                                Return True
                            End If
                        Next
                    End If
                Next
            End If
        Next
        ' Neither a timeline nor a value box was hit.
        Return False
    End Function

#End Region

End Class
