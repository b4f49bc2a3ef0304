''' <summary>
''' Hosts an editor for a graph of profile nodes: it loads a profile into a node container, lets the
''' user add, select, copy, paste, delete and modify nodes on NodePanel, and offers to save when the
''' form closes. initialize must run before any input handler, because Nodes, showManager and
''' testGroup are only assigned there. A test group built from the show's effects gets a profile
''' made from the same node container, and the colour, intensity, position and secondary-attribute
''' controls write values into it. The update timer then outputs that group as DMX on each tick.
''' Keyboard shortcuts and menu items share the same selection and clipboard helpers, and most
''' changes end with NodePanel.Invalidate so the panel repaints.
''' </summary>
Public Class profileNodes
    ''' <summary>
    ''' Node graph being edited; every selection, clipboard and delete helper walks Nodes.nodes
    ''' directly.
    ''' </summary>
    Private Nodes As profileNodeContainer
    Dim clickPoint As PointF          'Point where the user clicked
    Dim offset As PointF              'Current offset of the nodes viewport
    Dim offsetStart As PointF         ' offset at the start of the drag, for comparison later
    Dim dragNode As node              'Node that is being dragged
    Dim clickNode As node             'Last node that was clicked on (used for multiple select operations)
    Dim dragOffset As PointF          'offset from the center of the node we're dragging to where we originally clicked on it
    Dim startPin As nodePin           'Input pin we're dragging from
    Dim endPin As nodePin             'Output pin we're dragging to
    Dim bMove As Boolean              'Moving around the nodes
    Dim zoom As Single                'Zoom level
    Public Event saveFinished(profile As String)
    Dim multiselect As Boolean        'shift key for multiple selects
    Dim toolTipEnabled As Boolean     'Is the tooltip on?
    Dim toolTip As String             'String for turning the tooltip
    Dim toolTipPoint As Point         'Point to draw the tooltip at
    Dim WithEvents toolTipTimer As Timer  'Timer for keeping track of tooltip activity
    Dim showManager As showData
    ''' <summary>
    ''' Group that the live test controls write into and that updateTimer_Tick outputs; it is driven
    ''' by a profile built over Nodes.
    ''' </summary>
    Dim testGroup As group
    Dim moveButtons As List(Of imageButton)
    Dim movebarPos As Point
    Dim moveBar As Rectangle
    Dim bZoom As Boolean
    Dim dragStart As PointF
    ''' <summary>
    ''' Pairs a clickable rectangle with a name so a hit can be matched to a button by its bounds.
    ''' </summary>
    Private Structure imageButton
        Dim bounds As Rectangle
        Dim name As String
    End Structure

    Public Sub New()
        InitializeComponent()
        ' These panel events are attached by hand rather than with Handles clauses, so their
        ' handlers run only after this constructor has finished.
        AddHandler NodePanel.Paint, AddressOf profileNodes_Paint
        AddHandler NodePanel.MouseUp, AddressOf profileNodes_MouseUp
        AddHandler NodePanel.MouseMove, AddressOf profileNodes_MouseMove
        AddHandler NodePanel.MouseDown, AddressOf profileNodes_MouseDown
        AddHandler NodePanel.Resize, AddressOf nodePanel_Resize
    End Sub

    Public Sub initialize(ByVal profile As String, ByVal sm As showData)
        ' showManager must be assigned first, because the test group is built from its Effects.
        showManager = sm
        testGroup = New group("Test Group", showManager.Effects)
        Nodes = New profileNodeContainer()
        ' Nodes has to be loaded before the profile below is constructed from it, so the test
        ' group sees the loaded graph.
        Nodes.loadNodes(profile)
        NodePanel.Invalidate()
        HomeDisplay()

        Dim defaultProf As New profile(showManager.outputData, Nodes)
        testGroup.setProfile(defaultProf)

    End Sub
   
    Private Sub profileNodes_Disposed(sender As Object, e As EventArgs) Handles MyBase.Disposed
    End Sub

    
    Private Sub profileNodes_FormClosing(sender As Object, e As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing
        ' Yes saves and reports the profile name through saveFinished, No lets the form close
        ' without saving, and Cancel keeps the form open.
        Select Case MsgBox("Would you like to save your changes?", MsgBoxStyle.YesNoCancel)
            Case MsgBoxResult.Yes
                Nodes.saveProfile()
                RaiseEvent saveFinished(Nodes.ProfileName)
            Case MsgBoxResult.Cancel
                e.Cancel = True
        End Select
    End Sub

    Private Sub effectNodes_KeyDown(sender As Object, e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        ' Keys are ignored unless the cursor is over the node panel, so typing elsewhere on the
        ' form does not zoom or move the view.
        If NodePanel.ClientRectangle.Contains(NodePanel.PointToClient(MousePosition)) Then            'Only do stuff if the mouse is in the right place

            If e.KeyCode = Keys.M Then                                          'Entering Move Mode
                bMove = True
                Cursor.Current = Cursors.Hand
            ElseIf e.KeyCode = Keys.Add Or e.KeyCode = Keys.Oemplus Then        'Zoom in
                ' Zoom changes by 10% of its current value, so steps compound: 1.0 becomes 1.1,
                ' then 1.21.
                zoom = zoom + (zoom * 0.1F)
                NodePanel.Invalidate()
            ElseIf e.KeyCode = Keys.Subtract Or e.KeyCode = Keys.OemMinus Then  'Zoom out
                ' Zooming out takes 10% of the current value, so it is not an exact inverse: 1.0
                ' zoomed in then out gives 1.1 and then 0.99.
                zoom = zoom - (zoom * 0.1F)
                NodePanel.Invalidate()
            ElseIf e.KeyCode = Keys.Home Then       'Go to the origin
                HomeDisplay()
            ElseIf (e.Shift Or e.Control) Then
                multiselect = True                                              'Doing a multi select
            End If
        End If

    End Sub

    Private Sub effectNodes_KeyUp(sender As Object, e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyUp
        ' Move mode ends on any key release, wherever the cursor is, so bMove cannot stay set
        ' after the mouse leaves the panel.
        bMove = False
        Cursor.Current = Cursors.Arrow
        If NodePanel.ClientRectangle.Contains(NodePanel.PointToClient(MousePosition)) Then
            If e.KeyCode = Keys.C And e.Control Then            'Ctrl+C, copy nodes
                CopyNodes()
            ElseIf e.KeyCode = Keys.V And e.Control Then        'Ctrl+V, paste nodes
                PasteNodes()
            ElseIf e.KeyCode = Keys.A And e.Control Then        'Ctrl+A, select all nodes
                selectAllNodes()
            ElseIf e.KeyCode = Keys.D And e.Control Then        'Ctrl+D, deselect all nodes
                selectNoNodes()
            ElseIf e.KeyCode = Keys.Delete Then                 'Delete, delete all selected nodes
                deleteNodes()
            End If
            ' Multiple selection stays on while Shift or Ctrl is still held, and is only cleared
            ' by a release over the panel.
            If Not e.Shift And Not e.Control Then
                multiselect = False
            End If
        End If

    End Sub
    ''' <summary>
    ''' Serializes every selected node into one string, ending each record with ";", and puts it on
    ''' the clipboard under a custom format name. With nothing selected the clipboard gets an empty
    ''' string.
    ''' </summary>
    Private Sub CopyNodes()
        Dim stringB As New System.Text.StringBuilder
        For Each n As node In Nodes.nodes
            If n.isSelected Then
                n.Save(stringB)
                stringB.Append(";")
            End If
        Next
        Clipboard.SetData("LFProfileNodes", stringB.ToString())
    End Sub
    Private Sub PasteNodes()
        ' Without the custom format on the clipboard there is nothing to paste, so the method
        ' returns before touching the selection.
        If Not Clipboard.ContainsData("LFProfileNodes") Then Exit Sub
        Dim records() As String = CStr(Clipboard.GetData("LFProfileNodes")).Split(New Char() {";"c})
        Dim newNodes As New List(Of node)
        ' Clears the existing selection first, so after pasting only the pasted nodes are selected
        ' and ready to drag.
        For Each n As node In Nodes.nodes
            n.isSelected = False
        Next
        For i As Integer = 0 To records.Length - 1
            ' Records of five characters or fewer are skipped, which includes the empty piece that
            ' Split leaves after the final ";". For example, "A;B;" splits into three parts, and
            ' the third is empty.
            If records(i).Length > 5 Then
                Dim count As Integer = Nodes.nodes.Count
                Nodes.loadNode((records(i)), True)
                ' A record of an unknown node type adds no node and is skipped.
                If Nodes.nodes.Count = count Then Continue For
                ' This takes the pasted node as the last entry in the list, so it relies on
                ' loadNode appending at the end.
                Dim newNodeToPaste As node = Nodes.nodes(Nodes.nodes.Count - 1)
                newNodes.Add(newNodeToPaste)
                newNodeToPaste.isSelected = True
            End If
        Next
        ' Gets only the nodes added by this paste, so the pins of nodes that were already in the
        ' graph are not passed in.
        Nodes.createNewPinIDs(newNodes)
        NodePanel.Invalidate()
    End Sub


    Dim WithEvents lst As List(Of group)

    'Secondary Attributes
    Dim WithEvents secAttr As secondaryAttributes
    Dim WithEvents clrPick As colorPicker
    Dim WithEvents positioner As positioner
    Dim WithEvents intensity As intensity
    Dim lastPinCount As Integer

    

    Private Sub profileNodes_MouseDoubleClick(sender As Object, e As MouseEventArgs) Handles NodePanel.MouseDoubleClick
        If e.Button = Windows.Forms.MouseButtons.Left Then
            Dim hit As Object = Nothing
            ' The first node whose hit test returns anything wins, so overlapping nodes earlier in
            ' the list take precedence.
            For Each nd As node In Nodes.nodes
                hit = nd.hitTest(e.Location)
                If Not IsNothing(hit) Then
                    Exit For
                End If
            Next
            If Not IsNothing(hit) Then
                ' A hit test can return a non-node object, and only a hit on the node itself opens
                ' modify at the click location.
                If TypeOf (hit) Is node Then
                    Dim n As node = CType(hit, node)
                    n.modify(e.Location)
                    NodePanel.Invalidate()
                End If
            End If
        End If

    End Sub
    ''' <summary>
    ''' Without force the tip waits for toolTipTimer to fire. With force it is enabled at once and
    ''' shows at the panel's next repaint, since nothing here invalidates it.
    ''' </summary>
    Public Sub setToolTip(ByVal tip As String, ByVal loc As Point, Optional ByVal force As Boolean = False)
        toolTip = tip
        toolTipPoint = loc
        If Not force Then
            toolTipTimer.Enabled = True
        Else
            toolTipEnabled = True
        End If
    End Sub
    ''' <summary>
    ''' Clears the tooltip and disabled the tooltip timer
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub clearTooltip()
        ' Stopping the timer as well keeps a pending tick from switching the tip back on after it
        ' was cleared.
        toolTipEnabled = False
        toolTipTimer.Enabled = False


    End Sub
    ''' <summary>
    ''' Fires once: it shows the tip, asks for a repaint and disables itself, so it only runs again
    ''' after another setToolTip call.
    ''' </summary>
    Private Sub toolTipTimer_Tick(sender As Object, e As EventArgs) Handles toolTipTimer.Tick
        toolTipEnabled = True
        NodePanel.Invalidate()
        toolTipTimer.Enabled = False
    End Sub
    Private Sub profileNodes_MouseWheel(sender As Object, e As MouseEventArgs)
        ' A positive delta zooms in, and any other delta, including zero, zooms out by the same
        ' 10% rule as the keyboard.
        If e.Delta > 0 Then

            zoom = zoom + (zoom * 0.1F)
        Else
            zoom = zoom - (zoom * 0.1F)
        End If
        NodePanel.Invalidate()
    End Sub
    Private Sub deleteNodes()
        ' Walks backwards so removing a node does not shift the indexes of nodes still to be
        ' visited.
        For i As Integer = Nodes.nodes.Count - 1 To 0 Step -1
            If Nodes.nodes(i).isSelected Then
                ' Attribute and fixture nodes survive a delete even when they are selected.
                If Not (TypeOf Nodes.nodes(i) Is attributeNode Or TypeOf Nodes.nodes(i) Is fixtureNode) Then
                    Nodes.removeNode(Nodes.nodes(i))
                End If
            End If
        Next
        NodePanel.Invalidate()
    End Sub
    Private Sub selectAllNodes()
        For i = Nodes.nodes.Count - 1 To 0 Step -1
            Nodes.nodes(i).isSelected = True
        Next
        NodePanel.Invalidate()
    End Sub
    Private Sub selectNoNodes()
        For i = Nodes.nodes.Count - 1 To 0 Step -1
            Nodes.nodes(i).isSelected = False
        Next
        NodePanel.Invalidate()
    End Sub
    Private Sub DeleteToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles DeleteToolStripMenuItem.Click
        deleteNodes()
    End Sub

    Private Sub AttributesToolStripMenuItem_Click(sender As Object, e As EventArgs)
        AddNode(New attributeNode)
    End Sub

    Private Sub InvertToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles InvertToolStripMenuItem.Click
        AddNode(New invertNode)
    End Sub

    Private Sub FixtureToolStripMenuItem_Click(sender As Object, e As EventArgs)
        AddNode(New fixtureNode)
    End Sub

    Private Sub ValueToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ValueToolStripMenuItem.Click
        AddNode(New valueNode)
    End Sub

    Private Sub RGBToCMYToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles RGBToCMYToolStripMenuItem.Click
        AddNode(New RGBtoCMYNode)
    End Sub

    Private Sub CoarseFineToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles CoarseFineToolStripMenuItem.Click
        AddNode(New coarseFineNode)
    End Sub

    Private Sub BitToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles BitToolStripMenuItem.Click
        AddNode(New EightBitNode)
    End Sub

    Private Sub IfGreaterToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles IfGreaterToolStripMenuItem.Click
        AddNode(New ifGreaterNode)
    End Sub

    Private Sub AddToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles AddToolStripMenuItem.Click
        AddNode(New addNode)
    End Sub

    Private Sub SubtractToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles SubtractToolStripMenuItem.Click
        AddNode(New subtractNode)
    End Sub

    Private Sub MultiplyToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles MultiplyToolStripMenuItem.Click
        AddNode(New multiplyNode)
    End Sub

    Private Sub DivideToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles DivideToolStripMenuItem.Click
        AddNode(New divideNode)
    End Sub

    Private Sub AbsoluteValueToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles AbsoluteValueToolStripMenuItem.Click
        AddNode(New absoluteValueNode)
    End Sub

    Private Sub PowerToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles PowerToolStripMenuItem.Click
        AddNode(New powerNode)
    End Sub

    Private Sub CeilingToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles CeilingToolStripMenuItem.Click
        AddNode(New ceilingNode)
    End Sub

    Private Sub FloorToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles FloorToolStripMenuItem.Click
        AddNode(New floorNode)
    End Sub

    Private Sub SquareRootToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles SquareRootToolStripMenuItem.Click
        AddNode(New squareRootNode)
    End Sub

    Private Sub IfEqualToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles IfEqualToolStripMenuItem.Click
        AddNode(New ifEqualNode)
    End Sub

    Private Sub ColorToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ColorToolStripMenuItem.Click
        AddNode(New colorNode)
    End Sub

    Private Sub SeparateColorsToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles SeparateColorsToolStripMenuItem.Click
        AddNode(New separateColorsNode)
    End Sub

    Private Sub CombineColorsToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles CombineColorsToolStripMenuItem.Click
        AddNode(New combineColorsNode)
    End Sub

    Private Sub ClosestColorToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ClosestColorToolStripMenuItem.Click
        AddNode(New closestColorNode)
    End Sub

    Private Sub ListSelectToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ListSelectToolStripMenuItem.Click
        AddNode(New listSelectionNode)
    End Sub

    Private Sub Value8BitToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles Value8BitToolStripMenuItem.Click
        AddNode(New value8BitNode)
    End Sub

    Private Sub RemainderToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles RemainderToolStripMenuItem.Click
        AddNode(New remainderNode)
    End Sub

    Private Sub RoundToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles RoundToolStripMenuItem.Click
        AddNode(New roundNode)
    End Sub

    Private Sub FixtureDefaultsToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles FixtureDefaultsToolStripMenuItem.Click
        ' Unlike the other node types, this one is built with the current node list.
        AddNode(New defaultsNode(Nodes.nodes))
    End Sub

    Private Sub SetVariableToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles SetVariableToolStripMenuItem.Click
        AddNode(New setVariableNode)
    End Sub

    Private Sub GetVariableToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles GetVariableToolStripMenuItem.Click
        AddNode(New getVariableNode)
    End Sub

   

    Private Sub ToolStripMenuItem1_Click(sender As Object, e As EventArgs) Handles ToolStripMenuItem1.Click
        selectAllNodes()

    End Sub

    Private Sub SelectNoneToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles SelectNoneToolStripMenuItem.Click
        selectNoNodes()
    End Sub

    Private Sub CopyToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles CopyToolStripMenuItem.Click
        CopyNodes()
    End Sub

    Private Sub PasteToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles PasteToolStripMenuItem.Click
        PasteNodes()
    End Sub

    Private Sub EditMenu_Opening(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles EditMenu.Opening
        ' Enables Paste only while the clipboard holds data in the custom node format written by
        ' CopyNodes.
        PasteToolStripMenuItem.Enabled = Clipboard.ContainsData("LFProfileNodes")

    End Sub

    Private Sub clrPick_colorChanged(ByVal c As System.Drawing.Color) Handles clrPick.colorChanged
        testGroup.setSingleAttribute(c, True, False)
    End Sub
    Private Sub intensity_intensityChanged(ByVal value As Integer, ByVal [override] As Boolean) Handles intensity.intensityChanged
        ' The attribute slot is looked up by name in AttributeRegistry, and the override argument
        ' of the event is not passed on.
        testGroup.setSingleAttribute(AttributeRegistry.getIndex("Intensity"), value, True, False)
    End Sub
    Private Sub positioner_positionChanged(ByVal x As Integer, ByVal y As Integer, ByVal affectedAxis As positioner.axis) Handles positioner.positionChanged
        ' Both Pan and Tilt are written on every change, whatever affectedAxis says.
        testGroup.setSingleAttribute(AttributeRegistry.getIndex("Pan"), x, True, False)
        testGroup.setSingleAttribute(AttributeRegistry.getIndex("Tilt"), y, True, False)
    End Sub

    Private Sub secAttr_secondaryAttributeChanged(ByVal AttrType As Integer, ByVal value As Integer) Handles secAttr.secondaryAttributeChanged
        ' The event already carries the attribute index, so it goes to the test group without a
        ' lookup.
        testGroup.setSingleAttribute(AttrType, value, True, False)
    End Sub

    Private Sub updateTimer_Tick(sender As Object, e As EventArgs) Handles updateTimer.Tick

        'Set the output data to that which this group holds on its test channels.
        testGroup.preOutput()
        ' Runs after preOutput, so the group is prepared before its data goes out, and each tick
        ' then repaints the panel.
        testGroup.outputDMX()
        NodePanel.Invalidate()
    End Sub
End Class
