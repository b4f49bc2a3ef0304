' Hosts an interactive, pannable and zoomable editor that draws a container's nodes and their pin
' connections, and turns mouse, keyboard and menu input into selection, dragging, wiring,
' clipboard copy and paste, and debug stepping. Positions are kept in unzoomed units; the shared
' offset and zoom fields map them to the screen, and every paint rebuilds each node's bounds from
' them. Hit tests run on those bounds. Opening a child container pushes the current one onto a
' stack, and closing pops it back. Load must run before any mouse handler, because those handlers
' index the two corner buttons it creates.
Imports Valnevo.NodeContainer

Public Class NodesControl
    Private _nodes As NodeContainer

    Public Property Nodes As NodeContainer
        Set(value As NodeContainer)
            If Not IsNothing(_nodes) Then
                RemoveHandler _nodes.EditChildNodesEvent, AddressOf Nodes_EditChildNodesEvent
                RemoveHandler _nodes.SelectionChanged, AddressOf Nodes_SelectionChanged
            End If
            _nodes = value
            AddHandler _nodes.EditChildNodesEvent, AddressOf Nodes_EditChildNodesEvent
            AddHandler _nodes.SelectionChanged, AddressOf Nodes_SelectionChanged

        End Set
        Get
            Return _nodes
        End Get
    End Property
    ''' <summary>
    ''' Set on mouse-up to the release point minus the pan offset. AddNode places new nodes from it.
    ''' </summary>
    Private clickPoint As PointF


    ''' <summary>
    ''' Pan offset in unzoomed units, passed to every node when bounds are built and when drawing.
    ''' HomeDisplay resets it to centre the graph.
    ''' </summary>
    Private offset As New PointF(0.0, 0.0)
    Private offsetStart As PointF
    Private dragNode As Node
    Private clickNode As Node
    ''' <summary>
    ''' Cursor position minus node location, both in unzoomed units. It keeps the grab point under
    ''' the cursor while dragging.
    ''' </summary>
    Private dragOffset As PointF
    ''' <summary>
    ''' The pin a wire is being dragged from. While set, Paint draws a curve from it to the cursor,
    ''' and mouse-up tries to connect it.
    ''' </summary>
    Private startPin As NodePin
    Private endPin As NodePin
    Private bMove As Boolean
    ''' <summary>
    ''' Scale factor shared by painting, hit bounds and drag maths. Keys, the wheel and the zoom
    ''' button change it in multiplicative steps.
    ''' </summary>
    Private zoom As Single = 1.0
    Private multiselect As Boolean
    Private toolTipEnabled As Boolean = False
    Private toolTip As String = ""
    Private toolTipPoint As Point
    Private WithEvents toolTipTimer As New Timer
    Public NodeContainerStack As New List(Of NodeContainer)
    Public RootNodeContainer As NodeContainer
    Public ClipboardFormat As String = "LFNodes"

    Public Event SelectionChanged(sender As Object, e As List(Of Node))

    ''' <summary>
    ''' A structure, so list items are copies. Changing one means reading it out, editing it and
    ''' writing it back.
    ''' </summary>
    Private Structure imageButton
        Dim bounds As Rectangle
        Dim name As String
    End Structure

    Dim moveButtons As New List(Of imageButton)
    ''' <summary>
    ''' Computed when the field is initialised, from the width the control has at that moment.
    ''' Me_Resize recomputes it from the real width.
    ''' </summary>
    Dim movebarPos As New Point(Me.Width - 15, 15)
    Dim moveBar As New Rectangle(movebarPos.X - 108, movebarPos.Y, 3 * 18, 3 * 18)
    Dim bZoom As Boolean = False
    Private dragStart As New PointF(0, 0)
    Dim showNodeValues As Boolean = False

    ''' <summary>
    ''' Builds index 0 as the zoom button and index 1 as the move button. The mouse handlers and
    ''' Me_Resize rely on that order. The second Add stores a fresh copy, so reusing the variable
    ''' leaves the first item unchanged. At width 800, movebarPos is (785,15), zoom sits at X 753
    ''' and move at X 713.
    ''' </summary>
    Private Sub Nodes_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load
        Dim newButton As New imageButton
        newButton.bounds = New Rectangle(movebarPos.X - 32, movebarPos.Y, 32, 32)
        newButton.name = "btnZoom.png"
        moveButtons.Add(newButton)
        newButton.bounds = New Rectangle(moveButtons(0).bounds.X - 40, movebarPos.Y, 32, 32)
        newButton.name = "btnMove.png"
        moveButtons.Add(newButton)
    End Sub

    ''' <summary>
    ''' Pushes the shown container so Escape or CloseChildNodes can return to it, then refits the
    ''' view to the child.
    ''' </summary>
    Public Sub LoadChildNodes(childNodes As NodeContainer)
        NodeContainerStack.Add(Nodes)
        Nodes = childNodes
        HomeDisplay()
    End Sub

    ''' <summary>
    ''' On an empty stack nothing happens, so the root container stays shown.
    ''' </summary>
    Public Sub CloseChildNodes()
        If NodeContainerStack.Count > 0 Then
            Nodes = NodeContainerStack.Item(NodeContainerStack.Count() - 1)
            NodeContainerStack.RemoveAt(NodeContainerStack.Count() - 1)
            HomeDisplay()
        End If
    End Sub

    Public Sub initialize(nodes As NodeContainer)
        Me.RootNodeContainer = nodes
        Me.Nodes = nodes
        HomeDisplay()
    End Sub

    Public Sub AddNode(n As Node)
        ' Centres the click point by half the client size. At client size 800x600 with clickPoint
        ' (500,400), the node lands at (100,100).
        n.location = New PointF(clickPoint.X - Me.ClientRectangle.Width / 2, clickPoint.Y - Me.ClientRectangle.Height / 2)
        Me.Nodes.AddNode(n)
        Me.Invalidate()
    End Sub

    Private Sub Nodes_SelectionChanged(sender As Object, e As List(Of Node))
        RaiseEvent SelectionChanged(sender, e)
    End Sub

    Private Sub Nodes_KeyDown(sender As Object, e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyDown
        ' M switches on pan mode until any key is released, because KeyUp clears bMove.
        If e.KeyCode = Keys.M Then
            bMove = True
            Windows.Forms.Cursor.Current = Cursors.Hand
            Return
        End If
        If e.KeyCode = Keys.Add Or e.KeyCode = Keys.Oemplus Then
            ' Each press scales by 10 percent of the current zoom, so the steps are not symmetric:
            ' 1.0 becomes 1.1, and one minus step then gives 0.99.
            zoom += (zoom) * 0.1
            Invalidate()
            Return
        End If
        If e.KeyCode = Keys.Subtract Or e.KeyCode = Keys.OemMinus Then
            zoom -= (zoom) * 0.1
            Invalidate()
            Return
        End If
        If e.KeyCode = Keys.Home Then
            Me.HomeDisplay()
            Return
        End If
        ' Holding Shift or Control makes clicks add to the selection instead of replacing it.
        If e.Shift Or e.Control Then
            multiselect = True
            Return
        End If
    End Sub

    Private Sub Nodes_KeyUp(sender As Object, e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyUp
        bMove = False
        Windows.Forms.Cursor.Current = Cursors.Arrow
        ' The Control checks for V must come before the plain V case. Otherwise Ctrl+V would
        ' toggle node values instead of pasting.
        If e.KeyCode = Keys.C And e.Control Then
            CopyNodes()
        ElseIf e.KeyCode = Keys.V And e.Control Then
            PasteNodes()
        ElseIf e.KeyCode = Keys.V Then
            toggleNodeValues()
        ElseIf e.KeyCode = Keys.A And e.Control Then
            selectAllNodes()
        ElseIf e.KeyCode = Keys.D And e.Control Then
            selectNoNodes()
        ElseIf e.KeyCode = Keys.Delete Then
            deleteNodes()
        ElseIf e.KeyCode = Keys.F12 Then
            Nodes.DebugEngine.isDebugging = Not Nodes.DebugEngine.isDebugging
        ElseIf e.KeyCode = Keys.F11 Then
            Nodes.DebugEngine.AdvanceStep()
        ElseIf e.KeyCode = Keys.Escape Then
            CloseChildNodes()
        ElseIf e.KeyCode = Keys.F10 Then
            ' F10 and F9 move the debug step index within 0 to 9 and reset debugging after each
            ' change.
            If (Nodes.DebugEngine.StepIndex < 9) Then
                Nodes.DebugEngine.StepIndex += 1
                Nodes.resetDebug()
            End If
        ElseIf e.KeyCode = Keys.F9 Then
            If (Nodes.DebugEngine.StepIndex > 0) Then
                Nodes.DebugEngine.StepIndex -= 1
                Nodes.resetDebug()
            End If
        End If
        ' Releasing a key with no Shift or Control still held ends multiselect.
        If Not e.Shift And Not e.Control Then
            multiselect = False
            Return
        End If
    End Sub

    ''' <summary>
    ''' The first selected node decides the new state, and every selected node gets the inverse of
    ''' that node's current flag. A hidden first node and a shown second one both end up shown.
    ''' </summary>
    Private Sub toggleNodeValues()
        Dim first As Boolean = True
        For Each n In Nodes.Nodes
            If (n.isSelected = True) Then
                If (first) Then
                    showNodeValues = (n.ShowValues = False)
                    first = False
                End If
                n.ShowValues = showNodeValues
            End If
        Next
        Me.Invalidate()
    End Sub

    Private Sub CopyNodes()
        ' Each selected node is serialised and followed by Chr(3), which PasteNodes splits on.
        ' With nothing selected, an empty string is put on the clipboard.
        Dim data As New Text.StringBuilder
        For Each n In Nodes.Nodes
            If n.isSelected Then
                n.Save(data)
                data.Append(Chr(3))
            End If
        Next
        Clipboard.SetData(ClipboardFormat, data.ToString)
    End Sub

    Private Sub PasteNodes()
        If Not Clipboard.ContainsData(ClipboardFormat) Then Return
        ' The trailing separator leaves an empty last piece, which the length check below drops.
        Dim reader() As String = CStr(Clipboard.GetData(ClipboardFormat)).Split(Chr(3))
        Dim newNodes As New List(Of Node)
        ' Existing nodes are deselected so that afterwards only the pasted nodes are selected.
        For Each n As Node In Nodes.Nodes
            n.isSelected = False
        Next
        For p = 0 To reader.Length - 1
            If reader(p).Length <= 5 Then
                Continue For
            End If
            Dim tmp As Node
            Dim count As Integer = Nodes.Nodes.Count
            Nodes.loadNode(reader(p), True)
            ' A piece of an unknown node type adds no node and is skipped.
            If Nodes.Nodes.Count = count Then Continue For
            ' loadNode has just appended the node, so the new node is the last item in the list.
            tmp = Nodes.Nodes.Item(Nodes.Nodes.Count() - 1)
            If Not TypeOf (tmp) Is EffectInputNode And Not TypeOf (tmp) Is EffectOutputNode Then
                newNodes.Add(tmp)
                tmp.isSelected = True
            Else
                ' An effect input or output node is removed again and skipped, and the paste goes on
                ' with the remaining pieces.
                Nodes.RemoveNode(tmp)
                Continue For
            End If
            tmp.isSelected = True
        Next
        ' Group nodes rebuild their connection pairs only after every piece has loaded. New pin
        ' IDs are then assigned to the whole pasted set at once.
        For Each n As Node In newNodes
            If n.Name = "Group" Then
                CType(n, GroupNode).BuildConnectionPairsPostLoad()
            End If
        Next
        Nodes.CreateNewPinIDs(newNodes)
        Me.Invalidate()
    End Sub
    Private Sub Nodes_MouseDoubleClick(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseDoubleClick
        If e.Button = Windows.Forms.MouseButtons.Left Then
            Dim nh As NodeHitReturn = Nothing
            ' Tests nodes in list order, unlike MouseDown and MouseMove, which search from the end
            ' of the list.
            For Each n In Nodes.Nodes
                nh = n.hitTest(e.Location)
                If Not IsNothing(nh) Then Exit For
            Next
            If Not IsNothing(nh) Then
                If nh.NodeHitReturnType = NodeHitReturn.NodeHitReturnTypes.Node Then
                    CType(nh.returnObject, Node).modify(e.Location)
                    Invalidate()
                End If
            End If
        End If
    End Sub


    Private Sub Nodes_MouseDown(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseDown
        ' A middle-button press, or a left press in pan mode, only records where the pan starts.
        ' MouseMove does the actual panning.
        If e.Button = Windows.Forms.MouseButtons.Middle Or (e.Button = Windows.Forms.MouseButtons.Left And bMove) Then
            offsetStart = e.Location
            Return
        ElseIf e.Button = Windows.Forms.MouseButtons.Left Then
            Dim newButton As imageButton = moveButtons(1)
            If newButton.bounds.Contains(e.Location) Then
                bMove = True
                offsetStart = e.Location
                Windows.Forms.Cursor.Current = Cursors.Hand
                Return
            End If
            newButton = moveButtons(0)
            If newButton.bounds.Contains(e.Location) Then
                bZoom = True
                Windows.Forms.Cursor.Current = Cursors.Hand
                Return
            End If
            Dim nh As NodeHitReturn = Nothing
            ' Searched from last to first because Paint draws later nodes on top. The topmost node
            ' under the cursor wins.
            For n = Nodes.Nodes.Count - 1 To 0 Step -1
                nh = Nodes.Nodes.Item(n).hitTest(e.Location)
                If Not IsNothing(nh) Then Exit For
            Next
            If Not IsNothing(nh) Then
                If nh.NodeHitReturnType = NodeHitReturn.NodeHitReturnTypes.Node Then
                    Dim tmp As Node = CType(nh.returnObject, Node)
                    ' The grab point is stored in unzoomed units. With zoom 2, a click at
                    ' (240,220) on a node at (100,100) gives a dragOffset of (20,10).
                    dragOffset = New PointF((e.X / zoom) - tmp.location.X, (e.Y / zoom) - tmp.location.Y)
                    dragNode = tmp
                    ' Clicking a node that is already selected keeps the current selection, so the
                    ' whole group can be dragged together.
                    If Not multiselect And Not tmp.isSelected Then
                        For Each n In Nodes.Nodes
                            n.isSelected = False
                        Next
                    End If
                    tmp.isSelected = True
                ElseIf nh.NodeHitReturnType = NodeHitReturn.NodeHitReturnTypes.Pin Then
                    Dim tmp As NodePin = CType(nh.returnObject, NodePin)
                    ' A free output starts a wire, and a free input does nothing. A connected
                    ' input gives up its first connection, and the wire is picked up again from
                    ' that source. A connected output starts an extra wire.
                    If tmp.ConnectedPins.Count = 0 Then
                        If tmp.Direction = NodePin.PinDirection.output Then
                            startPin = tmp
                        End If
                    Else
                        If tmp.Direction = NodePin.PinDirection.input Then
                            startPin = tmp.ConnectedPins(0)
                            tmp.Disconnect(startPin, False)
                        Else
                            startPin = tmp
                        End If
                    End If
                End If
            Else
                If Not multiselect Then
                    For Each n In Nodes.Nodes
                        n.isSelected = False
                    Next
                End If
            End If
        Else
            ' Right button: the node under the cursor chooses the edit menu and is remembered as
            ' clickNode. Anything else gets the add menu.
            Dim nh As NodeHitReturn = Nothing
            For Each n In Nodes.Nodes
                nh = n.hitTest(e.Location)
                If Not IsNothing(nh) Then Exit For
            Next
            If Not IsNothing(nh) Then
                If nh.NodeHitReturnType = NodeHitReturn.NodeHitReturnTypes.Node Then
                    Me.ContextMenuStrip = EditMenu
                    clickNode = CType(nh.returnObject, Node)
                Else
                    Me.ContextMenuStrip = AddMenu
                End If
            Else
                Me.ContextMenuStrip = AddMenu
            End If
        End If
    End Sub

    ''' <summary>
    ''' Without force, the tip waits for the timer tick. With force, it is flagged at once but shown
    ''' only on the next repaint.
    ''' </summary>
    Public Sub setToolTip(tip As String, loc As Point, Optional force As Boolean = False)
        toolTip = tip
        toolTipPoint = loc
        If Not force Then
            toolTipTimer.Enabled = True
        Else
            toolTipEnabled = True
        End If
    End Sub

    Public Sub clearTooltip()
        toolTipEnabled = False
        toolTipTimer.Enabled = False
    End Sub

    Private Sub toolTipTimer_Tick(sender As Object, e As EventArgs) Handles toolTipTimer.Tick
        toolTipEnabled = True
        Invalidate()
        toolTipTimer.Enabled = False
    End Sub

    Private Sub Nodes_MouseMove(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseMove
        ' Movement since the previous move event, divided by zoom. dragStart is updated every
        ' time, so it is always incremental.
        Dim difference As PointF = New PointF((dragStart.X - e.X) / zoom, (dragStart.Y - e.Y) / zoom)
        dragStart = New PointF(e.X, e.Y)


        ' Any movement hides the tip and stops the timer. The hover checks below restart it, so a
        ' tip shows only once the mouse rests for the timer interval.
        If toolTipEnabled Then
            toolTipEnabled = False
            Invalidate()
        End If
        If toolTipTimer.Enabled Then
            toolTipTimer.Enabled = False
        End If
        If Not IsNothing(startPin) Then
            Me.Invalidate()
        End If
        If Not IsNothing(dragNode) Then
            Dim dif As SizeF
            ' Copied before the loop, because PointF is a value. Moving dragNode inside the loop
            ' does not change the spacing used for the other selected nodes.
            Dim location As PointF = dragNode.location
            For Each n In Nodes.Nodes
                If n.isSelected Then
                    dif.Width = (n.location.X - location.X)
                    dif.Height = (n.location.Y - location.Y)
                    ' Each selected node follows the cursor and keeps its spacing to dragNode.
                    ' With dragNode at (100,100), another node at (150,120), a dragOffset of
                    ' (10,10), the mouse at (300,200) and zoom 2, they move to (140,90) and
                    ' (190,110).
                    Dim newPt As PointF = e.Location
                    newPt.X /= zoom
                    newPt.Y /= zoom
                    n.location = New PointF(newPt.X - CSng(dragOffset.X), newPt.Y - CSng(dragOffset.Y))
                    n.location.X += dif.Width
                    n.location.Y += dif.Height
                End If
            Next
            Me.Invalidate()
        End If
        If e.Button = Windows.Forms.MouseButtons.Left And bZoom = True AndAlso bZoom = True Then
            Dim newZoom As Single
            ' Only the sign of the dominant axis counts. Moving right or up zooms in by 4 percent
            ' per event. Moving left, moving down or no movement zooms out.
            If Math.Abs(difference.X) > Math.Abs(difference.Y) Then
                newZoom = -difference.X
            Else
                newZoom = difference.Y
            End If
            If newZoom > 0.0 Then
                zoom += (zoom) * 0.04
            Else
                zoom -= (zoom) * 0.04
            End If
            Me.Invalidate()
        End If
        If e.Button = Windows.Forms.MouseButtons.Middle Or (e.Button = Windows.Forms.MouseButtons.Left And bMove = True) Then
            Windows.Forms.Cursor.Current = Cursors.Hand
            ' Pan mode moves four times as far as a middle-button drag. Both are divided by zoom
            ' so the graph tracks the cursor at any scale.
            If bMove Then
                offset.X += (e.Location.X - offsetStart.X) * 4 / zoom
                offset.Y += (e.Location.Y - offsetStart.Y) * 4 / zoom
            Else
                offset.X += (e.Location.X - offsetStart.X) / zoom
                offset.Y += (e.Location.Y - offsetStart.Y) / zoom
            End If
            offsetStart = e.Location
            Me.Invalidate()
        End If
        Dim newButton As imageButton = moveButtons(0)
        If newButton.bounds.Contains(e.Location) Then
            setToolTip("Zoom (Mouse Wheel)", e.Location)
        Else
            newButton = moveButtons(1)
            If newButton.bounds.Contains(e.Location) Then
                setToolTip("Pan (Middle Mouse Button Drag)", e.Location)
            End If
        End If
        Dim nh As NodeHitReturn = Nothing
        For n = Nodes.Nodes.Count - 1 To 0 Step -1
            nh = Nodes.Nodes.Item(n).hitTest(e.Location)
            If Not IsNothing(nh) Then Exit For
        Next
        If Not IsNothing(nh) Then
            If nh.NodeHitReturnType = NodeHitReturn.NodeHitReturnTypes.Node Then
                Dim mh As Node = nh.returnObject
                setToolTip(mh.tooltip, e.Location)
            ElseIf nh.NodeHitReturnType = NodeHitReturn.NodeHitReturnTypes.Pin Then
                Dim mh As NodePin = nh.returnObject
                ' The pin tip shows the pin's name, its format with "val" removed, and its current
                ' value.
                setToolTip("Pin Name: " & mh.Name & vbNewLine & "Format: " & mh.pinFormat.ToString.Replace("val", "") & vbCrLf + "Value: " & mh.getValue.ToString, e.Location)
            End If
        End If

    End Sub

    Private Sub Nodes_MouseUp(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseUp
        If bMove Or bZoom Then
            Windows.Forms.Cursor.Current = Cursors.Arrow
            bMove = False
            bZoom = False
        End If
        ' Recorded on every button release, so AddNode places a node from the menu at the last
        ' click.
        clickPoint = New PointF(e.Location.X - offset.X, e.Location.Y - offset.Y)
        dragNode = Nothing
        ' The field is cleared so Paint stops drawing the pending wire. The local copy is kept for
        ' the connection below.
        Dim startPin As NodePin = Me.startPin
        Me.startPin = Nothing
        If e.Button = Windows.Forms.MouseButtons.Left Then
            Dim nh As NodeHitReturn = Nothing
            For n = Nodes.Nodes.Count - 1 To 0 Step -1
                nh = Nodes.Nodes.Item(n).hitTest(e.Location)
                If Not IsNothing(nh) Then Exit For
            Next
            If Not IsNothing(nh) Then
                If nh.NodeHitReturnType = NodeHitReturn.NodeHitReturnTypes.Node Then
                    Dim mh As Node = nh.returnObject
                    Invalidate()
                    Return
                ElseIf nh.NodeHitReturnType = NodeHitReturn.NodeHitReturnTypes.Pin Then
                    Dim mh As NodePin = nh.returnObject
                    ' Releasing over a pin connects the pending wire. Released anywhere else, the
                    ' wire is dropped, and an input it was taken from stays disconnected.
                    If Not IsNothing(startPin) Then
                        startPin.connect(mh)
                        startPin = Nothing
                    End If
                    Invalidate()
                    Return
                ElseIf nh.NodeHitReturnType = NodeHitReturn.NodeHitReturnTypes.Settings Then
                    CType(nh.returnObject, Node).modify(e.Location)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Fits every node into 90 percent of the client area and centres the view on them. For nodes
    ''' spanning 0 to 400 by 0 to 200 in an 800x600 client, xzoom is 1.8 and yzoom is 2.7. The zoom
    ''' becomes 1.8 and the offset (-200,-100).
    ''' </summary>
    Public Sub HomeDisplay()
        Dim bounds As New RectangleF
        Dim count As Integer = 0
        Dim minX As Single
        Dim minY As Single
        Dim maxX As Single
        Dim maxY As Single
        For Each n In Nodes.Nodes
            ' Each node's bounds are rebuilt with the current view before its size is read.
            n.buildBounds(offset, zoom, Me.ClientRectangle)
            If count = 0 Then
                minX = n.location.X
                minY = n.location.Y
                ' The first node gives the box at least 100 units in each direction.
                maxX = n.location.X + 100
                maxY = n.location.Y + 100
            End If
            count += 1
            If n.location.X < minX Then minX = n.location.X
            If n.location.Y < minY Then minY = n.location.Y
            If (n.location.X + n.baseSize.Width) > maxX Then maxX = (n.location.X + n.baseSize.Width)
            If (n.location.Y + n.baseSize.Height) > maxY Then maxY = (n.location.Y + n.baseSize.Height)
        Next
        bounds.X = minX
        bounds.Y = minY
        bounds.Width = maxX - minX
        bounds.Height = maxY - minY
        ' With no nodes the box stays zero, so zoom resets to 1 and the offset to the origin.
        If bounds.Width = 0 Then
            zoom = 1
        Else
            Dim xzoom As Single = Me.ClientRectangle.Width / bounds.Width * 0.9
            Dim yzoom As Single = Me.ClientRectangle.Height / bounds.Height * 0.9
            If xzoom < yzoom Then
                zoom = xzoom
            Else
                zoom = yzoom
            End If
        End If
        Me.offset = New PointF(-(bounds.X + bounds.Width / 2), -(bounds.Y + bounds.Height / 2))
        Invalidate()
    End Sub

    Private Sub Nodes_MouseWheel(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseWheel
        ' Each wheel event is one 10 percent step, whatever the size of Delta. A zero delta zooms
        ' out.
        If e.Delta > 0 Then
            zoom += (zoom) * 0.1
        Else
            zoom -= (zoom) * 0.1
        End If
        Me.Invalidate()
    End Sub

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub Nodes_Paint(sender As Object, e As System.Windows.Forms.PaintEventArgs) Handles MyBase.Paint
        e.Graphics.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
        If IsNothing(Nodes) Then Return
        If IsNothing(Nodes.Nodes) Then Return
        ' All bounds are rebuilt before anything is drawn, so connections use the current
        ' positions of both ends. Connections are drawn before nodes so that nodes cover them.
        For Each n In Nodes.Nodes
            n.buildBounds(offset, zoom, Me.ClientRectangle)
        Next
        For Each n In Nodes.Nodes
            n.drawConnections(e.Graphics, offset, zoom)
        Next
        For Each n In Nodes.Nodes
            n.draw(e.Graphics, offset, zoom)
        Next
        If Not IsNothing(startPin) Then
            Dim points(3) As PointF
            Dim pt As PointF = startPin.getCenter
            points(3) = pt
            Dim endpt As PointF = Me.PointToClient(Cursor.Position)
            points(0) = endpt
            ' The control points sit 70 percent of the horizontal gap away from each end. With the
            ' pin at (100,50) and the cursor at (300,80), they are (160,80) and (240,50).
            Dim length As Single = Math.Abs(endpt.X - pt.X) * 0.7
            points(1) = New PointF(points(0).X - length, points(0).Y)
            points(2) = New PointF(points(3).X + length, points(3).Y)
            Try
                e.Graphics.DrawBezier(Pens.Black, points(0), points(1), points(2), points(3))
            Catch ex As Exception

            End Try
        End If
        For q = 0 To moveButtons.Count - 1
            uiElements.addEmbeddedImage(moveButtons(q).name, moveButtons(q).bounds, e.Graphics)
        Next
        If toolTipEnabled = True Then
            Dim size As SizeF = e.Graphics.MeasureString(toolTip, uiElements.standardFont)
            ' The box sits 10 to the right of and 15 below the hover point, with padding. It is
            ' shifted back when it would pass within 5 pixels of the right or bottom edge.
            Dim rec As New Rectangle(New Point(toolTipPoint.X + 10, toolTipPoint.Y + 15), New Size(CInt(size.Width + 10), CInt(size.Height + 6)))
            Using sf As New StringFormat(), tipBrush As New SolidBrush(Color.FromArgb(128, Color.Black))
                sf.Alignment = Drawing.StringAlignment.Near
                sf.LineAlignment = Drawing.StringAlignment.Center
                If rec.Right > Me.ClientRectangle.Right - 5 Then rec.X = Me.ClientRectangle.Right - rec.Width - 5
                If rec.Bottom > Me.ClientRectangle.Bottom - 5 Then rec.Y = Me.ClientRectangle.Bottom - rec.Height - 5
                uiElements.addRoundedRectangle(rec, e.Graphics, tipBrush, uiElements.Shadow, "", Nothing, Nothing)
                e.Graphics.DrawString(toolTip, uiElements.standardFont, uiElements.LightText, rec, sf)
            End Using
        End If
        If Nodes.DebugEngine.isDebugging Then
            e.Graphics.DrawString("DEBUG MODE" & vbCrLf & "Fixture: " & Nodes.DebugEngine.StepIndex & vbCrLf & "Step Index: " & Nodes.DebugEngine.stepHold, uiElements.largeFont, Brushes.White, 0, 0)
        End If
    End Sub

    Private Sub deleteNodes()
        ' Runs in reverse so removing an item does not shift the indices still to be visited.
        ' Attribute and fixture nodes are skipped and never deleted here.
        For n = Nodes.Nodes.Count - 1 To 0 Step -1
            If Nodes.Nodes(n).isSelected Then
                If Not (TypeOf Nodes.Nodes(n) Is AttributeNode) And Not (TypeOf Nodes.Nodes(n) Is FixtureNode) Then Nodes.RemoveNode(Nodes.Nodes(n))
            End If
        Next
        Me.Invalidate()
    End Sub

    Private Sub selectAllNodes()
        For n = Nodes.Nodes.Count - 1 To 0 Step -1
            Nodes.Nodes(n).isSelected = True
        Next
        Me.Invalidate()
    End Sub

    Private Sub selectNoNodes()
        For n = Nodes.Nodes.Count - 1 To 0 Step -1
            Nodes.Nodes(n).isSelected = False
        Next
        Me.Invalidate()
    End Sub

    Private Sub DeleteToolStripMenuItem_Click(sender As System.Object, e As System.EventArgs) Handles DeleteToolStripMenuItem.Click
        deleteNodes()
    End Sub

    Private Sub Me_Resize(sender As Object, e As System.EventArgs) Handles MyBase.Resize
        ' The buttons are list items of a structure type, so each one is copied out, edited and
        ' written back. Positions follow the same layout as in Load.
        movebarPos = New Point(Me.Width - 15, 15)
        If moveButtons.Count > 0 Then
            Dim newButton As imageButton = moveButtons(0)
            newButton.bounds = New Rectangle(movebarPos.X - 32, movebarPos.Y, 32, 32)
            moveButtons(0) = newButton
            newButton = moveButtons(1)
            newButton.bounds = New Rectangle(moveButtons(0).bounds.X - 40, movebarPos.Y, 32, 32)
            moveButtons(1) = newButton
        End If
        Me.Invalidate()
    End Sub

    Private Sub ToolStripMenuItem1_Click(sender As System.Object, e As System.EventArgs) Handles ToolStripMenuItem1.Click
        selectAllNodes()
    End Sub

    Private Sub SelectNoneToolStripMenuItem_Click(sender As System.Object, e As System.EventArgs) Handles SelectNoneToolStripMenuItem.Click
        selectNoNodes()
    End Sub

    Private Sub CopyToolStripMenuItem_Click(sender As System.Object, e As System.EventArgs) Handles CopyToolStripMenuItem.Click
        CopyNodes()
    End Sub

    Private Sub PasteToolStripMenuItem_Click(sender As System.Object, e As System.EventArgs) Handles PasteToolStripMenuItem.Click
        PasteNodes()
    End Sub

    Private Sub EditMenu_Opening(sender As System.Object, e As System.ComponentModel.CancelEventArgs) Handles EditMenu.Opening
        ' Paste is only offered when the clipboard holds data in this control's own format.
        PasteToolStripMenuItem.Enabled = Clipboard.ContainsData(ClipboardFormat)
    End Sub

    Private Sub Nodes_EditChildNodesEvent(childNodes As NodeContainer)
        ' Raised by the container when a node asks to edit its children. The current container is
        ' pushed and the child container is shown.
        Me.LoadChildNodes(childNodes)
    End Sub
End Class
