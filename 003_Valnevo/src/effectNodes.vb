' Edits a node-graph effect and runs it live while it is being edited. initialize loads the graph
' from the effect file into a node container, wraps that container in a test effect held by its
' own effect container, and docks a settings panel bound to that container. Between Shown and
' Disposed a timer refreshes the settings panel, processes the test effect and repaints the node
' panel. Keyboard and context-menu handlers work on the same node list and selection flags: copy
' writes the selected nodes to the clipboard as semicolon-separated text, paste loads them back,
' and paste and delete both leave input and output nodes out. Closing offers to save and then
' raises saveFinished with the effect path.
Imports System.IO, System.ComponentModel, System.Drawing.Drawing2D

Partial Public Class effectNodes
#Region "Declarations"
    Dim clickPoint, offset, offsetStart As PointF
    Dim dragNode, clickNode As node, dragOffset As PointF
    Dim startPin, endPin As nodePin
    ''' <summary>
    ''' zoom changes by a tenth of its current value per step, so the steps are not symmetric: 2.0
    ''' goes up to 2.2, and one step down from there gives 1.98; a zoom of zero would stay zero.
    ''' </summary>
    Dim bMove As Boolean, zoom As Single
    ''' <summary>
    ''' Raised only after the user answers Yes on closing and saveEffect has returned; it carries
    ''' the path that initialize received.
    ''' </summary>
    Public Event saveFinished(ByVal effect As String)
    Dim showManager As showData
    Dim Nodes As effectNodeContainer

    Dim multiSelect As Boolean

    Dim toolTipEnabled As Boolean, toolTip As String, toolTipPoint As Point
    ''' <summary>
    ''' Delays a tooltip: setToolTip starts it, and its first Tick shows the tip and stops the timer
    ''' again.
    ''' </summary>
    WithEvents toolTipTimer As Timer


    ''' <summary>
    ''' e holds testEffect and is also handed to the settings panel; event handlers below have a
    ''' parameter named e that hides this field inside them.
    ''' </summary>
    Dim testEffect As NodeEffect, e As effectContainer
    Dim effectPath As String
    Private effectSettingsPanel As effectSettings


    Private Structure imageButton
        Dim bounds As Rectangle, name As String
    End Structure

    Dim moveButtons As List(Of imageButton), movebarPos As Point, moveBar As Rectangle, bZoom As Boolean
    Dim dragStart As PointF
#End Region
#Region "Startup"
    ''' <summary>
    ''' Order matters here: Nodes must be loaded before the NodeEffect is built around it, and the
    ''' settings panel is created only after e already holds testEffect.
    ''' </summary>
    Public Sub initialize(ByVal effect As String, ByVal sm As showData)
        showManager = sm
        effectPath = effect
        Dim activeUniverseList As New List(Of Guid)
        ' Ten fresh universe GUIDs and one fresh output GUID are made on every call, so the test
        ' effect gets IDs of its own.
        For i = 0 To 9
            activeUniverseList.Add(Guid.NewGuid)
        Next

        Dim outputList As New List(Of Guid)
        outputList.Add(Guid.NewGuid())
        Nodes = New effectNodeContainer(sm)
        Nodes.loadNodes(effect)

        e = New effectContainer(showManager)
        ' The effect name is the file name without its folder or extension, so a path ending in
        ' chase.xml gives chase.
        testEffect = New NodeEffect(activeUniverseList, outputList, effect, Nodes, Path.GetFileNameWithoutExtension(effect), sm.AudioIn, sm, Guid.NewGuid)
        testEffect.enabled = True
        e.addEffect(testEffect)
        NodePanel.Invalidate()

        HomeDisplay()

        ' The panel is given e, so it works on the same container that EffectUpdate_Tick
        ' processes.
        effectSettingsPanel = New effectSettings(showManager, e)
        SplitContainer1.Panel2.Controls.Add(effectSettingsPanel)
        effectSettingsPanel.Dock = DockStyle.Fill
        effectSettingsPanel.ShowAllEffects = True

    End Sub

#End Region
#Region "Formclosed/closing"
    ''' <summary>
    ''' Undoes effectNodes_Shown: the main UI form is made active again and the update timer is
    ''' stopped.
    ''' </summary>
    Private Sub effectNodes_Disposed(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Disposed
        frmUI.setFormActive(True)
        EffectUpdate.Enabled = False
    End Sub

    Private Sub effectNodes_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        ' Yes saves and then raises saveFinished; No closes without saving; Cancel keeps the form
        ' open by setting e.Cancel.
        Select Case MsgBox("Would you like to save your changes?", MsgBoxStyle.YesNoCancel)
            Case MsgBoxResult.Yes
                Nodes.saveEffect()
                RaiseEvent saveFinished(effectPath)
            Case MsgBoxResult.Cancel
                e.Cancel = True
        End Select
    End Sub
#End Region
#Region "Tooltips"
    ''' <summary>
    ''' With force the tip is enabled at once but only appears on the next repaint; otherwise the
    ''' timer delays it. A forced call does not stop a timer that is already running.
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
    ''' Both the flag and the timer are cleared, so a delayed tip cannot appear after it has been
    ''' cleared.
    ''' </summary>
    Public Sub clearTooltip()
        toolTipEnabled = False
        toolTipTimer.Enabled = False
    End Sub

    Private Sub toolTipTimer_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles toolTipTimer.Tick
        toolTipEnabled = True
        NodePanel.Invalidate()
        toolTipTimer.Enabled = False
    End Sub
#End Region
#Region "Keyboard"
    Private Sub effectNodes_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        ' M turns on move mode only while it is held, because any KeyUp turns it off again.
        If e.KeyCode = Keys.M Then
            bMove = True
            Cursor.Current = Cursors.Hand
        ElseIf e.KeyCode = Keys.Add Or e.KeyCode = Keys.Oemplus Then
            zoom += zoom * 0.1F
            NodePanel.Invalidate()
        ElseIf e.KeyCode = Keys.Subtract Or e.KeyCode = Keys.OemMinus Then
            zoom -= zoom * 0.1F
            NodePanel.Invalidate()
        ElseIf e.KeyCode = Keys.Home Then
            HomeDisplay()
        ElseIf e.Shift Or e.Control Then
            multiSelect = True
        End If
    End Sub
    Private Sub effectNodes_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyUp
        ' Every key release ends move mode and restores the arrow cursor, whichever key it was.
        bMove = False
        Cursor.Current = Cursors.Arrow

        If e.KeyCode = Keys.C And e.Control Then  ' copy nodes
            CopyNodes()
        ElseIf e.KeyCode = Keys.V And e.Control Then ' paste nodes
            PasteNodes()
        ElseIf e.KeyCode = Keys.A And e.Control Then ' select all nodes
            selectAllNodes()
        ElseIf e.KeyCode = Keys.D And e.Control Then ' select no nodes
            selectNoNodes()
        ElseIf e.KeyCode = Keys.Delete Then ' delete nodes
            deleteNodes()
        ElseIf e.KeyCode = Keys.F12 Then ' debug mode
            ' F12 toggles debugging, F11 advances one step, and F10/F9 keep StepIndex within 0 to
            ' 9, calling resetDebug after each change; for example, F10 at 9 does nothing.
            Nodes.DebugEngine.isDebugging = Not Nodes.DebugEngine.isDebugging
        ElseIf e.KeyCode = Keys.F11 Then ' debug step
            Nodes.DebugEngine.AdvanceStep()
        ElseIf e.KeyCode = Keys.F10 Then ' inc step
            If Nodes.DebugEngine.StepIndex < 9 Then
                Nodes.DebugEngine.StepIndex += 1
                Nodes.resetDebug()
            End If
        ElseIf e.KeyCode = Keys.F9 Then ' dec step
            If Nodes.DebugEngine.StepIndex > 0 Then
                Nodes.DebugEngine.StepIndex -= 1
                Nodes.resetDebug()
            End If
        End If

        ' multiSelect stays on until a key is released while neither modifier is held.
        If Not (e.Shift) And Not e.Control Then
            multiSelect = False
        End If
    End Sub
#End Region
#Region "Copy Paste Delete"
    ''' <summary>
    ''' Each selected node writes its own text and then a ";", so two selected nodes give "A;B;".
    ''' Input and output nodes are copied too, and PasteNodes drops them. With nothing selected, an
    ''' empty string is stored.
    ''' </summary>
    Private Sub CopyNodes()
        Dim builder As New Text.StringBuilder
        For Each N In Nodes.nodes
            If N.isSelected Then
                N.Save(builder)
                builder.Append(";")
            End If
        Next
        Clipboard.SetData("LFEffectNodes", builder.ToString)

    End Sub
    Private Sub PasteNodes()
        ' GetData returns Nothing when the clipboard has no data in this format, and the paste
        ' then ends.
        Dim s As String = CType(Clipboard.GetData("LFEffectNodes"), String)
        If IsNothing(s) Then Exit Sub
        ' The trailing ";" from CopyNodes leaves an empty last piece, which the length check below
        ' skips, as it does any piece of five characters or fewer.
        Dim nodeStrings() As String = s.Split(New Char() {";"c})
        Dim newNodes As New List(Of node)

        ' Existing nodes are deselected first, so only the pasted ones end up selected.
        For Each N In Nodes.nodes
            N.isSelected = False
        Next

        For i = 0 To nodeStrings.Length - 1
            If nodeStrings(i).Length > 5 Then
                Dim count As Integer = Nodes.nodes.Count
                Nodes.loadNode(nodeStrings(i), True)
                ' A piece of an unknown node type adds no node and is skipped.
                If Nodes.nodes.Count = count Then Continue For
                ' loadNode is taken to append, so the newest node is the last one in the list.
                Dim tmp As node = Nodes.nodes(Nodes.nodes.Count - 1)
                If Not (TypeOf tmp Is effectInputNode Or TypeOf tmp Is effectOutputNode) Then ' cant paste input/output framework
                    newNodes.Add(tmp)
                    tmp.isSelected = True
                Else
                    ' An input or output node is removed at once, and the paste goes on with the
                    ' next node.
                    Nodes.removeNode(tmp)
                    Continue For
                End If
            End If
        Next

        ' Only the pasted nodes that were kept are passed, so the removed input and output nodes
        ' get no new pin IDs.
        Nodes.createNewPinIDs(newNodes)
        NodePanel.Invalidate()

    End Sub
#End Region
#Region "Nodepanel mouse events"
    ''' <summary>
    ''' The first node in list order whose hitTest returns anything wins; modify runs only when that
    ''' result is itself a node, and results of any other type are ignored.
    ''' </summary>
    Private Sub profileNodes_MouseDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles NodePanel.MouseDoubleClick
        If e.Button = Windows.Forms.MouseButtons.Left Then
            Dim hit As Object = Nothing ' Is Object was required so that we can check type/cast later
            For Each N In Nodes.nodes
                hit = N.hitTest(e.Location)
                If Not IsNothing(hit) Then Exit For
            Next

            If Not IsNothing(hit) Then
                If TypeOf hit Is node Then
                    Dim N As node = hit
                    N.modify(e.Location)
                    NodePanel.Invalidate()
                End If

            End If

        End If
    End Sub


    Private Sub profileNodes_MouseWheel(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        ' A positive Delta zooms in by 10%; zero or a negative Delta zooms out.
        If e.Delta > 0 Then
            zoom += zoom * 0.1F
        Else
            zoom -= zoom * 0.1F
        End If
        NodePanel.Invalidate()
    End Sub


#End Region
#Region "Nodepanel basic controls"
    Private Sub deleteNodes()
        ' The loop runs backwards, so removing a node does not shift the indices still to be
        ' visited.
        For i = Nodes.nodes.Count - 1 To 0 Step -1
            If Nodes.nodes(i).isSelected Then
                ' Selected input and output nodes stay in place and stay selected.
                If Not (TypeOf Nodes.nodes(i) Is effectInputNode Or TypeOf Nodes.nodes(i) Is effectOutputNode) Then ' cant remove input/output framework
                    Nodes.removeNode(Nodes.nodes(i))
                End If
            End If
        Next
        NodePanel.Invalidate()
    End Sub

    Private Sub selectAllNodes()
        ' Only the isSelected flag changes; the nodes themselves are not modified.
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
#End Region

#Region "Right click menu"

    Private Sub DeleteToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DeleteToolStripMenuItem.Click
        deleteNodes()
    End Sub
    ''' <summary>
    ''' Each menu handler below creates a new node of one type and passes it to AddNode.
    ''' </summary>
    Private Sub InvertToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles InvertToolStripMenuItem.Click
        AddNode(New invertNode())
    End Sub
    Private Sub FixtureToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        AddNode(New effectOutputNode())
    End Sub
    Private Sub ValueToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ValueToolStripMenuItem.Click
        AddNode(New valueNode())
    End Sub
    Private Sub RGBToCMYToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RGBToCMYToolStripMenuItem.Click
        AddNode(New RGBtoCMYNode())
    End Sub
    Private Sub CoarseFineToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CoarseFineToolStripMenuItem.Click
        AddNode(New coarseFineNode())
    End Sub
    Private Sub BitToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BitToolStripMenuItem.Click
        AddNode(New EightBitNode())
    End Sub
    Private Sub IfGreaterToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles IfGreaterToolStripMenuItem.Click
        AddNode(New ifGreaterNode())
    End Sub

    Private Sub AbsoluteValueToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles AbsoluteValueToolStripMenuItem.Click
        AddNode(New absoluteValueNode())
    End Sub

    Private Sub AddToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles AddToolStripMenuItem.Click
        AddNode(New addNode())
    End Sub

    Private Sub SubtractToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SubtractToolStripMenuItem.Click
        AddNode(New subtractNode())
    End Sub

    Private Sub MultiplyToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MultiplyToolStripMenuItem.Click
        AddNode(New multiplyNode())
    End Sub

    Private Sub DivideToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DivideToolStripMenuItem.Click
        AddNode(New divideNode())
    End Sub

    Private Sub PowerToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles PowerToolStripMenuItem.Click
        AddNode(New powerNode())
    End Sub

    Private Sub CeilingToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CeilingToolStripMenuItem.Click
        AddNode(New ceilingNode())
    End Sub

    Private Sub FloorToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles FloorToolStripMenuItem.Click
        AddNode(New floorNode())
    End Sub

    Private Sub SquareRootToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SquareRootToolStripMenuItem.Click
        AddNode(New squareRootNode())
    End Sub

    Private Sub IfEqualToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles IfEqualToolStripMenuItem.Click
        AddNode(New ifEqualNode())
    End Sub
    Private Sub ColorToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ColorToolStripMenuItem.Click
        AddNode(New colorNode())
    End Sub
    Private Sub SeparateColorsToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SeparateColorsToolStripMenuItem.Click
        AddNode(New separateColorsNode())
    End Sub
    Private Sub CombineColorsToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CombineColorsToolStripMenuItem.Click
        AddNode(New combineColorsNode())
    End Sub
    Private Sub ClosestColorToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ClosestColorToolStripMenuItem.Click
        AddNode(New closestColorNode())
    End Sub
    Private Sub ListSelectToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ListSelectToolStripMenuItem.Click
        AddNode(New listSelectionNode())
    End Sub

    Private Sub Value8BitToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Value8BitToolStripMenuItem.Click
        AddNode(New value8BitNode())
    End Sub

    Private Sub EffectSettingsToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles EffectSettingsToolStripMenuItem.Click
        AddNode(New effectSettingsNode())
    End Sub


    Private Sub EffectInputToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        AddNode(New effectInputNode())
    End Sub

    Private Sub SineWaveToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SineWaveToolStripMenuItem.Click
        AddNode(New sineWaveNode())
    End Sub

    Private Sub CircleToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CircleToolStripMenuItem.Click
        AddNode(New circleNode())
    End Sub

    Private Sub SquareToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SquareToolStripMenuItem.Click
        AddNode(New squareNode())
    End Sub

    Private Sub RandomToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RandomToolStripMenuItem.Click
        AddNode(New randomNode())
    End Sub

    Private Sub AudioInputToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles AudioInputToolStripMenuItem.Click
        AddNode(New audioInputNode())
    End Sub


    Private Sub RemainderToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RemainderToolStripMenuItem.Click
        AddNode(New remainderNode())
    End Sub

    Private Sub RoundToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RoundToolStripMenuItem.Click
        AddNode(New roundNode())
    End Sub

    Private Sub SetVariableToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SetVariableToolStripMenuItem.Click
        AddNode(New setVariableNode())
    End Sub

    Private Sub GetVariableToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles GetVariableToolStripMenuItem.Click
        AddNode(New getVariableNode())
    End Sub

    
#End Region


    ''' <summary>
    ''' Paired with effectNodes_Disposed: the main UI form is deactivated and live processing starts
    ''' while this editor is open.
    ''' </summary>
    Private Sub effectNodes_Shown(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Shown
        frmUI.setFormActive(False)
        EffectUpdate.Enabled = True
    End Sub


    Private Sub SelectAllToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SelectAllToolStripMenuItem.Click
        selectAllNodes()
    End Sub

    Private Sub SelectNoneToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SelectNoneToolStripMenuItem.Click
        selectNoNodes()
    End Sub

    Private Sub CopyToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CopyToolStripMenuItem.Click
        CopyNodes()
    End Sub

    Private Sub PasteToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles PasteToolStripMenuItem.Click
        PasteNodes()
    End Sub

    ''' <summary>
    ''' Checked each time the menu opens, so Paste is enabled only when the clipboard holds data in
    ''' the LFEffectNodes format.
    ''' </summary>
    Private Sub EditMenu_Opening(ByVal sender As System.Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles EditMenu.Opening
        PasteToolStripMenuItem.Enabled = Clipboard.ContainsData("LFEffectNodes")
    End Sub

    Private Sub EffectUpdate_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles EffectUpdate.Tick
        ' Until initialize has created testEffect, ticks do nothing.
        If Not IsNothing(testEffect) Then
            ' The settings panel is refreshed before the effect is processed, and the node panel
            ' is repainted last so it shows this tick's processing.
            effectSettingsPanel.UpdateEffects()
            effectSettingsPanel.invokeInvalidate()

            testEffect.processEffect()

            NodePanel.Invalidate()
        End If
    End Sub
End Class
