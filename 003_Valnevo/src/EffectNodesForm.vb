''' <summary>
''' Edits a node-graph effect and runs it live while it is edited. initialize loads the effect file
''' into a node container shown in nodesControl, builds a NodeEffect on that control's root
''' container, registers it in an effectContainer and shows its settings beside the graph. A timer,
''' started when the form is shown and stopped on dispose, refreshes the settings panel, processes
''' the effect and repaints the graph. Releasing the mouse over the graph rebuilds the effect's
''' interface, keeping values of controls whose names still match. Menu handlers add nodes, and
''' closing offers a save that raises saveFinished. Call initialize before the user can interact,
''' because the MouseUp handler uses testEffect without checking it.
''' </summary>
Public Class EffectNodesForm
    ''' <summary>
    ''' Raised only after the user picks Yes on closing and the nodes have been saved, carrying the
    ''' path passed to initialize.
    ''' </summary>
    Public Event saveFinished(effect As String)

    Dim showManager As ShowData
    Dim testEffect As NodeEffect
    ''' <summary>
    ''' Holds the container for the one NodeEffect built in initialize. Every event handler here has
    ''' a parameter also named e, which hides this field inside those handlers.
    ''' </summary>
    Dim e As effectContainer
    ''' <summary>
    ''' The path to the current effect file.
    ''' </summary>
    ''' <remarks></remarks>
    Dim effectPath As String

    Dim effectSettingsPanel As EffectSettingsPanel
    Private WithEvents nodeSettings As New NodeSettingsPanel
    Private WithEvents nodesControl As New NodesControl
    Dim moveButtons As New List(Of imageButton)
    ''' <summary>
    ''' Evaluated once, when the form object is created and before InitializeComponent runs in New,
    ''' so it uses the width the form has at that moment and does not follow later resizes.
    ''' </summary>
    Dim movebarPos As New Point(Me.Width - 15, 15)
    ''' <summary>
    ''' A 54 by 54 square whose left edge is 108 pixels left of movebarPos.X. For example, a width
    ''' of 300 gives movebarPos (285, 15) and a square at X 177, Y 15.
    ''' </summary>
    Dim moveBar As New Rectangle(movebarPos.X - 108, movebarPos.Y, 54, 54)
    Private Structure imageButton
        Public bounds As Rectangle
        Public name As String
    End Structure
    Dim bZoom As Boolean = False
    Dim dragStart As New PointF(0, 0)


    ''' <summary>
    ''' Expects the path of an effect file and the show it belongs to. The order matters: nodes are
    ''' loaded and handed to nodesControl before the NodeEffect reads
    ''' nodesControl.RootNodeContainer, and the effect is added to e before the settings panel is
    ''' built from e.
    ''' </summary>
    Public Sub initialize(ByVal effect As String, ByVal sm As ShowData)
        showManager = sm
        effectPath = effect
        ' Two lists of fresh GUIDs, ten and one, are generated on every call and passed only to
        ' the NodeEffect constructor below.
        Dim tempList As New List(Of System.Guid)
        For i As Integer = 0 To 9
            tempList.Add(System.Guid.NewGuid)
        Next
        Dim tempList2 As New List(Of System.Guid)
        tempList2.Add(System.Guid.NewGuid)


        ' Reads the nodes from the effect path into a container bound to the show. nodesControl is
        ' initialized with it, so the graph the user edits and the effect that runs share the same
        ' nodes.
        Dim ec As New EffectNodeContainer(sm)
        ec.loadNodes(effect)
        SplitContainer1.Panel1.Controls.Add(nodesControl)
        nodesControl.Dock = DockStyle.Fill
        ' The control gets the form's AddMenu, whose items are handled by the node-adding handlers
        ' further down.
        nodesControl.AddMenu = AddMenu

        nodesControl.initialize(ec)
        e = New effectContainer(showManager)

        ' The effect's name is the file name without its extension, for example
        ' "effects\Pulse.xml" gives "Pulse". It uses the show's audio input and a new Id, which
        ' later identifies it to the settings panel.
        testEffect = New NodeEffect(tempList, tempList2, effect, nodesControl.RootNodeContainer, IO.Path.GetFileNameWithoutExtension(effect), sm.AudioIn, sm, Guid.NewGuid)
        testEffect.enabled = True
        e.addEffect(testEffect)

        ' Created after addEffect, so the panel built from e already contains the test effect.
        ' ShowAllEffects is then switched on.
        effectSettingsPanel = New EffectSettingsPanel(showManager, e)
        SplitContainer2.Panel2.Controls.Add(effectSettingsPanel)
        effectSettingsPanel.Dock = DockStyle.Fill
        effectSettingsPanel.ShowAllEffects = True
        SplitContainer2.Panel1.Controls.Add(nodeSettings)
        nodeSettings.Dock = DockStyle.Fill

        ' Names the clipboard format used when node data is copied or pasted in this editor.
        nodesControl.ClipboardFormat = "LFEffectNodes"
    End Sub

    ''' <summary>
    ''' Undoes what the Shown handler did: it reactivates the main form and stops the update timer.
    ''' </summary>
    Private Sub effectNodes_Disposed(sender As Object, e As EventArgs) Handles Me.Disposed
        MainUIForm.setFormActive(True)
        EffectUpdate.Enabled = False
    End Sub
    ''' <summary>
    ''' Yes saves through the root container, raises saveFinished and lets the form close. No closes
    ''' without saving. Cancel sets Cancel on the event arguments, not on the field e, and keeps the
    ''' form open.
    ''' </summary>
    Private Sub effectNodes_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        Dim response As MsgBoxResult = MsgBox("Would you like to save your changes?", MsgBoxStyle.YesNoCancel)
        If response = MsgBoxResult.Yes Then

            nodesControl.RootNodeContainer.SaveNodes()
            RaiseEvent saveFinished(effectPath)
            Return
        ElseIf response = MsgBoxResult.Cancel Then
            e.Cancel = True
        End If
    End Sub


    ''' <summary>
    ''' Snapshots the current interface controls before loadEffectNodeInterface replaces them. It
    ''' then copies each old value into every new control with the same name. For example, old
    ''' Speed=5 and Color=red with new controls Speed and Size give Speed 5 and Size its default,
    ''' and Color is dropped. If old names repeat, the last one wins.
    ''' </summary>
    Private Sub NodesControl_MouseUp(sender As Object, e As MouseEventArgs) Handles nodesControl.MouseUp
        Dim lst As New List(Of EffectUI.uiElement)
        For i As Integer = 0 To testEffect.EffectInterface.controls.Count - 1
            lst.Add(testEffect.EffectInterface.controls(i))
        Next
        testEffect.loadEffectNodeInterface()
        For i As Integer = 0 To lst.Count - 1
            For n As Integer = 0 To testEffect.EffectInterface.controls.Count - 1
                If testEffect.EffectInterface.controls(n).Name = lst(i).Name Then
                    Dim newelem As EffectUI.uiElement = testEffect.EffectInterface.controls(n)
                    newelem.Value = lst(i).Value
                    ' The edited element is written back by index, so the change lands in the list
                    ' even if the element type is a value type.
                    testEffect.EffectInterface.controls(n) = newelem
                End If
            Next
        Next

        ' Rebuilds the settings panel for this effect's Id, so it shows the refreshed controls and
        ' their carried-over values.
        effectSettingsPanel.forceLoadInterface(testEffect.Id)

    End Sub

    ''' <summary>
    ''' Each menu handler from here on creates one node, passing the control's current node list to
    ''' its constructor, and adds it to the graph through AddNode.
    ''' </summary>
    Private Sub InvertToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles InvertToolStripMenuItem.Click
        nodesControl.AddNode(New InvertNode(nodesControl.Nodes))

    End Sub

    Private Sub FixtureToolStripMenuItem_Click(sender As Object, e As EventArgs)
        nodesControl.AddNode(New EffectOutputNode(nodesControl.Nodes))

    End Sub

    Private Sub ValueToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ValueToolStripMenuItem.Click
        nodesControl.AddNode(New ValueNode(nodesControl.Nodes))

    End Sub

    Private Sub RGBToCMYToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles RGBToCMYToolStripMenuItem.Click
        nodesControl.AddNode(New RGBtoCMYNode(nodesControl.Nodes))

    End Sub

    Private Sub CoarseFineToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles CoarseFineToolStripMenuItem.Click
        nodesControl.AddNode(New CoarseFineNode(nodesControl.Nodes))

    End Sub

    Private Sub BitToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles BitToolStripMenuItem.Click
        nodesControl.AddNode(New EightBitNode(nodesControl.Nodes))
    End Sub


    Private Sub IfGreaterToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles IfGreaterToolStripMenuItem.Click
        nodesControl.AddNode(New IfGreaterNode(nodesControl.Nodes))

    End Sub

    Private Sub AbsoluteValueToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles AbsoluteValueToolStripMenuItem.Click
        nodesControl.AddNode(New AbsoluteValueNode(nodesControl.Nodes))

    End Sub

    Private Sub AddToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles AddToolStripMenuItem.Click
        nodesControl.AddNode(New AddNode(nodesControl.Nodes))

    End Sub

    Private Sub SubtractToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles SubtractToolStripMenuItem.Click
        nodesControl.AddNode(New SubtractNode(nodesControl.Nodes))

    End Sub

    Private Sub MultiplyToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles MultiplyToolStripMenuItem.Click
        nodesControl.AddNode(New MultiplyNode(nodesControl.Nodes))
    End Sub

    Private Sub DivideToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles DivideToolStripMenuItem.Click
        nodesControl.AddNode(New DivideNode(nodesControl.Nodes))
    End Sub

    Private Sub PowerToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles PowerToolStripMenuItem.Click
        nodesControl.AddNode(New PowerNode(nodesControl.Nodes))
    End Sub

    Private Sub CeilingToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles CeilingToolStripMenuItem.Click
        nodesControl.AddNode(New CeilingNode(nodesControl.Nodes))
    End Sub

    Private Sub FloorToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles FloorToolStripMenuItem.Click
        nodesControl.AddNode(New FloorNode(nodesControl.Nodes))
    End Sub

    Private Sub SquareRootToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles SquareRootToolStripMenuItem.Click
        nodesControl.AddNode(New SquareRootNode(nodesControl.Nodes))
    End Sub
    Private Sub IfEqualToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles IfEqualToolStripMenuItem.Click
        nodesControl.AddNode(New IfEqualNode(nodesControl.Nodes))
    End Sub

    Private Sub ColorToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ColorToolStripMenuItem.Click
        nodesControl.AddNode(New ColorNode(nodesControl.Nodes))

    End Sub

    Private Sub SeparateColorsToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles SeparateColorsToolStripMenuItem.Click
        nodesControl.AddNode(New SeparateColorsNode(nodesControl.Nodes))

    End Sub

    Private Sub CombineColorsToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles CombineColorsToolStripMenuItem.Click
        nodesControl.AddNode(New CombineColorsNode(nodesControl.Nodes))

    End Sub

    Private Sub ClosestColorToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ClosestColorToolStripMenuItem.Click
        nodesControl.AddNode(New ClosestColorNode(nodesControl.Nodes))

    End Sub

    Private Sub ListSelectToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ListSelectToolStripMenuItem.Click
        nodesControl.AddNode(New ListSelectionNode(nodesControl.Nodes))
    End Sub


    Private Sub Value8BitToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles Value8BitToolStripMenuItem.Click
        nodesControl.AddNode(New Value8BitNode(nodesControl.Nodes))
    End Sub

    Private Sub EffectSettingsToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles EffectSettingsToolStripMenuItem.Click
        nodesControl.AddNode(New EffectSettingsNode(nodesControl.Nodes))
    End Sub

    Private Sub EffectInputToolStripMenuItem_Click(sender As Object, e As EventArgs)
        nodesControl.AddNode(New EffectInputNode(nodesControl.Nodes))
    End Sub

    Private Sub SineWaveToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles SineWaveToolStripMenuItem.Click
        nodesControl.AddNode(New SineWaveNode(nodesControl.Nodes))
    End Sub

    Private Sub CircleToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles CircleToolStripMenuItem.Click
        nodesControl.AddNode(New CircleNode(nodesControl.Nodes))
    End Sub

    Private Sub SquareToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles SquareToolStripMenuItem.Click
        nodesControl.AddNode(New SquareNode(nodesControl.Nodes))
    End Sub

    Private Sub RandomToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles RandomToolStripMenuItem.Click
        nodesControl.AddNode(New RandomNode(nodesControl.Nodes))
    End Sub

    Private Sub AudioInputToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles AudioInputToolStripMenuItem.Click
        nodesControl.AddNode(New AudioInputNode(nodesControl.Nodes))
    End Sub

    Private Sub RemainderToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles RemainderToolStripMenuItem.Click
        nodesControl.AddNode(New RemainderNode(nodesControl.Nodes))
    End Sub

    Private Sub RoundToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles RoundToolStripMenuItem.Click
        nodesControl.AddNode(New RoundNode(nodesControl.Nodes))
    End Sub

    Private Sub SetVariableToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles SetVariableToolStripMenuItem.Click
        nodesControl.AddNode(New SetVariableNode(nodesControl.Nodes))
    End Sub

    Private Sub GetVariableToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles GetVariableToolStripMenuItem.Click
        nodesControl.AddNode(New GetVariableNode(nodesControl.Nodes))
    End Sub

    Private Sub GroupToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles GroupToolStripMenuItem.Click
        nodesControl.AddNode(New GroupNode(nodesControl.Nodes))
    End Sub

#Region "FormEnding"

    ''' <summary>
    ''' Disables the main form while this editor is open and starts the timer that drives live
    ''' processing.
    ''' </summary>
    Private Sub effectNodes_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        MainUIForm.setFormActive(False)
        EffectUpdate.Enabled = True
    End Sub

#End Region

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

    End Sub

    ''' <summary>
    ''' Does nothing until initialize has set testEffect. Each tick the panel's effects are updated
    ''' and redrawn first, then the effect is processed and the graph repainted, so the graph shows
    ''' the result of this tick.
    ''' </summary>
    Private Sub EffectUpdate_Tick(sender As Object, e As EventArgs) Handles EffectUpdate.Tick
        If Not IsNothing(testEffect) Then
            effectSettingsPanel.UpdateEffects()
            effectSettingsPanel.invokeInvalidate()
            testEffect.processEffect()
            nodesControl.Invalidate()
        End If
    End Sub

    ''' <summary>
    ''' Passes the graph's selected nodes to the node settings panel.
    ''' </summary>
    Private Sub nodesControl_SelectionChanged(sender As Object, e As List(Of Node)) Handles nodesControl.SelectionChanged
        nodeSettings.SetNodes(e)
    End Sub
End Class
