' Implements the cue timeline editor: each paint rebuilds effect buttons and group views from the
' selected cue, then draws groups, attribute tracks, keyframe diamonds, value boxes and the time
' cursor. Mouse handlers work on that last-built layout. MouseDown records clickLoc and startDrag
' and either hit-tests (select a key, scrub time, start a value drag) or opens a palette,
' attribute or group context menu. MouseMove calls hitTest in drag mode to move selected keys,
' scrub, or change a value by vertical motion, and MouseUp commits changes once by raising
' updateCue and saving. The context menu handlers find their target from the clickLoc stored at
' MouseDown.
Imports System.Drawing.Drawing2D

Partial Public Class cueEditor

    ''' <summary>
    ''' View record for one keyframe. bounds is the on-screen diamond, id is the key used in
    ''' selectedKeys, and time is the cue time that hitTest snaps clickedTime to when the key is
    ''' clicked.
    ''' </summary>
    Private Structure keyframeObject

        Dim bounds As Rectangle

        Dim id As Guid

        Dim value As Integer

        Dim time As Double
    End Structure

    Dim selectedCue As cue

    Dim showManager As showData

    Private scrollOffset As Integer
    Private startOffset As Integer
    Private trackHeight As Integer
    Private indent As Integer
    Private labelWidth As Integer

    Private groupViews As List(Of groupView)

    Private effectViews As List(Of effectView)
    Private iconRect As Rectangle

    Private effectTrackHeight As Integer

    Private effectWidth As Integer

    Private effectMargin As Integer

    ''' <summary>
    ''' Set by drag edits in hitTest and MouseMove and checked in MouseUp, so a whole drag gesture
    ''' raises updateCue and saves only once, not on every mouse move.
    ''' </summary>
    Private cueChanged As Boolean

    Private displayCueData As Boolean

    Private groupContext As ContextMenu

    Private AttributeContext As ContextMenu

    Private PaletteContext As ContextMenu

    ''' <summary>
    ''' One drawn group block. bounds covers its palettes and tracks, and the context menu handlers
    ''' use it to find the group under clickLoc. trackData supplies the values shown in the value
    ''' boxes. palettes may be Nothing, so every use checks it first.
    ''' </summary>
    Private Structure groupView
        Dim expanded As Boolean
        Dim Name As String
        Dim id As Guid
        Dim bounds As Rectangle

        Dim trackData As groupData

        Dim tracks As List(Of AttributeTrack)

        Dim palettes As List(Of paletteView)
    End Structure

    Private Structure paletteView
        Dim id As Guid
        Dim name As String
        Dim bounds As Rectangle
    End Structure

    ''' <summary>
    ''' One attribute row. bounds is the timeline strip and fadeBounds the value box. keysPastEnd is
    ''' a count drawn beside the right edge. palette is Guid.Empty when the row is not linked to a
    ''' palette; only then are its keys drawn and its value box draggable.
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

    Private Structure effectView
        Dim name As String
        Dim id As Guid
        Dim bounds As Rectangle
    End Structure

    ''' <summary>
    ''' Time maps to x as bounds.X + (t - cueStart) * bounds.Width / cueLength. For example, width
    ''' 400, cueStart 5 and cueLength 10 put t = 7.5 at 100 pixels into the track.
    ''' </summary>
    Private cueLength As Double
    Private cueStart As Double
    Private startKeyDrag As Double

    ''' <summary>
    ''' clickedGroup is non-empty only while a value drag is in progress, and hitTest ignores track
    ''' hits while it is set. clickedType and clickedValue hold the dragged attribute and its
    ''' running value.
    ''' </summary>
    Private clickedGroup As Guid
    Private clickedType As Integer
    Private clickedValue As Integer
    ''' <summary>
    ''' Location of the last mouse-down. During a value drag its Y is also moved along with the
    ''' pointer, so each move adds only the new delta.
    ''' </summary>
    Private clickLoc As Point

    Private multiSelect As Boolean
    ''' <summary>
    ''' Ids of selected keyframes. They are kept apart from the rebuilt views, so the selection
    ''' survives repaints, and are cleared when a different cue is set or after a delete.
    ''' </summary>
    Private selectedKeys As List(Of Guid)

    Private selectedGroup As groupView

    ''' <summary>
    ''' Order of palette ids. A palette's position here picks its swatch colour through
    ''' getPaletteIndex.
    ''' </summary>
    Private paletteList As List(Of Guid)

    Public Event updateCue(ByVal c As cue)
    Public Event updateOutput()

    Public Event TimeChanged(t As Double, scrubbing As Boolean)

    ''' <summary>
    ''' The views are cleared so the next paint rebuilds them. Selection and scroll position reset
    ''' only when a different cue object is passed, so setting the same cue again keeps the selected
    ''' keys.
    ''' </summary>
    Public Sub setCue(ByVal c As cue)
        groupViews.Clear()
        If c IsNot selectedCue Then
            selectedKeys.Clear()
            vScrollBar.scrollPos = 0
        End If
        selectedCue = c
    End Sub

    ''' <summary>
    ''' Holding Ctrl turns on multiSelect, which stops hitTest from clearing earlier selections on a
    ''' new click.
    ''' </summary>
    Private Sub cueEditor_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        If e.Control Then
            multiSelect = True
        End If
    End Sub

    ''' <summary>
    ''' Delete removes every selected key id from every attribute of every group. Because
    ''' removeKeyframe is called on each attribute, there is no need to look up which attribute owns
    ''' a key.
    ''' </summary>
    Private Sub cueEditor_KeyUp(sender As Object, e As KeyEventArgs) Handles Me.KeyUp
        If e.KeyCode = Keys.Delete AndAlso Not IsNothing(selectedCue) Then
            Dim currentList As List(Of groupData)
            ' The same getTracking test decides the write-back below, so the list that is edited
            ' is stored back into the same slot it was read from.
            If selectedCue.getTracking Then
                currentList = selectedCue.getTrackingData
            Else
                currentList = selectedCue.getCueData
            End If
            For a = 0 To selectedKeys.Count - 1
                Dim thisKey As Guid = selectedKeys(a)
                For b = 0 To currentList.Count - 1
                    For c = 0 To currentList(b).attributes.getAttributeCount - 1
                        currentList(b).attributes.getAttributeByIndex(c).removeKeyframe(thisKey)
                    Next
                Next
            Next
            If selectedCue.getTracking Then
                selectedCue.setTrackingData(currentList)
            Else
                selectedCue.setCueData(currentList)
            End If
            saveData("Cue Keyframe Deleted", fileIO.saveType.cue)
            selectedKeys.Clear()
        End If

        ' multiSelect ends on any key release made without Ctrl held.
        If Not e.Control Then
            multiSelect = False
        End If
    End Sub

    Private Sub cueEditor_MouseDoubleClick(sender As Object, e As MouseEventArgs) Handles Me.MouseDoubleClick

    End Sub

    Private startDrag As Point
    ''' <summary>
    ''' clickLoc is recorded for every button because the context menu handlers rely on it. For the
    ''' left button, startDrag is also stored, so later drag hit-tests stay on the row where the
    ''' drag began.
    ''' </summary>
    Private Sub cueViewer_MouseDown(sender As Object, e As MouseEventArgs) Handles Me.MouseDown
        clickLoc = e.Location
        If e.Button = Windows.Forms.MouseButtons.Left Then
            startDrag = e.Location
            If hitTest(e.Location) Then
                Invalidate()
            End If
        ElseIf e.Button = Windows.Forms.MouseButtons.Right Then
            ' Right-click picks the most specific menu under the pointer: a palette strip first,
            ' then an attribute track, and otherwise the group menu.
            For Each p In groupViews
                If p.bounds.Contains(e.Location) Then
                    If Not IsNothing(p.palettes) Then
                        For Each pl In p.palettes
                            If pl.bounds.Contains(e.Location) Then
                                Me.ContextMenu = PaletteContext
                                Me.ContextMenu.Show(Me, e.Location)
                                Exit Sub
                            End If
                        Next
                    End If

                    For Each track In p.tracks
                        If track.bounds.Contains(e.Location) Then
                            ' The attribute menu's second item is enabled only when the clicked
                            ' track is linked to a palette.
                            If Not track.palette = Guid.Empty Then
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

    Private mousepos As Point
    Private lastPos As Point

    ''' <summary>
    ''' Throttles TimeChanged while scrubbing by dragging; hitTest stops, checks and restarts it on
    ''' each drag move.
    ''' </summary>
    Dim scrubGate As Stopwatch

    ''' <summary>
    ''' mousepos is the pointer in client coordinates; the draw routines use it for hover tooltips.
    ''' Nothing else happens while the scrollbar is being dragged.
    ''' </summary>
    Private Sub cueViewer_MouseMove(sender As Object, e As MouseEventArgs) Handles Me.MouseMove
        mousepos = Me.PointToClient(Cursor.Position)
        If vScrollBar.dragging Then

        Else
            lastPos = e.Location
            If e.Button = Windows.Forms.MouseButtons.Left Then
                ' Hit-tests at startDrag.Y rather than e.Y, so a drag keeps acting on its starting
                ' row even when the pointer drifts up or down.
                If hitTest(New Point(e.Location.X, startDrag.Y), True) Then
                    ' A value drag is active: each pixel of upward motion adds 256. Moving from
                    ' Y=100 to Y=97 adds 768. clickLoc.Y then moves to e.Y so the next move adds
                    ' only its own delta.
                    If Not clickedGroup = Guid.Empty Then
                        If Not clickLoc.Y = e.Y Then
                            clickedValue += (clickLoc.Y - e.Y) * 256
                            selectedCue.setTrackingValue(clickedGroup, clickedType, clickedValue)
                            cueChanged = True
                            clickLoc.Y = e.Y
                        End If
                    Else
                    End If
                End If
            End If
        End If

    End Sub

    Private Sub cueViewer_MouseUp(sender As Object, e As MouseEventArgs) Handles Me.MouseUp
        ' Clearing clickedGroup ends any value drag, so the next hitTest handles track clicks
        ' again.
        clickedGroup = Guid.Empty
        If cueChanged Then
            RaiseEvent updateCue(selectedCue)
            saveData("Cue Modified", fileIO.saveType.cue)
            cueChanged = False
        End If
    End Sub

    ''' <summary>
    ''' Acts on the first group whose bounds contain clickLoc. Palettes are removed from the last
    ''' index down, because removing by index would otherwise shift the indices still to be removed.
    ''' </summary>
    Private Sub removeGroup(sender As Object, e As EventArgs)
        For Each c In groupViews
            If c.bounds.Contains(clickLoc) Then
                If Not IsNothing(c.palettes) Then
                    For i = c.palettes.Count - 1 To 0 Step -1
                        selectedCue.removePaletteByIndex(c.id, i)
                    Next
                End If
                selectedCue.removeTrackingGroup(c.id)
                buildGroups()
                Invalidate()
                RaiseEvent updateCue(selectedCue)
                saveData("Group Removed From Cue", fileIO.saveType.cue)
                Exit For
            End If
        Next
    End Sub

    Private Sub addGroup(sender As Object, e As EventArgs)

    End Sub

    ''' <summary>
    ''' Rebuilds the group menu's second submenu from the show's group tree.
    ''' </summary>
    Private Sub createGroupList()
        groupContext.MenuItems(1).MenuItems.Clear()
        addGroupsToList(showManager.groups, groupContext.MenuItems(1))
    End Sub

    ''' <summary>
    ''' Adds the group's name, then recurses into each child under the item just added, so the menu
    ''' nests like the group hierarchy: a root with children A and B becomes one item holding A and
    ''' B.
    ''' </summary>
    Private Sub addGroupsToList(g As group, m As MenuItem)
        m.MenuItems.Add(g.getName)
        For cnt As Integer = 0 To g.getChildCount - 1
            addGroupsToList(g.getChild(cnt), m.MenuItems(m.MenuItems.Count - 1))
        Next
    End Sub

    ''' <summary>
    ''' Rebuilds the group list, clears the attribute submenu (index 2), and remembers the group
    ''' under clickLoc in selectedGroup for addAttributeToGroup.
    ''' </summary>
    Private Sub createAttributeList(sender As Object, e As EventArgs)
        createGroupList()

        groupContext.MenuItems(2).MenuItems.Clear()

        For Each c In groupViews
            If c.bounds.Contains(clickLoc) Then

                selectedGroup = c

                getProfiles(showManager.groups.findByID(c.id))

            End If
        Next
    End Sub

    ''' <summary>
    ''' A group with a profile contributes that profile's attributes. A group without one recurses
    ''' into its children, so a parent lists the attributes of all its descendants' profiles. A leaf
    ''' with no profile adds nothing.
    ''' </summary>
    Private Sub getProfiles(g As group)
        Dim prf = g.getProfile
        If IsNothing(prf) Then
            Dim childCount As Integer = g.getChildCount
            If childCount > 0 Then
                For cnt As Integer = 0 To childCount - 1
                    getProfiles(g.getChild(cnt))
                Next
            End If
        Else
            addAttributesToList(g, prf)
        End If
    End Sub

    ''' <summary>
    ''' Attribute names are de-duplicated against the submenu's existing text by a linear scan. Each
    ''' newly added item gets addAttributeToGroup as its Click handler.
    ''' </summary>
    Private Sub addAttributesToList(g As group, prf As profile)
        For cnt As Integer = 0 To prf.Attributes.getAttributeCount - 1
            Dim curAttributeName As String = AttributeRegistry.getName(prf.Attributes.getAttributeByIndex(cnt).type)
            Dim nameIsInList As Boolean = False

            For cn As Integer = 0 To groupContext.MenuItems(2).MenuItems.Count - 1
                If groupContext.MenuItems(2).MenuItems(cn).Text = curAttributeName Then
                    nameIsInList = True
                    Exit For
                End If
            Next

            If nameIsInList = False Then

                groupContext.MenuItems(2).MenuItems.Add(AttributeRegistry.getName(prf.Attributes.getAttributeByIndex(cnt).type))
                AddHandler groupContext.MenuItems(2).MenuItems(groupContext.MenuItems(2).MenuItems.Count - 1).Click, AddressOf addAttributeToGroup

            End If
        Next
    End Sub

    ''' <summary>
    ''' Maps the menu text back to a type index, then finds that type's position cnt in the group's
    ''' type list. cnt then indexes the tracking data's attributes, which relies on both having the
    ''' same order. The matched attribute is turned on for tracking and given a value of 0 at the
    ''' cue's start time.
    ''' </summary>
    Private Sub addAttributeToGroup(sender As Object, e As EventArgs)
        Dim attributeName As String = DirectCast(sender, MenuItem).Text
        Dim listOfAttributes As List(Of Integer) = showManager.groups.findByID(selectedGroup.id).getTypeList

        For cnt As Integer = 0 To listOfAttributes.Count - 1
            If listOfAttributes(cnt) = AttributeRegistry.getIndex(attributeName) Then
                Dim tempList As List(Of groupData) = selectedCue.getTrackingData
                For cn As Integer = 0 To tempList.Count - 1
                    If tempList(cn).groupID = selectedGroup.id Then
                        tempList(cn).attributes.getAttributeByIndex(cnt).track = True
                        tempList(cn).attributes.getAttributeByIndex(cnt).setValue(0, selectedCue.getStartTime(False))
                        saveData("Added Cue Attribute", fileIO.saveType.cue)
                    End If
                Next
                selectedCue.setTrackingData(tempList)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Stops at the first group containing clickLoc whether or not a palette under it matched. The
    ''' palette's list index is what identifies it to the cue.
    ''' </summary>
    Private Sub removePalette(sender As Object, e As EventArgs)
        For Each g In groupViews
            If g.bounds.Contains(clickLoc) Then
                For i = 0 To g.palettes.Count - 1
                    Dim v = g.palettes(i)
                    If v.bounds.Contains(clickLoc) Then

                        selectedCue.removePaletteByIndex(g.id, i)
                        buildGroups()
                        Invalidate()
                        RaiseEvent updateCue(selectedCue)
                        saveData("Palette Removed From Cue", fileIO.saveType.cue)
                        Exit Sub
                    End If
                Next
                Exit Sub
            End If
        Next
    End Sub

    ''' <summary>
    ''' The track under clickLoc is identified to the cue by its group id and attrType; the views
    ''' are then rebuilt, redrawn, announced and saved.
    ''' </summary>
    Private Sub removeAttribute(sender As Object, e As EventArgs)
        For Each g In groupViews
            If g.bounds.Contains(clickLoc) Then

                For i = 0 To g.tracks.Count - 1
                    If g.tracks(i).bounds.Contains(clickLoc) Then
                        selectedCue.removeTrackingByAttribute(g.id, g.tracks(i).attrType)
                        buildGroups()
                        Invalidate()
                        RaiseEvent updateCue(selectedCue)
                        saveData("Attribute Removed From Cue", fileIO.saveType.cue)
                        Exit Sub
                    End If
                Next
                Exit Sub
            End If
        Next
    End Sub

    ''' <summary>
    ''' Same lookup as removeAttribute, but it detaches the attribute from its palette instead of
    ''' removing it.
    ''' </summary>
    Private Sub unlinkAttribute(sender As Object, e As EventArgs)
        For Each g In groupViews
            If g.bounds.Contains(clickLoc) Then

                For i = 0 To g.tracks.Count - 1
                    If g.tracks(i).bounds.Contains(clickLoc) Then
                        selectedCue.unlinkPaletteByAttribute(g.id, g.tracks(i).attrType)
                        buildGroups()
                        Invalidate()
                        RaiseEvent updateCue(selectedCue)
                        saveData("Attribute Unlinked From Palette", fileIO.saveType.cue)
                        Exit Sub
                    End If
                Next
                Exit Sub
            End If
        Next
    End Sub

    ''' <summary>
    ''' Effect and group views are rebuilt from selectedCue on every paint, so hit-testing always
    ''' uses the layout from the latest paint. Exceptions are logged, not rethrown, so a drawing
    ''' error does not escape the Paint handler.
    ''' </summary>
    Private Sub cueViewer_Paint(sender As Object, e As PaintEventArgs) Handles Me.Paint
        Try
            startPaintTimer()
            ' simplifyInterface trades anti-aliasing and text quality for speed.
            If showManager.settings.simplifyInterface Then
                e.Graphics.SmoothingMode = SmoothingMode.None
                e.Graphics.CompositingQuality = CompositingQuality.HighSpeed
                e.Graphics.TextRenderingHint = Drawing.Text.TextRenderingHint.SingleBitPerPixelGridFit
            Else
                e.Graphics.SmoothingMode = SmoothingMode.AntiAlias
                e.Graphics.CompositingQuality = CompositingQuality.Default
                e.Graphics.TextRenderingHint = Drawing.Text.TextRenderingHint.SystemDefault
            End If

            e.Graphics.Clear(PanelLight.Color)

            If Not IsNothing(selectedCue) Then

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
                ' The scrollbar is enabled when content extends below the control. For example,
                ' last bottom 450 plus scrollPos 100 gives 550, which exceeds a height of 500, so
                ' it is enabled.
                If groupViews(groupViews.Count - 1).bounds.Bottom + vScrollBar.scrollPos > Me.Height Then
                    vScrollBar.enabled = True
                Else
                    vScrollBar.enabled = False
                End If

            End If

            If groupViews.Count = 0 And effectViews.Count = 0 Then
                Dim drawFormat As New StringFormat
                e.Graphics.DrawString("No Cue Data", New Font("Arial", 10, FontStyle.Regular), ContentLight, New Point(5, 5), drawFormat)
                vScrollBar.enabled = False
            End If
            ' The base container paint runs after the cue content, so its drawing lands on top.
            MyBase.container_Paint(sender, e)
            stopPaintTimer()
        Catch ex As Exception
            logError(ex.Message, ex.StackTrace)
        End Try
    End Sub

    Private Sub drawEffects(gr As Graphics)
        Dim drawFont As New StringFormat()
        drawFont.Alignment = StringAlignment.Center
        drawFont.LineAlignment = StringAlignment.Center
        drawFont.FormatFlags = StringFormatFlags.NoWrap

        ' Each effect is drawn as a button labelled with its file name without the path.
        For Each f In effectViews
            addButton(getFilenameFromPath(f.name, False), f.bounds, gr, False)
            If f.bounds.Contains(mousepos) Then
                setToolTip(getFilenameFromPath(f.name, False) & " effect.", mousepos, False)
            End If
        Next

    End Sub

    Private Sub drawGroup(g As groupView, gr As Graphics)
        Dim showCueData As Boolean
        'Draw Group Stuff Here
        addRoundedRectangle(New Rectangle(g.bounds.X - 8, g.bounds.Y - 4, g.bounds.Width + 10, g.bounds.Height + 8), gr, Valnevo.PanelDim, Pens.Transparent, "")

        Using nameFont As New Font("Arial", 10)
            gr.DrawString(g.Name, nameFont, Valnevo.LightText, g.bounds.X + 2, g.bounds.Y + 1)
        End Using

        If g.expanded = True Then
            'Draw the Group Icon and Label
            Dim iBounds As Rectangle = iconRect

            ' The icon shrinks when the group is shorter than the icon plus 1.5 track heights. For
            ' example, trackHeight 20 and group height 60 give a 30×30 icon.
            If g.bounds.Height < iBounds.Height + trackHeight + (trackHeight / 2) Then
                iBounds.Height = g.bounds.Height - trackHeight - (trackHeight / 2)
                iBounds.Width = g.bounds.Height - trackHeight - (trackHeight / 2)
            End If

            Dim labelFormat As New StringFormat
            labelFormat.Alignment = StringAlignment.Center
            labelFormat.LineAlignment = StringAlignment.Center
            Dim output As String = ""

            'Draw the palettes
            If Not IsNothing(g.palettes) Then
                For cnt As Integer = 0 To g.palettes.Count - 1
                    gr.FillRectangle(ContentLight, g.palettes(cnt).bounds)
                    ' The swatch colour comes from the palette's position in paletteList. It is a
                    ' square whose side is the strip height minus 4.
                    Using palBrush As New SolidBrush(ColorFromInt(getPaletteIndex(g.palettes(cnt).id), 16)), palFont As New Font("Arial", 9)
                        gr.FillRectangle(palBrush, New Rectangle(g.palettes(cnt).bounds.X + 2, g.palettes(cnt).bounds.Y + 2, g.palettes(cnt).bounds.Height - 4, g.palettes(cnt).bounds.Height - 4))
                        gr.DrawString(g.palettes(cnt).name & " Palette", palFont, LightText, g.palettes(cnt).bounds, labelFormat)
                    End Using
                    If g.palettes(cnt).bounds.Contains(mousepos) Then
                        setToolTip(getFilenameFromPath("Palette """ & g.palettes(cnt).name, False) & """ applied to this group.", mousepos, False)
                    End If
                Next
            End If

            Dim attributeLabelFormat As New StringFormat
            'Draw the attributes
            For i = 0 To g.tracks.Count - 1
                ' A linked track shows a square in its palette's colour, matching the palette
                ' strip above it.
                If g.tracks(i).palette = Guid.Empty Then
                    gr.FillRectangle(ContentMid, g.tracks(i).bounds)
                Else
                    gr.FillRectangle(ContentMid, g.tracks(i).bounds)
                    Using trackBrush As New SolidBrush(ColorFromInt(getPaletteIndex(g.tracks(i).palette), 16, 0.8))
                        gr.FillRectangle(trackBrush, New Rectangle(g.tracks(i).bounds.X + 2, g.tracks(i).bounds.Y + 2, g.tracks(i).bounds.Height - 4, g.tracks(i).bounds.Height - 4))
                    End Using
                End If

                attributeLabelFormat.FormatFlags = StringFormatFlags.NoWrap
                attributeLabelFormat.Alignment = StringAlignment.Center
                attributeLabelFormat.LineAlignment = StringAlignment.Center
                ' Capitalises the first letter for display; this needs a name at least one
                ' character long.
                Dim firstChar As String = g.tracks(i).name.Substring(0, 1)
                Dim restOfString As String = g.tracks(i).name.Substring(1, g.tracks(i).name.Length - 1)
                Using trackFont As New Font("Arial", 9)
                    gr.DrawString(firstChar.ToUpper & restOfString, trackFont, LightText, g.tracks(i).labelBounds, attributeLabelFormat)
                End Using
                If g.tracks(i).bounds.Contains(mousepos) Then
                    If g.tracks(i).palette = Guid.Empty Then
                        setToolTip(firstChar.ToUpper & restOfString & " attribute.", mousepos, False)
                    Else
                        setToolTip(firstChar.ToUpper & restOfString & " attribute linked to palette """ & showManager.palettes.getPaletteName(g.tracks(i).palette) & """.", mousepos, False)
                    End If
                End If

                ' The value is a 16-bit number shown three ways: raw, percent as
                ' floor(v/65535*100), or 8-bit as floor(v/256). For example, 32768 shows as 50
                ' percent or 128.
                If currentValueMode = ValueMode.Value_16_Bit Then
                    addRoundedRectangle(g.tracks(i).fadeBounds, gr, ContentMid, Pens.Black, g.trackData.attributes.getAttribute(g.tracks(i).attrType).value.ToString)
                ElseIf currentValueMode = ValueMode.Value_Percent Then
                    addRoundedRectangle(g.tracks(i).fadeBounds, gr, ContentMid, Pens.Black, Math.Floor((g.trackData.attributes.getAttribute(g.tracks(i).attrType).value / 65535) * 100).ToString)
                Else
                    addRoundedRectangle(g.tracks(i).fadeBounds, gr, ContentMid, Pens.Black, Math.Floor((g.trackData.attributes.getAttribute(g.tracks(i).attrType).value / 256)).ToString)
                End If
                ' Keys are drawn only for unlinked tracks. When keys lie beyond the cue end, a bar
                ' at the right edge shows how many.
                If g.tracks(i).palette = Guid.Empty Then
                    For k = 0 To g.tracks(i).keys.Count - 1
                        drawKeyframe(gr, g.tracks(i).keys(k), False)
                    Next

                    If g.tracks(i).keysPastEnd > 0 Then
                        gr.FillRectangle(ControlSelect, New Rectangle(g.tracks(i).bounds.Right - 1, g.tracks(i).bounds.Top, 3, g.tracks(i).bounds.Height))
                        gr.DrawString(g.tracks(i).keysPastEnd.ToString, largeFont, ControlSelect, g.tracks(i).bounds.Right + 3, g.tracks(i).bounds.Y)
                    End If

                    If g.tracks(i).fadeBounds.Contains(mousepos) Then
                        setToolTip("Adjust keyframe values for this attribute", mousepos, False)
                    End If
                Else
                    If g.tracks(i).fadeBounds.Contains(mousepos) Then
                        setToolTip("Current value set by palette", mousepos, False)
                    End If
                End If

                'Draw the time cursor
                If timeHandler.time >= cueStart And timeHandler.time <= cueStart + cueLength Then
                    Dim ratio As Double = g.tracks(i).bounds.Width / cueLength
                    Using cursorPen As New Pen(ControlSelect)
                        gr.DrawLine(cursorPen, New Point(g.tracks(i).bounds.X + CInt((timeHandler.time - cueStart) * ratio), g.tracks(i).bounds.Y), New Point(g.tracks(i).bounds.X + CInt((timeHandler.time - cueStart) * ratio), g.tracks(i).bounds.Bottom))
                    End Using
                End If
            Next
            If showCueData Then
                labelFormat.FormatFlags = StringFormatFlags.NoWrap
                Dim r As New Rectangle(Me.PointToClient(Cursor.Position), New Size(80, 20))
                Using dataBrush As New SolidBrush(Color.FromArgb(180, Color.DimGray)), dataFont As New Font("Arial", 10)
                    gr.FillRectangle(dataBrush, r)
                    gr.DrawString(output, dataFont, LightText, r, labelFormat)
                End Using
            End If
        End If
    End Sub

    Private Sub drawKeyframe(gr As Graphics, key As keyframeObject, selected As Boolean)
        Dim keyBrush As SolidBrush

        ' The diamond joins the midpoints of the key bounds' four edges.
        Dim canvas As New GraphicsPath
        Dim pts(3) As Point
        Dim keybounds As Rectangle = key.bounds

        If key.bounds.Contains(mousepos) Then
            setToolTip("Attribute keyframe.", mousepos, False)
        End If

        pts(0).X = CInt(keybounds.Width / 2 + keybounds.X)
        pts(0).Y = keybounds.Y
        pts(1).X = keybounds.Right
        pts(1).Y = keybounds.Y + CInt(keybounds.Height / 2)
        pts(2).X = CInt(keybounds.Width / 2 + keybounds.X)
        pts(2).Y = keybounds.Bottom
        pts(3).X = keybounds.X
        pts(3).Y = keybounds.Y + CInt(keybounds.Height / 2)
        canvas.AddPolygon(pts)
        canvas.CloseFigure()

        ' Selection comes from selectedKeys, not from the selected argument. Selected keys get a
        ' white 2-pixel outline and the brighter fill.
        If selectedKeys.Contains(key.id) Then
            keyBrush = ControlSelect
            gr.DrawPath(New Pen(Brushes.White, 2), canvas)
        Else
            keyBrush = ControlSelectDim
        End If

        gr.FillPath(keyBrush, canvas)
    End Sub

    ''' <summary>
    ''' Scales a 0 to 65535 value to a 0 to 1 fraction; 65535 gives 1.0.
    ''' </summary>
    Private Function intToPercent(ByVal value As Integer) As Double
        Return value / 65535
    End Function

    Private Function getPaletteName(ByVal paletteID As Guid) As String
        ' Guid.Empty means no palette, so it returns an empty name without a lookup.
        If paletteID = Guid.Empty Then
            Return ""
        Else
            Return showManager.palettes.getPaletteName(paletteID)
        End If
    End Function

    ''' <summary>
    ''' Returns the id's position in paletteList, or -1 if the id is not listed.
    ''' </summary>
    Private Function getPaletteIndex(ByVal paletteID As Guid) As Integer
        For cnt As Integer = 0 To paletteList.Count - 1
            If paletteList(cnt) = paletteID Then
                Return cnt
            End If
        Next
        Return -1
    End Function

    Private Function hitTest(ByVal pt As Point, Optional drag As Boolean = False) As Boolean
        ' Unless Ctrl is held or this is a drag, every key currently in view is deselected first,
        ' so a plain click replaces the selection.
        For Each g In groupViews
            For Each t In g.tracks
                For Each k In t.keys
                    If Not multiSelect And Not drag Then
                        selectedKeys.Remove(k.id)
                    End If
                Next
            Next
        Next
        For Each viewGroup In groupViews
            If viewGroup.bounds.Contains(pt) Then
                For Each vars In viewGroup.tracks
                    ' Track hits are skipped while a value drag holds clickedGroup. x maps to time
                    ' as cueStart + (pt.X - bounds.X) * cueLength / bounds.Width. For example, 100
                    ' pixels into a 400-pixel track with cueStart 5 and cueLength 10 gives 7.5.
                    If vars.bounds.Contains(pt) And clickedGroup = Guid.Empty Then
                        Dim clickedTime As Double
                        clickedTime = (pt.X - vars.bounds.X)
                        Dim ratio As Double = vars.bounds.Width / cueLength
                        clickedTime /= ratio
                        clickedTime += cueStart
                        Dim foundKey As Boolean = False

                        ' On a click, the first not-yet-selected key under the point is added, and
                        ' the time snaps to that key. Keys that are already selected stay as they
                        ' are.
                        If Not drag Then
                            For Each ky In vars.keys
                                If ky.bounds.Contains(pt) And Not foundKey Then
                                    If Not selectedKeys.Contains(ky.id) Then
                                        selectedKeys.Add(ky.id)
                                        clickedTime = ky.time
                                        foundKey = True
                                    End If
                                End If
                            Next
                        Else
                            ' On a drag, setTime is called with each selected id on every
                            ' attribute of every group, so selected keys move to the pointer's
                            ' time. Having any selection suppresses scrubbing.
                            Dim currentList As List(Of groupData)
                            If selectedCue.getTracking Then
                                currentList = selectedCue.getTrackingData
                            Else
                                currentList = selectedCue.getCueData
                            End If
                            For a = 0 To selectedKeys.Count - 1
                                Dim thisKey As Guid = selectedKeys(a)
                                For b = 0 To currentList.Count - 1
                                    For c = 0 To currentList(b).attributes.getAttributeCount - 1
                                        currentList(b).attributes.getAttributeByIndex(c).setTime(thisKey, clickedTime)
                                        cueChanged = True
                                    Next
                                Next
                            Next
                            If selectedCue.getTracking Then
                                selectedCue.setTrackingData(currentList)
                            Else
                                selectedCue.setCueData(currentList)
                            End If
                            If selectedKeys.Count > 0 Then
                                foundKey = True
                            End If
                        End If
                        ' Scrubbing with nothing selected: the first drag move only starts
                        ' scrubGate, and later moves raise TimeChanged and restart it.
                        If drag And Not foundKey Then
                            scrubGate.Stop()
                            If scrubGate.ElapsedTicks > 0 Then
                                RaiseEvent TimeChanged(clickedTime, True)
                                scrubGate.Reset()
                                scrubGate.Start()
                            Else
                                If Not scrubGate.IsRunning Then scrubGate.Start()
                            End If
                            Return True
                        ElseIf Not drag Then
                            RaiseEvent TimeChanged(clickedTime, True)
                            Return True
                        End If
                    Else
                        ' Reached when the point is not on a track or a value drag is already
                        ' active. If the drag began in an unlinked track's value box, the
                        ' attribute whose registry name matches the track is captured. While a
                        ' drag is active this re-reads its current value each move, and MouseMove
                        ' then adds the new delta.
                        If vars.fadeBounds.Contains(startDrag) Then
                            If vars.palette = Guid.Empty Then
                                Dim currentList As List(Of groupData)
                                If selectedCue.getTracking Then
                                    currentList = selectedCue.getTrackingData
                                Else
                                    currentList = selectedCue.getCueData
                                End If
                                For cnt As Integer = 0 To currentList.Count - 1
                                    If currentList(cnt).groupID = viewGroup.trackData.groupID Then

                                        Dim trackData As groupData = currentList(cnt)
                                        For c = 0 To 0
                                            For d = 0 To trackData.attributes.getAttributeCount - 1
                                                If vars.name = AttributeRegistry.getName(trackData.attributes.getAttributeByIndex(d).type) Then
                                                    clickedGroup = currentList(cnt).groupID
                                                    clickedType = trackData.attributes.getAttributeByIndex(d).type
                                                    clickedValue = trackData.attributes.getAttributeByIndex(d).value
                                                    Exit For
                                                End If
                                            Next
                                            Exit For
                                        Next
                                        If selectedCue.getTracking Then
                                            selectedCue.setTrackingData(currentList)
                                        Else
                                            selectedCue.setCueData(currentList)
                                        End If
                                        RaiseEvent updateOutput()
                                        cueChanged = True
                                        Return True
                                    End If
                                Next
                            End If
                        Else

                        End If
                    End If
                Next
            End If
        Next
        ' Nothing was hit, so the caller does not redraw.
        Return False
    End Function
End Class
