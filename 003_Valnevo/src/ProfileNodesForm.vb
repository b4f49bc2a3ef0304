''' <summary>
''' Lets the user edit a profile as a graph of nodes while watching its effect live on a single
''' preview group. initialize must run before the form loads, because Load adds testGroup to lst.
''' initialize loads the profile's nodes into NodesControl and gives testGroup a Profile built on
''' that same root container. The colour, position, intensity and secondary-attribute panels write
''' their values into testGroup, and a timer pushes testGroup's output and repaints the graph. When
''' the number of connected input pins changes after a mouse-up, the preview profile is rebuilt, and
''' closing the form can save the graph.
''' </summary>
Public Class ProfileNodesForm
    ''' <summary>
    ''' Raised only when the user chooses Yes on closing, after the nodes are saved; the argument is
    ''' the node file name.
    ''' </summary>
    Public Event saveFinished(profile As String)
    Private showManager As ShowData
    ''' <summary>
    ''' The preview group, named "Test Group" and created in initialize. Every panel edit, profile
    ''' rebuild and timer output goes through this one group.
    ''' </summary>
    Private testGroup As Group

    ''' <summary>
    ''' Order matters here: NodesControl.initialize must receive the loaded container before
    ''' RootNodeContainer is read back and cast for the Profile.
    ''' </summary>
    Public Sub initialize(profile As String, sm As ShowData)
        showManager = sm
        testGroup = New Group("Test Group", showManager.Effects)

        Dim inputNodeContainer As New ProfileNodeContainer

        inputNodeContainer.loadNodes(profile)

        NodesControl.initialize(inputNodeContainer)

        ' The cast assumes NodesControl's root is the ProfileNodeContainer passed in above. The
        ' profile is then built over the same container the user edits in the graph.
        Dim tempProfile As New Profile(showManager.outputData, DirectCast(NodesControl.RootNodeContainer, ProfileNodeContainer))

        testGroup.setProfile(tempProfile)
    End Sub

    ''' <summary>
    ''' Starts at 0, so the first mouse-up with any connected input pin rebuilds the profile. A
    ''' graph with no connected pins causes no rebuild until the count changes.
    ''' </summary>
    Private lastPinCount As Integer = 0

    ''' <summary>
    ''' Graph edits are detected only through a change in the number of connected pins on the input
    ''' node. Moving a connection without changing the count does not rebuild the preview profile.
    ''' </summary>
    Private Sub NodesControl_MouseUp(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles NodesControl.MouseUp
        Dim root = DirectCast(NodesControl.RootNodeContainer, Valnevo.ProfileNodeContainer)

        If Not root.inputNode Is Nothing Then
            Dim pins As New List(Of NodePin)

            root.inputNode.getPins(pins)

            Dim pinCount As Integer = 0

            ' Only the total matters, so the direction of the loop has no effect on the result.
            For i = pins.Count - 1 To 0 Step -1
                If pins(i).IsConnected Then
                    pinCount += 1
                End If
            Next

            ' The condition is simply "count differs". For example, if lastPinCount is 2, a new
            ' count of 1 or 3 triggers a rebuild, and 2 does not.
            If pinCount < lastPinCount OrElse pinCount > lastPinCount Then
                Dim tempProfile As New Profile(showManager.outputData, root)

                Dim tempAttributes As effectAttributes

                ' Captured from the old profile before setProfile replaces it, so the values can
                ' be re-applied to the new one below.
                tempAttributes = testGroup.getProfile.Attributes

                testGroup.setProfile(tempProfile)

                ' Replays each saved attribute type and value into testGroup, so the preview keeps
                ' the settings the user made before the graph changed.
                For i = 0 To tempAttributes.getAttributeCount() - 1
                    Dim s = tempAttributes.getAttributeByIndex(i)

                    testGroup.setSingleAttribute(s.type, s.value, True, False)
                Next

                ' Tells the secondary-attribute panel to re-read the groups in lst now that
                ' testGroup's profile has been replaced.
                secAttr.selectionChanged(lst)

                ' Updated only after a rebuild, so the next comparison is against the count the
                ' current profile was built from.
                lastPinCount = pinCount
            End If
        End If
    End Sub


    ''' <summary>
    ''' Runs on every close. Yes saves the root container and then raises saveFinished. No closes
    ''' without saving. Cancel sets e.Cancel so the form stays open.
    ''' </summary>
    Private Sub profileNodes_FormClosing(sender As Object, e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        Select Case MsgBox("Would you like to save your changes?", MsgBoxStyle.YesNoCancel)
            Case MsgBoxResult.Yes
                NodesControl.RootNodeContainer.SaveNodes()
                RaiseEvent saveFinished(NodesControl.Nodes.FileName)
            Case MsgBoxResult.No
                'Do nothing
            Case MsgBoxResult.Cancel
                e.Cancel = True
        End Select

    End Sub

    ''' <summary>
    ''' Field initializers run when the form is constructed, before initialize, so each panel below
    ''' receives this list while it is still empty. testGroup is added to it in Load.
    ''' </summary>
    Private WithEvents lst As New List(Of Group)
    Private WithEvents secAttr As SecondaryAttributesPanel = New SecondaryAttributesPanel(lst)
    Private WithEvents clrPick As ColorPickerPanel = New ColorPickerPanel(lst)
    Private WithEvents positioner As PositionerPanel = New PositionerPanel(lst)
    Private WithEvents intensity As IntensityPanel = New IntensityPanel(lst)
    Private WithEvents NodesControl As New NodesControl
    Private WithEvents nodeSettings As New NodeSettingsPanel

    Private Sub profileNodes_Load(sender As Object, e As System.EventArgs) Handles Me.Load
        ' Requires initialize to have run first; otherwise testGroup is still Nothing at this
        ' point.
        lst.Add(testGroup)

        SplitContainer1.Panel1.Controls.Add(NodesControl)
        NodesControl.Dock = DockStyle.Fill

        SplitContainer2.Panel1.Controls.Add(secAttr)
        secAttr.Dock = DockStyle.Fill

        SplitContainer4.Panel1.Controls.Add(clrPick)
        clrPick.Dock = DockStyle.Fill
        clrPick.SetColor(65535, 65535, 65535)
        SplitContainer4.Panel2.Controls.Add(positioner)
        positioner.Dock = DockStyle.Fill

        SplitContainer3.Panel2.Controls.Add(intensity)
        intensity.Dock = DockStyle.Fill

        SplitContainer5.Panel1.Controls.Add(nodeSettings)
        nodeSettings.Dock = DockStyle.Fill

        ' Hands the form's menu to NodesControl. The clipboard format string tags nodes copied
        ' from this editor.
        NodesControl.AddMenu = AddMenu
        NodesControl.ClipboardFormat = "LFProfileNodes"
        NodesControl.HomeDisplay()
    End Sub

    ''' <summary>
    ''' Passes whichever nodes are selected in the graph to the settings panel for editing.
    ''' </summary>
    Private Sub NodesControl_SelectionChanged(sender As Object, e As List(Of Node)) Handles NodesControl.SelectionChanged
        nodeSettings.SetNodes(e)
    End Sub

    Private Sub AttributesToolStripMenuItem_Click(sender As System.Object, e As System.EventArgs)
        NodesControl.AddNode(New AttributeNode(NodesControl.Nodes))
    End Sub

    ''' <summary>
    ''' Every add-node handler follows the same pattern: construct the node against
    ''' NodesControl.Nodes, then insert it with AddNode.
    ''' </summary>
    Private Sub InvertToolStripMenuItem_Click(sender As System.Object, e As System.EventArgs) Handles InvertToolStripMenuItem.Click
        NodesControl.AddNode(New InvertNode(NodesControl.Nodes))
    End Sub

    Private Sub FixtureToolStripMenuItem_Click(sender As System.Object, e As System.EventArgs)
        NodesControl.AddNode(New FixtureNode(NodesControl.Nodes))
    End Sub

    Private Sub ValueToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ValueToolStripMenuItem.Click
        NodesControl.AddNode(New ValueNode(NodesControl.Nodes))
    End Sub


    Private Sub RGBToCMYToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles RGBToCMYToolStripMenuItem.Click
        NodesControl.AddNode(New RGBtoCMYNode(NodesControl.Nodes))
    End Sub

    Private Sub CoarseFineToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles CoarseFineToolStripMenuItem.Click
        NodesControl.AddNode(New CoarseFineNode(NodesControl.Nodes))
    End Sub

    Private Sub BitToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles BitToolStripMenuItem.Click
        NodesControl.AddNode(New EightBitNode(NodesControl.Nodes))
    End Sub

    Private Sub IfGreaterToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles IfGreaterToolStripMenuItem.Click
        NodesControl.AddNode(New IfGreaterNode(NodesControl.Nodes))
    End Sub

    Private Sub AddToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles AddToolStripMenuItem.Click
        NodesControl.AddNode(New AddNode(NodesControl.Nodes))
    End Sub

    Private Sub SubtractToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles SubtractToolStripMenuItem.Click
        NodesControl.AddNode(New SubtractNode(NodesControl.Nodes))
    End Sub

    Private Sub MultiplyToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles MultiplyToolStripMenuItem.Click
        NodesControl.AddNode(New MultiplyNode(NodesControl.Nodes))
    End Sub

    Private Sub DivideToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles DivideToolStripMenuItem.Click
        NodesControl.AddNode(New DivideNode(NodesControl.Nodes))
    End Sub

    Private Sub AbsoluteValueToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles AbsoluteValueToolStripMenuItem.Click
        NodesControl.AddNode(New AbsoluteValueNode(NodesControl.Nodes))
    End Sub

    Private Sub PowerToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles PowerToolStripMenuItem.Click
        NodesControl.AddNode(New PowerNode(NodesControl.Nodes))

    End Sub

    Private Sub CeilingToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles CeilingToolStripMenuItem.Click
        NodesControl.AddNode(New CeilingNode(NodesControl.Nodes))
    End Sub

    Private Sub FloorToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles FloorToolStripMenuItem.Click
        NodesControl.AddNode(New FloorNode(NodesControl.Nodes))
    End Sub

    Private Sub SquareRootToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles SquareRootToolStripMenuItem.Click
        NodesControl.AddNode(New SquareRootNode(NodesControl.Nodes))
    End Sub

    Private Sub IfEqualToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles IfEqualToolStripMenuItem.Click
        NodesControl.AddNode(New IfEqualNode(NodesControl.Nodes))
    End Sub

    Private Sub ColorToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ColorToolStripMenuItem.Click
        NodesControl.AddNode(New ColorNode(NodesControl.Nodes))
    End Sub

    Private Sub SeparateColorsToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles SeparateColorsToolStripMenuItem.Click
        NodesControl.AddNode(New SeparateColorsNode(NodesControl.Nodes))
    End Sub

    Private Sub CombineColorsToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles CombineColorsToolStripMenuItem.Click
        NodesControl.AddNode(New CombineColorsNode(NodesControl.Nodes))
    End Sub

    Private Sub ClosestColorToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ClosestColorToolStripMenuItem.Click
        NodesControl.AddNode(New ClosestColorNode(NodesControl.Nodes))
    End Sub

    Private Sub ListSelectToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ListSelectToolStripMenuItem.Click
        NodesControl.AddNode(New ListSelectionNode(NodesControl.Nodes))
    End Sub

    Private Sub Value8BitToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles Value8BitToolStripMenuItem.Click
        NodesControl.AddNode(New Value8BitNode(NodesControl.Nodes))
    End Sub

    Private Sub RemainderToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles RemainderToolStripMenuItem.Click
        NodesControl.AddNode(New RemainderNode(NodesControl.Nodes))
    End Sub

    Private Sub RoundToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles RoundToolStripMenuItem.Click
        NodesControl.AddNode(New RoundNode(NodesControl.Nodes))
    End Sub

    Private Sub FixtureDefaultsToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles FixtureDefaultsToolStripMenuItem.Click
        NodesControl.AddNode(New DefaultsNode(NodesControl.Nodes))
    End Sub

    Private Sub SetVariableToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles SetVariableToolStripMenuItem.Click
        NodesControl.AddNode(New SetVariableNode(NodesControl.Nodes))
    End Sub

    Private Sub GetVariableToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles GetVariableToolStripMenuItem.Click
        NodesControl.AddNode(New GetVariableNode(NodesControl.Nodes))
    End Sub

    Private Sub GroupToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles GroupToolStripMenuItem.Click
        NodesControl.AddNode(New GroupNode(NodesControl.Nodes))
    End Sub

    ''' <summary>
    ''' Uses the overload that takes a whole Color instead of an attribute index and value.
    ''' </summary>
    Private Sub clrPick_colorChanged(c As Color) Handles clrPick.colorChanged
        testGroup.setSingleAttribute(c, True, False)
    End Sub

    Private Sub intensity_intensityChanged(value As Integer, override As Boolean) Handles intensity.intensityChanged
        ' The attribute index is looked up by name on every change rather than cached.
        testGroup.setSingleAttribute(AttributeRegistry.getIndex("Intensity"), value, True, False)
    End Sub

    Private Sub positioner_positionChanged(x As Integer, y As Integer, affectedAxis As PositionerPanel.axis) Handles positioner.positionChanged
        ' Both Pan and Tilt are written on every position change, whichever axis moved.
        testGroup.setSingleAttribute(AttributeRegistry.getIndex("Pan"), x, True, False)
        testGroup.setSingleAttribute(AttributeRegistry.getIndex("Tilt"), y, True, False)
    End Sub

    ''' <summary>
    ''' The panel supplies the attribute type directly, so it is passed through unchanged.
    ''' </summary>
    Private Sub secAttr_secondaryAttributeChanged(AttrType As Integer, value As Integer) Handles secAttr.secondaryAttributeChanged
        testGroup.setSingleAttribute(AttrType, value, True, False)
    End Sub

    ''' <summary>
    ''' On each tick, preOutput is called before outputDMX. The graph is then invalidated so it
    ''' repaints with the current state.
    ''' </summary>
    Private Sub updateTimer_Tick(sender As System.Object, e As System.EventArgs) Handles updateTimer.Tick
        testGroup.preOutput()

        testGroup.outputDMX()

        NodesControl.Invalidate()
    End Sub

End Class
