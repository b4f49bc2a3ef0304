''' <summary>
''' Lays out and paints a tree of group containers on a zoomable panel, and lets the user edit that
''' layout on a cell grid. Each container wraps a Group and keeps its children in a list. A child is
''' placed by a cell rectangle (gridFootprint) in its parent's grid, while the root is placed by its
''' world Bounds, the zoom and the center. BuildDraw must run top-down before Draw: it computes
''' screen rectangles and cached brushes under syncObject, and Draw reads them to paint each parent
''' before its children. Hit testing, drag offsets and resizing use the rectangles left by the last
''' build and draw, and getState/setState save and restore the layout as name/value pairs.
''' </summary>
Public Class groupContainer
    ''' <summary>
    ''' For the root, a world-space rectangle whose X and Y act as its center, because modRect
    ''' subtracts half the scaled size. For a child, BuildDraw overwrites it each pass with the
    ''' screen-pixel cell area taken from the parent's grid.
    ''' </summary>
    Public Bounds As RectangleF
    Public gridBounds As RectangleF
    Public panelBounds As RectangleF
    ''' <summary>
    ''' Screen rectangle before fixtures are squared. Children size their cells from it, and hit
    ''' testing and getGridFieldSize read it, so it has to be current before any of them run.
    ''' </summary>
    Public asDrawnBounds As RectangleF
    Public Group As Group
    Public Parent As groupContainer
    Public children As New List(Of groupContainer)
    Public edit As Boolean = False
    Public ignoreChildren As Boolean = False
    Public selected As Boolean
    ''' <summary>
    ''' Side length of each edit handle square, in screen pixels.
    ''' </summary>
    Private handleSize As New SizeF(10, 10)
    Private margin As Integer = 12
    Private depth As Integer = 0
    ''' <summary>
    ''' Eight handle squares that DrawHandles fills. Their indexes match the first eight hitType
    ''' values, so hitTest can turn an index straight into a hitType.
    ''' </summary>
    Private rectHandles(7) As RectangleF
    ''' <summary>
    ''' Cell grid in which this container's children claim regions. The constructor shrinks it to
    ''' 1x1 for fixtures, and createChildren and setState resize it.
    ''' </summary>
    Public grid As New Grid(10, 4)
    ''' <summary>
    ''' Cell rectangle this container occupies in its parent's grid. A root leaves it unused.
    ''' </summary>
    Public gridFootprint As New Rectangle(0, 0, 1, 1)
    ''' <summary>
    ''' True when the wrapped group has a profile at construction, meaning it is drawn as a fixture
    ''' circle. BuildDraw uses it to square the draw rectangle.
    ''' </summary>
    Private bFixture As Boolean
    ''' <summary>
    ''' Drawing rectangle from the last BuildDraw, squared and centered for fixtures. rI is the same
    ''' area rounded to integers for GDI+ calls.
    ''' </summary>
    Private r As RectangleF
    Private rI As Rectangle
    Private p As Pen
    Private groupBrush As SolidBrush, holdBrush As New SolidBrush(Color.MistyRose)
    Private selectedBrush As SolidBrush = uiElements.ControlSelect
    Private trackPen As Pen
    Private baseColor As Color
    Private IntensityBrush, fixtureBrush As SolidBrush
    Private fixturePos As Rectangle
    Private isFixture As Boolean = False
    ''' <summary>
    ''' Set by BuildDraw when the rectangle touches the screen. Draw then skips painting this
    ''' container but still visits its children.
    ''' </summary>
    Private drawMe As Boolean = False
    Private isBuilt As Boolean = False
    Private dark As New SolidBrush(uiElements.ContentDark.Color)
    Private mid As New SolidBrush(uiElements.ContentMid.Color)
    Private light As New SolidBrush(uiElements.ContentLight.Color)
    Private hold As New SolidBrush(uiElements.HoldNormal.Color)
    ''' <summary>
    ''' BuildDraw writes r, rI, brushes, pens and fixturePos while holding this lock, and Draw reads
    ''' them while holding it. A frame is therefore painted from one complete build.
    ''' </summary>
    Private syncObject As New Object
    ''' <summary>
    ''' A child's depth is one more than its parent's. A group with a profile gets a single-cell
    ''' grid, since fixtures hold no children.
    ''' </summary>
    Sub New(grp As Group, rect As Rectangle, p As groupContainer)
        Bounds = rect
        Group = grp
        Parent = p
        If Not IsNothing(p) Then
            Me.depth = p.depth + 1
        End If
        If Not IsNothing(grp.getProfile()) Then
            grid.setSize(1, 1)
            bFixture = True
        End If
    End Sub
    ''' <summary>
    ''' Call after reparenting a subtree. Depth picks the alternating light and mid fill, so stale
    ''' depths would give nested boxes the same shade as their parent.
    ''' </summary>
    Sub recalculateDepth()
        If Not IsNothing(Parent) Then
            depth = Parent.depth + 1
        End If
        For Each c In children
            c.recalculateDepth()
        Next
    End Sub
    ''' <summary>
    ''' Depth-first search by reference, checking this container before its children in list order.
    ''' The first match is returned, or Nothing when no container holds the group.
    ''' </summary>
    Public Function findByGroup(grp As Group) As groupContainer
        If Me.Group Is grp Then
            Return Me
        Else
            For i = 0 To children.Count - 1
                Dim m As groupContainer = children(i).findByGroup(grp)
                If Not IsNothing(m) Then
                    Return m
                End If
            Next
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' Adds to lst every container in this subtree whose shape lies entirely inside r, as for a
    ''' marquee selection. Children are always visited, even when the parent is not contained.
    ''' </summary>
    Public Sub getContainedByRectangle(r As RectangleF, lst As List(Of groupContainer))
        If Not IsNothing(Me.Group.getProfile()) Then
            ' A fixture is tested against a square from the middle 40% band of its cell. For
            ' example, Bounds (0,0,100,100) gives a band (0,30,100,40), which is trimmed to a
            ' centered square (30,30,40,40).
            Dim rb As RectangleF = Bounds
            rb.Y += rb.Height * 0.3
            rb.Height = rb.Height * 0.4
            If rb.Width < rb.Height Then
                Dim excess As Single = rb.Height - rb.Width
                rb.Height = rb.Width
                rb.Y += excess / 2
            Else
                Dim excess As Single = rb.Width - rb.Height
                rb.Width = rb.Height
                rb.X += excess / 2
            End If
            If r.Contains(rb) Then
                lst.Add(Me)
            End If
        Else
            ' Non-fixture containers use their padded screen rectangle, so the box has to be
            ' wholly enclosed.
            If r.Contains(asDrawnBounds) Then
                lst.Add(Me)
            End If
        End If
        For Each child In children
            child.getContainedByRectangle(r, lst)
        Next
    End Sub
    ''' <summary>
    ''' Collects selected containers in pre-order: this container first, then each child subtree in
    ''' list order.
    ''' </summary>
    Sub getSelectedChildren(lst As List(Of groupContainer))
        If selected Then
            lst.Add(Me)
        End If
        For i = 0 To children.Count - 1
            children(i).getSelectedChildren(lst)
        Next
    End Sub
    ''' <summary>
    ''' Removes every selected container below the root from its parent's list and frees its cells
    ''' in the parent's grid. A root with no parent is never removed.
    ''' </summary>
    Sub deleteSelected()
        If selected Then
            If Not IsNothing(Parent) Then
                Parent.children.Remove(Me)
                Parent.grid.clearRegion(gridFootprint.X, gridFootprint.Y, gridFootprint.Width, gridFootprint.Height)
            End If
        End If
        ' Goes backwards because a child that deletes itself calls Remove on this very list while
        ' the loop is running. The descendants of a removed container are still visited.
        For i = children.Count - 1 To 0 Step -1
            children(i).deleteSelected()
        Next
    End Sub
    ''' <summary>
    ''' Builds the container tree from the group tree, one container per child group, and places
    ''' each in the first free 1x1 cell of this grid. Call it on a fresh root, since children are
    ''' added on every call.
    ''' </summary>
    Sub createChildren()
        ' The root is sized from its child count. setSize takes columns then rows, matching the
        ' order getState writes, so three child groups give 1 column by 3 rows. A root with no
        ' children gets 6x4.
        If IsNothing(Parent) Then
            If Me.Group.getChildCount() > 0 Then
                grid.setSize(1, Me.Group.getChildCount())
            Else
                grid.setSize(6, 4)
            End If
        End If
        For i = 0 To Me.Group.getChildCount() - 1
            ' The zero rectangle is a placeholder. BuildDraw recomputes a child's Bounds from its
            ' footprint and its parent's layout.
            Dim c As New groupContainer(Me.Group.getChild(i), New Rectangle(0, 0, 0, 0), Me)
            c.depth = Me.depth + 1
            children.Add(c)
            c.gridFootprint.Location = grid.setFirstAvailableField(c, 1, 1)
            c.gridFootprint.Width = 1
            c.gridFootprint.Height = 1
            ' A non-fixture child gets one column per child group in a single row, so its own
            ' children line up side by side.
            If IsNothing(Me.Group.getChild(i).getProfile()) Then
                c.grid.setSize(c.Group.getChildCount, 1)
            End If
            c.createChildren()
        Next
    End Sub
    ''' <summary>
    ''' Size of one cell of this grid on screen, found by dividing asDrawnBounds by the column and
    ''' row counts. For example, 200x100 with 4 columns and 2 rows gives 50x50 cells.
    ''' </summary>
    Public Function getGridFieldSize() As SizeF
        Dim s As SizeF
        s.Width = asDrawnBounds.Width / grid.Columns
        s.Height = asDrawnBounds.Height / grid.Rows
        Return s
    End Function

#Region "Neon"
    ''' <summary>
    ''' Layout pass for one frame. It must run on the root, which then recurses, before Draw,
    ''' because each child reads its parent's freshly computed asDrawnBounds. The Group values are
    ''' read before the lock is taken, so the lock is held only while fields are written.
    ''' </summary>
    Sub BuildDraw(zoom As Single, center As PointF, screenBounds As RectangleF)
        Dim isFixture As Boolean = Not IsNothing(Me.Group.getProfile())
        Dim ignored As Boolean = Me.Group.isIgnored()
        Dim isHeld As Boolean = Me.Group.isHold()
        Dim intensity As Integer = Me.Group.getIntensity()
        Dim col As Color = Me.Group.getColor()
        Dim failed As Boolean = isFixture AndAlso Me.Group.getProfile().profileFailed
        Dim pan As Integer = Me.Group.getPan()
        Dim tilt As Integer = Me.Group.getTilt()
        Dim invertPan As Boolean = isFixture AndAlso Me.Group.getProfile().invertPan
        Dim invertTilt As Boolean = isFixture AndAlso Me.Group.getProfile().invertTilt
        Dim sf As New StringFormat
        SyncLock syncObject
            ' The root maps its world Bounds to the screen with zoom and center. Every other
            ' container derives its rectangle from its parent's grid.
            If Parent Is Nothing Then
                gridBounds = Bounds
                r = modRect(gridBounds, zoom, center)
                asDrawnBounds = r
            Else
                Dim fieldSize As SizeF = Parent.getGridFieldSize()
                ' The cell area is the footprint times the parent's cell size, moved by the
                ' parent's on-screen origin. For example, footprint (1,0,2,1) with 50x50 cells at
                ' parent origin (100,100) gives (150,100,100,50).
                Bounds = New RectangleF(New PointF(fieldSize.Width * gridFootprint.X, fieldSize.Height * gridFootprint.Y), New SizeF(fieldSize.Width * gridFootprint.Width, fieldSize.Height * gridFootprint.Height))
                Bounds.X += Parent.asDrawnBounds.X
                Bounds.Y += Parent.asDrawnBounds.Y
                ' Padding is 5% of the width and 10% of the height, each capped at 20 pixels. For
                ' example, a 100x50 cell gets 5 and 5, leaving a 90x40 inner rectangle.
                Dim xBuf As Single = Bounds.Width * 0.05
                If xBuf > 20 Then xBuf = 20
                Dim yBuf As Single = Bounds.Height * 0.1
                If yBuf > 20 Then yBuf = 20
                gridBounds = New RectangleF(Bounds.X + xBuf, Bounds.Y + yBuf, CInt(Bounds.Width - xBuf * 2), CInt(Bounds.Height - yBuf * 2))
                r = gridBounds
                ' Stored before squaring, so a fixture's hit area and cell size span the whole
                ' padded cell while only the drawn circle is square.
                asDrawnBounds = r
                ' A fixture is drawn as a circle, so the longer side is cut to match the shorter
                ' one and the square is centered. For example, 90x40 becomes 40x40, shifted right
                ' by 25.
                If bFixture Then
                    If r.Width < r.Height Then
                        Dim excess As Single = r.Height - r.Width
                        r.Height = r.Width
                        r.Y += excess / 2
                    Else
                        Dim excess As Single = r.Width - r.Height
                        r.Width = r.Height
                        r.X += excess / 2
                    End If
                End If
            End If
            If Not IsNothing(Parent) Then
                Parent.getGridFieldSize()
            End If
        End SyncLock

        ' Off-screen containers set drawMe to False and still rebuild their children, so the
        ' children update their own flags and layout.
        If screenBounds.IntersectsWith(r) Or screenBounds.Contains(r) Then
            SyncLock syncObject
                drawMe = True
                ' Integer copy of r for the Graphics and uiElements calls that Draw makes.
                rI = New Rectangle(r.X, r.Y, r.Width, r.Height)
                If selected Then
                    p = Pens.Red
                Else
                    p = Pens.Black
                End If
                ' A container with children, or without a profile, is drawn as a box. Only a
                ' childless group with a profile takes the fixture branch.
                If children.Count > 0 Or Not isFixture Then
                    ' The pen is rebuilt on every pass, so the previous one is disposed first to
                    ' avoid leaking GDI handles.
                    If trackPen IsNot Nothing Then trackPen.Dispose()
                    If Not ignored Then
                        trackPen = New Pen(hold, 4)
                    Else
                        trackPen = New Pen(dark, 2)
                    End If
                    If selected Then
                        If isHeld Then
                            groupBrush = holdBrush
                        Else
                            ' Fill shade alternates with depth, so each level of nesting contrasts
                            ' with its parent. A held, selected group uses holdBrush instead.
                            If depth Mod 2 = 0 Then
                                groupBrush = light
                            Else
                                groupBrush = mid
                            End If
                        End If
                    Else
                        If depth Mod 2 = 0 Then
                            groupBrush = light
                        Else
                            groupBrush = mid
                        End If
                    End If
                Else
                    Me.isFixture = True
                    ' Intensity is divided by 65535 to scale the group color. For example,
                    ' intensity 32768 with color (200,100,0) gives about (100,50,0).
                    Dim b As Double = intensity / 65535
                    baseColor = col
                    If IntensityBrush IsNot Nothing Then IntensityBrush.Dispose()
                    IntensityBrush = New SolidBrush(Color.FromArgb(b * baseColor.R, b * baseColor.G, b * baseColor.B))
                    If failed Then
                        If fixtureBrush IsNot Nothing Then fixtureBrush.Dispose()
                        fixtureBrush = New SolidBrush(Color.Red)
                    Else
                        ' When the fixture is 8 pixels wide or less and has not failed, the
                        ' previous fixtureBrush is kept, because Draw does not fill the outer
                        ' circle at that size.
                        If rI.Width > 8 Then
                            If fixtureBrush IsNot Nothing Then fixtureBrush.Dispose()
                            fixtureBrush = New SolidBrush(baseColor)
                        End If
                    End If
                    Dim beam As Double = 0.5
                    Dim dPan As Integer = pan
                    Dim dTilt As Integer = tilt
                    ' An inverted axis mirrors the value, so 0 and 65535 swap ends.
                    If invertPan Then dPan = 65535 - dPan
                    If invertTilt Then dTilt = 65535 - dTilt
                    Dim fPos As Point
                    ' The beam square is half the fixture size and slides across the other half.
                    ' For example, with r.Width 40, pan 0 puts it at the left edge, pan 65535
                    ' moves it 20 pixels right, and its right edge then meets the fixture's edge.
                    fPos.X = dPan * ((r.Width / 65535) * (1 - beam))
                    fPos.Y = dTilt * ((r.Height / 65535) * (1 - beam))
                    fixturePos = New Rectangle(rI.X + fPos.X, rI.Y + fPos.Y, r.Width * beam, r.Height * beam)
                End If
            End SyncLock

            ' Children are built after this container's rectangles are set, since their layout
            ' depends on them.
            For Each child In children
                child.BuildDraw(zoom, center, screenBounds)
            Next
            isBuilt = True
        Else
            ' Off-screen containers still recurse, because a child can reach the screen even when
            ' its parent's rectangle does not.
            drawMe = False
            For Each child In children
                child.BuildDraw(zoom, center, screenBounds)
            Next
        End If

    End Sub

    ''' <summary>
    ''' Paints the state left by the last BuildDraw, then the children on top of it. Any exception
    ''' in this subtree is caught and dropped for this frame.
    ''' </summary>
    Sub Draw(g As Graphics, zoom As Single, center As PointF, screenBounds As RectangleF)
        Try
            If Not drawMe Then
                For Each child In children
                    child.Draw(g, zoom, center, screenBounds)
                Next
                Exit Sub
            End If

            SyncLock syncObject
                Dim sf As New StringFormat
                Dim m As Single
                If g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias Then
                    Dim n As Date = Date.Now
                    ' With antialiasing the selection outline pulses. Date ticks are 100 ns, so
                    ' the width runs from 1 to 4 pixels about every 1.57 seconds. Without
                    ' antialiasing it stays at 3.
                    m = (Math.Abs(Math.Sin(n.Ticks / 5000000)) * 3) + 1
                Else
                    m = 3
                End If
                ' Uses the isFixture field, which BuildDraw sets once a childless profiled group
                ' has been on screen. It is a different value from BuildDraw's local of the same
                ' name.
                If Not isFixture Then
                    uiElements.addRoundedRectangle(rI, g, groupBrush, trackPen, "", Nothing, Nothing)
                    If selected Then
                        Using selPen As New Pen(uiElements.ControlSelect, m)
                            uiElements.addRoundedRectangle(New Rectangle(rI.X - 3, rI.Y - 3, rI.Width + 6, rI.Height + 6), g, Brushes.Transparent, selPen, "", Nothing, Nothing)
                        End Using
                    End If
                    sf.LineAlignment = StringAlignment.Near
                    sf.Alignment = StringAlignment.Center
                    sf.FormatFlags = StringFormatFlags.NoWrap
                    Dim fSize As Integer = r.Height * 0.028
                    Dim ba As SizeF
                    Using measureFont As New Font("Arial", 9)
                        ba = g.MeasureString(Me.Group.getName(), measureFont)
                    End Using
                    ' The name is measured at 9 pt. If it does not fit, the size is scaled down by
                    ' the width ratio. For example, a name 105 wide in a box 100 wide gives 9 ×
                    ' 0.95, about 8.6, which rounds to 9 and is drawn. At 120 wide the result
                    ' rounds to 7 and no label is drawn.
                    If ba.Width < r.Width Then
                        fSize = 9
                    Else
                        fSize = 9 * (r.Width / ba.Width)
                        ba.Width = r.Width
                        ba.Height = fSize
                    End If
                    If fSize > 8 Then
                        ' The label sits centered on the box's top edge, raised by half the font
                        ' size, over a dark rounded backing.
                        uiElements.addRoundedRectangle(New Rectangle(CInt((r.Width * 0.5) + r.X) - CInt(ba.Width * 0.5), (rI.Y) - CInt(fSize * 0.5), ba.Width, ba.Height), g, dark, Pens.Black, "", Nothing, Nothing)
                        Using labelFont As New Font("Arial", fSize, FontStyle.Regular, GraphicsUnit.Pixel)
                            g.DrawString(Me.Group.getName(), labelFont, uiElements.LightText, New Rectangle(rI.X, (rI.Y) - CInt(fSize * 0.5), rI.Width, rI.Height), sf)
                        End Using
                    End If
                Else

                    ' An unpatched profile is drawn as a plain dim gray circle, without the color,
                    ' intensity or beam.
                    Dim patched As Boolean = Me.Group.getProfile().isPatched
                    If patched Then
                        If rI.Width > 8 Then
                            g.FillEllipse(fixtureBrush, rI)
                            g.FillEllipse(IntensityBrush, New Rectangle(rI.X + 2, rI.Y + 2, rI.Width - 4, rI.Height - 4))
                        End If
                        If Me.Group.isHold() Then
                            Using holdPen As New Pen(Color.Pink, 3)
                                g.DrawEllipse(holdPen, New Rectangle(rI.X - 1, rI.Y - 1, rI.Width + 2, rI.Height + 2))
                            End Using
                        End If
                        If rI.Width > 8 Then
                            g.DrawEllipse(Pens.Black, rI)
                        End If
                        If Not Me.Group.isIgnored() Then
                            Dim pn As New Pen(hold, 2)
                            g.DrawEllipse(pn, New Rectangle(rI.X - 1, rI.Y - 1, rI.Width + 2, rI.Height + 2))
                            pn.Dispose()
                        End If
                    Else
                        g.FillEllipse(Brushes.DimGray, rI)
                        g.DrawEllipse(Pens.Black, rI)
                    End If
                    If selected Then
                        If Me.Group.isHold() Then
                            Using selPen As New Pen(Color.Crimson, m)
                                g.DrawEllipse(selPen, New Rectangle(rI.X - 3, rI.Y - 3, rI.Width + 6, rI.Height + 6))
                            End Using
                        Else
                            Using selPen As New Pen(uiElements.ControlSelect, m)
                                g.DrawEllipse(selPen, New Rectangle(rI.X - 3, rI.Y - 3, rI.Width + 6, rI.Height + 6))
                            End Using
                        End If
                    End If

                    ' Beam positions come from BuildDraw's pan and tilt math. Below 5 pixels the
                    ' beam is drawn as a rectangle instead of an ellipse.
                    If patched Then
                        If fixturePos.Width > 4 Then
                            g.FillEllipse(IntensityBrush, fixturePos)
                            g.DrawEllipse(Pens.Black, fixturePos)
                        Else
                            g.FillRectangle(IntensityBrush, fixturePos)
                            g.DrawRectangle(Pens.Black, fixturePos)
                        End If
                    End If

                    sf.Alignment = StringAlignment.Center
                    sf.LineAlignment = StringAlignment.Far
                    sf.FormatFlags = StringFormatFlags.NoWrap
                    Dim fSize As Integer = (r.Height * 0.028) * zoom
                    Dim ba As SizeF = g.MeasureString(Me.Group.getName(), uiElements.standardFont)
                    ' Same fit rule as the box label but based on 8 px. Fixture names go below the
                    ' circle, starting at its bottom edge.
                    If ba.Width < r.Width Then
                        fSize = 8
                    Else
                        fSize = 8 * (r.Width / ba.Width)
                        ba.Width = r.Width
                        ba.Height = fSize
                    End If
                    If fSize > 7 Then
                        Dim rOut As New Rectangle(rI.X, rI.Bottom, rI.Width, fSize)
                        Using labelFont As New Font("Arial", fSize, FontStyle.Regular, GraphicsUnit.Pixel)
                            g.DrawString(Me.Group.getName(), labelFont, uiElements.LightText, rOut, sf)
                        End Using
                    End If
                End If
                ' In edit mode the cells of non-fixture grids that are still free get a
                ' translucent white wash. Then grid lines and resize handles are drawn.
                If edit Then
                    For i = 0 To grid.Rows - 1
                        For j = 0 To grid.Columns - 1
                            If grid.isRegionAvailable(j, i, 1, 1) And Me.Group.getProfile() Is Nothing Then
                                Dim rk As RectangleF
                                rk.X = r.X + (r.Width / grid.Columns) * j
                                rk.Y = r.Y + (r.Height / grid.Rows) * i
                                rk.Size = getGridFieldSize()
                                Using freeBrush As New SolidBrush(Color.FromArgb(100, 255, 255, 255))
                                    g.FillRectangle(freeBrush, rk)
                                End Using
                            End If
                        Next
                    Next
                    ' Rows + 1 and Columns + 1 lines are drawn, so both outer edges are included.
                    For i = 0 To grid.Rows
                        Dim y As Single = r.Y + (r.Height / grid.Rows) * i
                        g.DrawLine(Pens.DimGray, New PointF(r.X, y), New PointF(r.Right, y))
                    Next
                    For i = 0 To grid.Columns
                        Dim x As Single = r.X + (r.Width / grid.Columns) * i
                        g.DrawLine(Pens.DimGray, New PointF(x, r.Y), New PointF(x, r.Bottom))
                    Next
                    DrawHandles(g, r)
                End If
                sf.Dispose()
            End SyncLock
            For Each child In children
                child.Draw(g, zoom, center, screenBounds)
            Next
            isBuilt = False
        Catch

        End Try
    End Sub
#End Region

    ''' <summary>
    ''' Does layout and painting in one pass without syncObject or the cached brushes. It creates
    ''' its GDI objects on every call, and its beam size grows with the group's beam value from 0.5
    ''' to 0.75 of the fixture.
    ''' </summary>
    Sub Draw_Old(g As Graphics, zoom As Single, center As PointF, screenBounds As RectangleF)
        Dim sf As New StringFormat
        Dim r As RectangleF
        If Parent Is Nothing Then
            gridBounds = Bounds
            r = modRect(gridBounds, zoom, center)
            asDrawnBounds = r
        Else
            Dim fieldSize As SizeF = Parent.getGridFieldSize()
            Bounds = New RectangleF(New PointF(fieldSize.Width * gridFootprint.X, fieldSize.Height * gridFootprint.Y), New SizeF(fieldSize.Width * gridFootprint.Width, fieldSize.Height * gridFootprint.Height))
            Bounds.X += Parent.asDrawnBounds.X
            Bounds.Y += Parent.asDrawnBounds.Y

            Dim xBuf As Single = Bounds.Width * 0.05
            If xBuf > 20 Then xBuf = 20
            Dim yBuf As Single = Bounds.Height * 0.1
            If yBuf > 20 Then yBuf = 20

            gridBounds = New RectangleF(Bounds.X + xBuf, Bounds.Y + yBuf, CInt(Bounds.Width - xBuf * 2), CInt(Bounds.Height - yBuf * 2))
            r = gridBounds
            asDrawnBounds = r

            If bFixture Then
                If r.Width < r.Height Then
                    Dim excess As Single = r.Height - r.Width
                    r.Height = r.Width
                    r.Y += excess / 2
                Else
                    Dim excess As Single = r.Width - r.Height
                    r.Width = r.Height
                    r.X += excess / 2
                End If
            End If
        End If
        If Not IsNothing(Parent) Then
            Parent.getGridFieldSize()
        End If
        If screenBounds.IntersectsWith(r) Or screenBounds.Contains(r) Then
            Dim br As Rectangle = New Rectangle(r.X, r.Y, r.Width, r.Height)
            Dim p As Pen
            If selected Then
                p = New Pen(New SolidBrush(Color.Red))
            Else
                p = New Pen(New SolidBrush(Color.Black))
            End If
            If children.Count > 0 Or IsNothing(Me.Group.getProfile()) Then
                Dim tbrush As Pen
                If Not Me.Group.isIgnored() Then
                    tbrush = New Pen(Brushes.Coral, 4)
                Else
                    tbrush = New Pen(Brushes.DimGray, 2)
                End If
                If selected Then
                    If Me.Group.isHold() Then
                        uiElements.addRoundedRectangle(br, g, New SolidBrush(Color.MistyRose), tbrush, "", Nothing, Nothing)
                    Else
                        uiElements.addRoundedRectangle(br, g, New SolidBrush(Color.FromArgb(150, 200, 220)), tbrush, "", Nothing, Nothing)
                    End If
                Else
                    If depth Mod 2 = 0 Then
                        uiElements.addRoundedRectangle(br, g, uiElements.ContentLight, tbrush, "", Nothing, Nothing)
                    Else
                        uiElements.addRoundedRectangle(br, g, uiElements.ContentDim, tbrush, "", Nothing, Nothing)
                    End If
                End If
                sf.LineAlignment = StringAlignment.Near
                sf.Alignment = StringAlignment.Center
                sf.FormatFlags = StringFormatFlags.NoWrap
                Dim fSize As Integer = r.Height * 0.028
                Dim ba As SizeF = g.MeasureString(Me.Group.getName(), New Font("Arial", 9))
                If ba.Width < r.Width Then
                    fSize = 9
                Else
                    fSize = 9 * (r.Width / ba.Width)
                    ba.Width = r.Width
                    ba.Height = fSize
                End If
                If fSize > 5 Then
                    uiElements.addRoundedRectangle(New Rectangle(CInt((r.Width * 0.5) + r.X) - CInt(ba.Width * 0.5), (br.Y) - CInt(fSize * 0.5), ba.Width, ba.Height), g, Brushes.DimGray, Pens.Black, "", Nothing, Nothing)
                    g.DrawString(Me.Group.getName(), New Font("Arial", fSize, FontStyle.Regular, GraphicsUnit.Pixel), Brushes.Black, New Rectangle(br.X, (br.Y) - CInt(fSize * 0.5), br.Width, br.Height), sf)
                End If
            Else

                Dim b As Double = Me.Group.getIntensity() / 65535
                Dim col As Color = Me.Group.getColor()
                Dim brush As New SolidBrush(Color.FromArgb(b * col.R, b * col.G, b * col.B))
                Dim scale As Integer = 10
                If Me.Group.getProfile().profileFailed Then
                    g.FillEllipse(New SolidBrush(Color.Red), br)
                Else
                    If br.Width > 8 Then
                        g.FillEllipse(New SolidBrush(col), br)
                        g.FillEllipse(brush, New Rectangle(br.X + 2, br.Y + 2, br.Width - 4, br.Height - 4))
                    End If
                    If Me.Group.isHold() Then
                        g.DrawEllipse(New Pen(Color.Pink, 3), New Rectangle(br.X - 1, br.Y - 1, br.Width + 2, br.Height + 2))
                    End If
                    If br.Width > 8 Then
                        g.DrawEllipse(Pens.Black, br)
                    End If
                    If Not Me.Group.isIgnored() Then
                        Dim pn As New Pen(Brushes.Coral, 4)
                        g.DrawEllipse(pn, New Rectangle(br.X - 2, br.Y - 2, br.Width + 4, br.Height + 4))
                    End If

                    If selected Then
                        If Me.Group.isHold() Then
                            g.DrawEllipse(New Pen(Color.Crimson, 3), New Rectangle(br.X - 1, br.Y - 1, br.Width + 2, br.Height + 2))
                        Else
                            g.DrawEllipse(New Pen(Brushes.LightBlue, 2), New Rectangle(br.X - 2, br.Y - 2, br.Width + 4, br.Height + 4))
                        End If
                    End If


                    Dim beam As Double = 0.5 + (Me.Group.getBeam() / 65535 / 4)
                    Dim pan As Point
                    pan.X = Me.Group.getPan() * ((r.Width / 65535) * (1 - beam))
                    pan.Y = Me.Group.getTilt() * ((r.Height / 65535) * (1 - beam))
                    Dim fPos As New Rectangle(br.X + pan.X, br.Y + pan.Y, r.Width * beam, r.Height * beam)
                    Dim focus As Double = Me.Group.getFocus() / 65535
                    Dim pDiff As Integer = (r.Width - fPos.Width) * (focus / 2)
                    Dim c1 As New Point(br.X + br.Width / 2, br.Y + br.Height / 2)
                    Dim c2 As New Point(fPos.X + fPos.Width / 2, fPos.Y + fPos.Height / 2)
                    Dim focusOff As New Point((c1.X - c2.X) * focus, (c1.Y - c2.Y) * focus)
                    If fPos.Width > 4 Then
                        g.FillEllipse(brush, fPos)
                        g.DrawEllipse(Pens.Black, fPos)
                    Else
                        g.FillRectangle(brush, fPos)
                        g.DrawRectangle(Pens.Black, fPos)
                    End If
                End If
                sf.Alignment = StringAlignment.Center
                sf.LineAlignment = StringAlignment.Far
                sf.FormatFlags = StringFormatFlags.NoWrap
                Dim fSize As Integer = (r.Height * 0.028) * zoom
                Dim ba As SizeF = g.MeasureString(Me.Group.getName(), New Font("Arial", 8))
                If ba.Width < r.Width Then
                    fSize = 8
                Else
                    fSize = 8 * (r.Width / ba.Width)
                    ba.Width = r.Width
                    ba.Height = fSize
                End If
                If fSize > 5 Then
                    Dim rOut As New Rectangle(br.X, br.Bottom, br.Width, fSize)
                    g.DrawString(Me.Group.getName(), New Font("Arial", fSize, FontStyle.Regular, GraphicsUnit.Pixel), Brushes.Black, rOut, sf)
                End If
            End If
            If edit Then
                For i = 0 To grid.Rows - 1
                    For j = 0 To grid.Columns - 1
                        If grid.isRegionAvailable(j, i, 1, 1) And Me.Group.getProfile() Is Nothing Then
                            Dim rk As RectangleF
                            rk.X = r.X + (r.Width / grid.Columns) * j
                            rk.Y = r.Y + (r.Height / grid.Rows) * i
                            rk.Size = getGridFieldSize()
                            g.FillRectangle(New SolidBrush(Color.FromArgb(100, 255, 255, 255)), rk)
                        End If
                    Next
                Next
                For i = 0 To grid.Rows
                    Dim y As Single = r.Y + (r.Height / grid.Rows) * i
                    g.DrawLine(Pens.DimGray, New PointF(r.X, y), New PointF(r.Right, y))
                Next
                For i = 0 To grid.Columns
                    Dim x As Single = r.X + (r.Width / grid.Columns) * i
                    g.DrawLine(Pens.DimGray, New PointF(x, r.Y), New PointF(x, r.Bottom))
                Next
                DrawHandles(g, r)
            End If
        End If
        For Each child In children
            child.Draw(g, zoom, center, screenBounds)
        Next
    End Sub

    ''' <summary>
    ''' Recomputes the handle squares from the rectangle just drawn, and hitTest later tests against
    ''' them. The four corners are always set. For fixtures the edge midpoints (4–7) keep whatever
    ''' they last held.
    ''' </summary>
    Private Sub DrawHandles(g As Graphics, rBounds As RectangleF)
        Dim handleBrush As New SolidBrush(Color.FromArgb(128, Color.Black))
        Dim hS As Single = handleSize.Width * 0.5

        rectHandles(0) = New RectangleF(rBounds.Location, handleSize)
        rectHandles(1) = New RectangleF(rBounds.Right - handleSize.Width, rBounds.Y, handleSize.Width, handleSize.Height)
        rectHandles(2) = New RectangleF(rBounds.Right - handleSize.Width, rBounds.Bottom - handleSize.Height, handleSize.Width, handleSize.Height)
        rectHandles(3) = New RectangleF(rBounds.X, rBounds.Bottom - handleSize.Height, handleSize.Width, handleSize.Height)
        If children.Count > 0 Or IsNothing(Me.Group.getProfile()) Then
            rectHandles(4) = New RectangleF(rBounds.Width * 0.5 + rBounds.X - hS, rBounds.Y, handleSize.Width, handleSize.Height)
            rectHandles(5) = New RectangleF(rBounds.Width * 0.5 + rBounds.X - hS, rBounds.Bottom - handleSize.Height, handleSize.Width, handleSize.Height)
            rectHandles(6) = New RectangleF(rBounds.X, rBounds.Height * 0.5 + rBounds.Y - hS, handleSize.Width, handleSize.Height)
            rectHandles(7) = New RectangleF(rBounds.Right - handleSize.Width, rBounds.Height * 0.5 + rBounds.Y - hS, handleSize.Width, handleSize.Height)
        End If
        For i = 0 To rectHandles.Length - 1
            g.FillRectangle(handleBrush, rectHandles(i))
        Next
    End Sub

    ''' <summary>
    ''' Turns edit mode on or off for this whole subtree.
    ''' </summary>
    Sub setEdit(bEdit As Boolean)
        edit = bEdit
        For Each child In children
            child.setEdit(bEdit)
        Next
    End Sub

    ''' <summary>
    ''' Gives every container the panel size, which modRect uses to center the root on screen.
    ''' </summary>
    Sub updatePanelBounds(pBounds As Rectangle)
        panelBounds = pBounds
        For Each child In children
            child.updatePanelBounds(pBounds)
        Next
    End Sub

    ''' <summary>
    ''' The first eight values match the indexes of rectHandles. center means the body was hit and
    ''' none means nothing was.
    ''' </summary>
    Public Enum hitType
        topLeft
        topRight
        bottomRight
        bottomLeft
        topCenter
        bottomCenter
        leftMiddle
        rightMiddle
        center
        none
    End Enum

    ''' <summary>
    ''' World to screen mapping: offset is the world point shown at the panel center. For example,
    ''' rect (100,50,200,100) with zoom 2, offset (100,50) and a panel of 800x600 gives
    ''' (200,200,400,200), centered on the panel.
    ''' </summary>
    Private Function modRect(rect As RectangleF, zoom As Single, offset As PointF) As RectangleF
        Dim rec As New RectangleF
        rec.Width = rect.Width * zoom
        rec.Height = rect.Height * zoom
        rec.X = (((rect.X - offset.X) * zoom) - (rec.Width * 0.5))
        rec.Y = (((rect.Y - offset.Y) * zoom) - (rec.Height * 0.5))
        rec.X += panelBounds.Width * 0.5
        rec.Y += panelBounds.Height * 0.5
        Return rec
    End Function
    ''' <summary>
    ''' Scales position and size by zoom only, without centering or panel offset.
    ''' </summary>
    Private Function modRect(rect As RectangleF, zoom As Single) As RectangleF
        Dim rec As New RectangleF
        rec.Width = rect.Width * zoom
        rec.Height = rect.Height * zoom
        rec.X = rect.X * zoom
        rec.Y = rect.Y * zoom

        Return rec
    End Function
    Public dragOffset As Point
    ''' <summary>
    ''' Records which cell of each container's grid lies under pt. It goes down only while pt is
    ''' inside. For example, origin X 100, cell width 50 and pt.X 175 give column 1.
    ''' </summary>
    Sub setDragOffset(pt As Point)
        If asDrawnBounds.Contains(pt) Then
            Dim rel As PointF = asDrawnBounds.Location
            rel.X = pt.X - asDrawnBounds.X
            rel.Y = pt.Y - asDrawnBounds.Y
            dragOffset.X = Math.Floor(rel.X / getGridFieldSize.Width)
            dragOffset.Y = Math.Floor(rel.Y / getGridFieldSize.Height)
            For Each c In children
                c.setDragOffset(pt)
            Next
        End If
    End Sub

    Public Structure hitTestReturn
        Public [type] As hitType
        Public container As groupContainer
        Public gridX, gridY As Integer
    End Structure

    ''' <summary>
    ''' Returns the deepest container under pt, or a result whose container is Nothing with type
    ''' none. simple skips the handle and circle tests. exclusive skips the children but is not
    ''' passed on to them.
    ''' </summary>
    Public Function hitTest(pt As Point, Optional simple As Boolean = False, Optional exclusive As Boolean = False) As hitTestReturn
        If asDrawnBounds.Contains(pt) Then
            Dim res As New hitTestReturn
            res.container = Me
            Dim rel As PointF = asDrawnBounds.Location
            rel.X = pt.X - asDrawnBounds.X
            rel.Y = pt.Y - asDrawnBounds.Y
            res.gridX = Math.Floor(rel.X / getGridFieldSize.Width)
            res.gridY = Math.Floor(rel.Y / getGridFieldSize.Height)
            If Not exclusive Then
                ' Children are tried last-to-first, which is the reverse of drawing order, so the
                ' one painted on top wins.
                For i = children.Count - 1 To 0 Step -1
                    Dim j = children(i).hitTest(pt, simple)
                    If Not IsNothing(j.container) Then
                        Return j
                    End If
                Next
            End If
            If Not simple Then
                If edit Then
                    ' Handle squares come from the last Draw in edit mode. A match casts the index
                    ' directly to hitType.
                    For i = 0 To rectHandles.Length - 1
                        Dim rHandle As New RectangleF(rectHandles(i).X, rectHandles(i).Y, rectHandles(i).Width, rectHandles(i).Height)
                        If rHandle.Contains(pt) Then
                            res.type = i
                            Return res
                        End If
                    Next
                End If
                ' A fixture counts as hit only inside the circle inscribed in its squared unpadded
                ' Bounds. A point in the corners of the cell falls through to the none result.
                If Not IsNothing(Me.Group.getProfile()) Then
                    Dim rDim As RectangleF = Bounds
                    If rDim.Width < rDim.Height Then
                        Dim excess As Single = rDim.Height - rDim.Width
                        rDim.Height = rDim.Width
                        rDim.Y += excess / 2
                    Else
                        Dim excess As Single = rDim.Width - rDim.Height
                        rDim.Width = rDim.Height
                        rDim.X += excess / 2
                    End If
                    Dim c As Point = New Point(rDim.Width / 2 + rDim.X, rDim.Height / 2 + rDim.Y)
                    Dim dist As Double = Math.Sqrt(Math.Abs((c.X - pt.X) ^ 2) + Math.Abs((c.Y - pt.Y) ^ 2))
                    If dist <= (rDim.Width / 2) Then
                        Dim tr As New hitTestReturn
                        tr.container = Me
                        tr.type = hitType.center
                        Return tr
                    End If
                Else
                    res.type = hitType.center
                    Return res
                End If
            Else
                res.type = hitType.center
                Return res
            End If
        End If
        ' The container is left as Nothing, which is how callers, including parent hitTest loops,
        ' detect a miss.
        Return New hitTestReturn() With {.type = hitType.none}
    End Function

    Sub clearSelected()
        selected = False
        For Each child In children
            child.clearSelected()
        Next
    End Sub
    ''' <summary>
    ''' Resizes this child's footprint in the parent grid for a handle drag. x and y are cell
    ''' coordinates in the parent grid, and Parent must be set. For example, footprint (2,1,1,1)
    ''' dragged by bottomRight to (4,2) becomes (2,1,3,2).
    ''' </summary>
    Sub adjustBounds([type] As hitType, x As Integer, y As Integer)
        Dim rNew As Rectangle
        If edit Then
            Select Case [type]
                Case hitType.bottomRight
                    rNew.X = gridFootprint.X
                    rNew.Y = gridFootprint.Y
                    rNew.Width = x - gridFootprint.X + 1
                    rNew.Height = y - gridFootprint.Y + 1
                ' Dragging a left or top handle moves the origin to the cell and grows the size by
                ' the distance moved. For example, (2,1,1,1) to (1,0) gives (1,0,2,2).
                Case hitType.topLeft
                    rNew.Width = gridFootprint.Width + (gridFootprint.X - x)
                    rNew.Height = gridFootprint.Height + (gridFootprint.Y - y)
                    rNew.X = x
                    rNew.Y = y
                Case hitType.topRight
                    rNew.Width = x - gridFootprint.X + 1
                    rNew.Height = gridFootprint.Height + (gridFootprint.Y - y)
                    rNew.X = gridFootprint.X
                    rNew.Y = y
                Case hitType.bottomLeft
                    rNew.Width = gridFootprint.Width + (gridFootprint.X - x)
                    rNew.Height = y - gridFootprint.Y + 1
                    rNew.X = x
                    rNew.Y = gridFootprint.Y
                Case hitType.topCenter
                    rNew = gridFootprint
                    rNew.Height = gridFootprint.Height + (gridFootprint.Y - y)
                    rNew.Y = y
                Case hitType.bottomCenter
                    rNew = gridFootprint
                    rNew.Height = y - gridFootprint.Y + 1
                    rNew.Y = gridFootprint.Y
                Case hitType.leftMiddle
                    rNew = gridFootprint
                    rNew.Width = gridFootprint.Width + (gridFootprint.X - x)
                    rNew.X = x
                Case hitType.rightMiddle
                    rNew = gridFootprint
                    rNew.Width = x - gridFootprint.X + 1
                    rNew.X = gridFootprint.X
                Case hitType.center

            End Select
            ' Width and height are never allowed below one cell.
            If rNew.Width <= 1 Then rNew.Width = 1
            If rNew.Height <= 1 Then rNew.Height = 1
            ' The old cells are freed first so that the new region may overlap them. If the new
            ' region is taken, the old footprint is kept and marked again.
            Parent.grid.clearRegion(gridFootprint.X, gridFootprint.Y, gridFootprint.Width, gridFootprint.Height)
            If Parent.grid.isRegionAvailable(rNew.X, rNew.Y, rNew.Width, rNew.Height) Then
                gridFootprint = rNew
            End If
            Parent.grid.setField(gridFootprint.X, gridFootprint.Y, gridFootprint.Width, gridFootprint.Height, Me)
        End If
    End Sub

    ''' <summary>
    ''' Moves or resizes the root's world Bounds during a drag. offset is subtracted for moves and
    ''' right or bottom edges. With constrain, width and height change by the same amount, taken
    ''' from one axis of offset.
    ''' </summary>
    Sub adjustMasterBounds([type] As hitType, offset As PointF, Optional constrain As Boolean = False)
        If edit Then
            Dim bOut As RectangleF = Bounds
            Select Case [type]
                ' Center drags move the rectangle without resizing it.
                Case hitType.center
                    bOut.X -= offset.X
                    bOut.Y -= offset.Y
                Case hitType.bottomRight
                    If Not constrain Then
                        bOut.Width -= offset.X
                        bOut.Height -= offset.Y
                    Else
                        bOut.Width -= offset.X
                        bOut.Height -= offset.X
                    End If
                Case hitType.topLeft
                    If Not constrain Then
                        bOut.X -= offset.X
                        bOut.Y -= offset.Y
                        bOut.Width += offset.X
                        bOut.Height += offset.Y
                    Else
                        bOut.X -= offset.X
                        bOut.Y -= offset.X
                        bOut.Width += offset.X
                        bOut.Height += offset.X
                    End If
                Case hitType.topRight
                    If Not constrain Then
                        bOut.Y -= offset.Y
                        bOut.Width -= offset.X
                        bOut.Height += offset.Y
                    Else
                        bOut.Y -= offset.Y
                        bOut.Width += offset.Y
                        bOut.Height += offset.Y
                    End If

                Case hitType.bottomLeft
                    If Not constrain Then
                        bOut.X -= offset.X
                        bOut.Width += offset.X
                        bOut.Height -= offset.Y
                    Else
                        bOut.X -= offset.X
                        bOut.Width += offset.X
                        bOut.Height += offset.X
                    End If
                Case hitType.topCenter
                    bOut.Y -= offset.Y
                    bOut.Height += offset.Y
                Case hitType.bottomCenter
                    bOut.Height -= offset.Y
                Case hitType.leftMiddle
                    bOut.X -= offset.X
                    bOut.Width += offset.X
                Case hitType.rightMiddle
                    bOut.Width -= offset.X
            End Select
            Bounds = bOut
        End If
    End Sub

    Private Function intersects(rectA As RectangleF, rectB As RectangleF) As Boolean
        Dim result As Boolean = False


        Return result
    End Function

    ''' <summary>
    ''' Appends the layout in pre-order. The root first writes DisplayBounds as "X,Y,W,H,edit" in
    ''' invariant culture. Every container then writes GroupBounds as
    ''' "id,x,y,w,h,columns,rows,edit".
    ''' </summary>
    Sub getState(lst As List(Of Container.nameValuePair))
        If Parent Is Nothing Then
            Dim displayNvp As New Container.nameValuePair
            displayNvp.name = "DisplayBounds"
            displayNvp.value = Me.Bounds.X.ToString(System.Globalization.CultureInfo.InvariantCulture) & "," & Me.Bounds.Y.ToString(System.Globalization.CultureInfo.InvariantCulture) & "," & Me.Bounds.Width.ToString(System.Globalization.CultureInfo.InvariantCulture) & "," & Me.Bounds.Height.ToString(System.Globalization.CultureInfo.InvariantCulture) & "," & edit.ToString
            lst.Add(displayNvp)
        End If
        Dim nvp As New Container.nameValuePair
        nvp.name = "GroupBounds"
        ' For example, "id,1,0,2,1,3,1,False" is a footprint at cell (1,0) sized 2x1 with a
        ' 3-column by 1-row grid of its own.
        nvp.value = Me.Group.getID.ToString & "," & gridFootprint.X & "," & gridFootprint.Y & "," & gridFootprint.Width & "," & gridFootprint.Height _
            & "," & grid.Columns & "," & grid.Rows & "," & edit.ToString
        lst.Add(nvp)
        For Each child In children
            child.getState(lst)
        Next
    End Sub

    ''' <summary>
    ''' Every container scans the whole list for its own entries, and then the children do the same.
    ''' The parent's grid size is therefore restored before the children mark their cells in it.
    ''' </summary>
    Sub setState(lst As List(Of Container.nameValuePair))
        For Each nvp In lst
            If nvp.name = "DisplayBounds" Then
                If Parent Is Nothing Then
                    Dim pt As String() = nvp.value.Split(",")
                    Me.Bounds = New RectangleF(Single.Parse(pt(0), System.Globalization.CultureInfo.InvariantCulture), Single.Parse(pt(1), System.Globalization.CultureInfo.InvariantCulture), Single.Parse(pt(2), System.Globalization.CultureInfo.InvariantCulture), Single.Parse(pt(3), System.Globalization.CultureInfo.InvariantCulture))
                    ' Older entries with only four fields leave edit mode off.
                    If pt.Length > 4 Then
                        Me.edit = CBool(pt(4))
                    Else
                        Me.edit = False
                    End If
                End If
            ElseIf nvp.name = "GroupBounds" Then
                Dim bnds As String() = nvp.value.Split(",")
                ' Entries with fewer than seven fields are skipped. Numeric fields are converted
                ' from strings by implicit conversion.
                If bnds.Count >= 7 Then
                    If bnds(0) = Me.Group.getID.ToString Then
                        grid.setSize(bnds(5), bnds(6))
                        Dim foot As New Rectangle(bnds(1), bnds(2), bnds(3), bnds(4))
                        If bnds.Length > 7 Then
                            Me.edit = CBool(bnds(7))
                        Else
                            Me.edit = False
                        End If
                        ' The root has no footprint, so only its grid size and edit flag are
                        ' restored.
                        If Not IsNothing(Parent) Then
                            Me.gridFootprint = foot
                            Parent.grid.setField(foot.X, foot.Y, foot.Width, foot.Height, Me)
                        End If
                        ' The scan stops at the first matching entry. DisplayBounds must therefore
                        ' come before the root's GroupBounds, which is the order getState writes
                        ' them in.
                        Exit For
                    End If
                End If
            End If
        Next
        For Each child In children
            child.setState(lst)
        Next
    End Sub

    ''' <summary>
    ''' Frees every cell in every grid of the subtree. The containers and their footprints stay as
    ''' they are.
    ''' </summary>
    Sub clearGrid()
        grid.clearRegion(0, 0, grid.Columns, grid.Rows)
        For Each child In children
            child.clearGrid()
        Next
    End Sub

    ''' <summary>
    ''' Marks containers whose group ID is in sel and leaves the rest unchanged. Call clearSelected
    ''' first to replace the selection rather than add to it.
    ''' </summary>
    Sub setSelectionList(sel As List(Of Guid))
        For i = 0 To sel.Count - 1
            If Group.getID() = sel(i) Then
                selected = True
            End If
        Next
        For Each child In children
            child.setSelectionList(sel)
        Next
    End Sub
End Class
