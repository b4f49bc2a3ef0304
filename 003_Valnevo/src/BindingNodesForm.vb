''' <summary>
''' Hosts a node-graph editor. A NodesControl fills the left split panel and a NodeSettingsPanel
''' fills the right. Each Add-menu handler builds a node over the control's Nodes collection and
''' adds it. Selection changes are forwarded to the settings panel. On closing, the user chooses
''' whether to save; on Yes the root container saves and saveFinished reports its file name. While
''' this form is open, the main window is set inactive, and it is set active again when the form is
''' disposed. Callers pass a container through initialize; the form's Load event then places and
''' configures the controls.
''' </summary>
Public Class BindingNodesForm

    ''' <summary>
    ''' Raised only on the Yes path of closing, after SaveNodes returns, with
    ''' RootNodeContainer.FileName as the argument. If SaveNodes throws, the exception leaves the
    ''' closing handler before this event is raised.
    ''' </summary>
    Public Event saveFinished(ByVal profile As String)

    Private lastPinCount As Integer = 0

    ''' <summary>
    ''' Hands the container straight to the node control. The control is created by its field
    ''' initializer when the form is constructed, so this can be called before the form is shown or
    ''' loaded.
    ''' </summary>
    Public Sub initialize(ByVal container As BindingNodeContainer)
        Me.NodesControl.initialize(container)
    End Sub

    Private Sub NodesControl_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles NodesControl.MouseUp

    End Sub

    ''' <summary>
    ''' Runs for every close request, including the title-bar close button. Yes saves and notifies,
    ''' then closes. No closes without saving. Cancel sets e.Cancel, so the form stays open and
    ''' Disposed does not run, which leaves the main window inactive.
    ''' </summary>
    Private Sub profileNodes_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        Dim result = MsgBox("Would you like to save your changes?", MsgBoxStyle.YesNoCancel)
        If result = MsgBoxResult.Yes Then
            Me.NodesControl.RootNodeContainer.SaveNodes()
            RaiseEvent saveFinished(Me.NodesControl.RootNodeContainer.FileName)
        ElseIf result = MsgBoxResult.Cancel Then
            e.Cancel = True
        End If
    End Sub

    ''' <summary>
    ''' Created here rather than by the designer, so Load must add it to SplitContainer1.Panel1.
    ''' WithEvents lets the Handles clauses below bind to its MouseUp and SelectionChanged events.
    ''' </summary>
    Private WithEvents NodesControl As New NodesControl

    ''' <summary>
    ''' Also created here and placed by Load, in SplitContainer1.Panel2.
    ''' NodesControl_SelectionChanged feeds it the current selection.
    ''' </summary>
    Private WithEvents nodeSettings As New NodeSettingsPanel

    ''' <summary>
    ''' Steps run in this order: set the main window inactive, dock both controls into their panels,
    ''' give the node control the designer's AddMenu, set its clipboard format name, then call
    ''' HomeDisplay. HomeDisplay therefore runs after the control is docked and configured.
    ''' </summary>
    Private Sub profileNodes_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        MainUIForm.setFormActive(False)
        Me.SplitContainer1.Panel1.Controls.Add(Me.NodesControl)
        Me.NodesControl.Dock = DockStyle.Fill
        Me.SplitContainer1.Panel2.Controls.Add(nodeSettings)
        nodeSettings.Dock = DockStyle.Fill
        Me.NodesControl.AddMenu = Me.AddMenu
        ' Format name that the node control is given for clipboard data. Content copied under a
        ' different name is kept separate from this one.
        Me.NodesControl.ClipboardFormat = "LFBindingNodes"
        Me.NodesControl.HomeDisplay()
    End Sub

    ''' <summary>
    ''' This handler has no Handles clause, so it responds only if it is attached elsewhere with
    ''' AddHandler.
    ''' </summary>
    Private Sub AttributesToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Me.NodesControl.AddNode(New AttributeNode(Me.NodesControl.Nodes))
    End Sub

    ''' <summary>
    ''' Each handler from here down follows one shape: construct the node with NodesControl.Nodes,
    ''' then pass it to AddNode. Adding a new node type means a menu item plus a handler like this
    ''' one.
    ''' </summary>
    Private Sub InvertToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles InvertToolStripMenuItem.Click
        Me.NodesControl.AddNode(New InvertNode(Me.NodesControl.Nodes))
    End Sub

    ''' <summary>
    ''' This handler has no Handles clause either, so clicks reach it only if it is attached with
    ''' AddHandler.
    ''' </summary>
    Private Sub FixtureToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Me.NodesControl.AddNode(New FixtureNode(Me.NodesControl.Nodes))
    End Sub

    Private Sub ValueToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ValueToolStripMenuItem.Click
        Me.NodesControl.AddNode(New ValueNode(Me.NodesControl.Nodes))
    End Sub

    Private Sub RGBToCMYToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RGBToCMYToolStripMenuItem.Click
        Me.NodesControl.AddNode(New RGBtoCMYNode(Me.NodesControl.Nodes))
    End Sub

    Private Sub CoarseFineToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CoarseFineToolStripMenuItem.Click
        Me.NodesControl.AddNode(New CoarseFineNode(Me.NodesControl.Nodes))
    End Sub

    Private Sub BitToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BitToolStripMenuItem.Click
        Me.NodesControl.AddNode(New EightBitNode(Me.NodesControl.Nodes))
    End Sub

    Private Sub IfGreaterToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles IfGreaterToolStripMenuItem.Click
        Me.NodesControl.AddNode(New IfGreaterNode(Me.NodesControl.Nodes))
    End Sub

    Private Sub AddToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles AddToolStripMenuItem.Click
        Me.NodesControl.AddNode(New AddNode(Me.NodesControl.Nodes))
    End Sub

    Private Sub SubtractToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SubtractToolStripMenuItem.Click
        Me.NodesControl.AddNode(New SubtractNode(Me.NodesControl.Nodes))
    End Sub

    Private Sub MultiplyToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MultiplyToolStripMenuItem.Click
        Me.NodesControl.AddNode(New MultiplyNode(Me.NodesControl.Nodes))
    End Sub

    Private Sub DivideToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DivideToolStripMenuItem.Click
        Me.NodesControl.AddNode(New DivideNode(Me.NodesControl.Nodes))
    End Sub

    Private Sub AbsoluteValueToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles AbsoluteValueToolStripMenuItem.Click
        Me.NodesControl.AddNode(New AbsoluteValueNode(Me.NodesControl.Nodes))
    End Sub

    Private Sub PowerToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles PowerToolStripMenuItem.Click
        Me.NodesControl.AddNode(New PowerNode(Me.NodesControl.Nodes))
    End Sub

    Private Sub CeilingToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CeilingToolStripMenuItem.Click
        Me.NodesControl.AddNode(New CeilingNode(Me.NodesControl.Nodes))
    End Sub

    Private Sub FloorToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles FloorToolStripMenuItem.Click
        Me.NodesControl.AddNode(New FloorNode(Me.NodesControl.Nodes))
    End Sub

    Private Sub SquareRootToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SquareRootToolStripMenuItem.Click
        Me.NodesControl.AddNode(New SquareRootNode(Me.NodesControl.Nodes))
    End Sub

    Private Sub IfEqualToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles IfEqualToolStripMenuItem.Click
        Me.NodesControl.AddNode(New IfEqualNode(Me.NodesControl.Nodes))
    End Sub

    Private Sub ColorToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ColorToolStripMenuItem.Click
        Me.NodesControl.AddNode(New ColorNode(Me.NodesControl.Nodes))
    End Sub

    Private Sub SeparateColorsToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SeparateColorsToolStripMenuItem.Click
        Me.NodesControl.AddNode(New SeparateColorsNode(Me.NodesControl.Nodes))
    End Sub

    Private Sub CombineColorsToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CombineColorsToolStripMenuItem.Click
        Me.NodesControl.AddNode(New CombineColorsNode(Me.NodesControl.Nodes))
    End Sub

    Private Sub ClosestColorToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ClosestColorToolStripMenuItem.Click
        Me.NodesControl.AddNode(New ClosestColorNode(Me.NodesControl.Nodes))
    End Sub

    Private Sub ListSelectToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ListSelectToolStripMenuItem.Click
        Me.NodesControl.AddNode(New ListSelectionNode(Me.NodesControl.Nodes))
    End Sub

    Private Sub Value8BitToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Value8BitToolStripMenuItem.Click
        Me.NodesControl.AddNode(New Value8BitNode(Me.NodesControl.Nodes))
    End Sub

    Private Sub RemainderToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RemainderToolStripMenuItem.Click
        Me.NodesControl.AddNode(New RemainderNode(Me.NodesControl.Nodes))
    End Sub

    Private Sub RoundToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RoundToolStripMenuItem.Click
        Me.NodesControl.AddNode(New RoundNode(Me.NodesControl.Nodes))
    End Sub

    Private Sub MidiInToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MidiInToolStripMenuItem.Click
        Me.NodesControl.AddNode(New MidiInNode(Me.NodesControl.Nodes))
    End Sub

    Private Sub MidiOutToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MidiOutToolStripMenuItem.Click
        Me.NodesControl.AddNode(New MidiOutNode(Me.NodesControl.Nodes))
    End Sub

    Private Sub DynamicMidiInToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DynamicMidiInToolStripMenuItem.Click
        Me.NodesControl.AddNode(New DynamicMidiInNode(Me.NodesControl.Nodes))
    End Sub

    Private Sub DynamicMidiOutToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DynamicMidiOutToolStripMenuItem.Click
        Me.NodesControl.AddNode(New DynamicMidiOutNode(Me.NodesControl.Nodes))
    End Sub

    Private Sub BindableControlToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BindableControlToolStripMenuItem.Click
        Me.NodesControl.AddNode(New BindableControlNode(Me.NodesControl.Nodes))
    End Sub

    Private Sub BindableArrayToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BindableArrayToolStripMenuItem.Click
        Me.NodesControl.AddNode(New BindableArrayNode(Me.NodesControl.Nodes))
    End Sub

    Private Sub MidiRangeInToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MidiRangeInToolStripMenuItem.Click
        Me.NodesControl.AddNode(New MidiRangeInNode(Me.NodesControl.Nodes))
    End Sub

    Private Sub EncoderSpeedToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles EncoderSpeedToolStripMenuItem.Click
        Me.NodesControl.AddNode(New EncoderSpeedNode(Me.NodesControl.Nodes))
    End Sub

    Private Sub KeyboardOutToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles KeyboardOutToolStripMenuItem.Click
        Me.NodesControl.AddNode(New KeyboardOutputNode(Me.NodesControl.Nodes))
    End Sub

    Private Sub SetVariableToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SetVariableToolStripMenuItem.Click
        Me.NodesControl.AddNode(New SetVariableNode(Me.NodesControl.Nodes))
    End Sub

    Private Sub GetVariableToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles GetVariableToolStripMenuItem.Click
        Me.NodesControl.AddNode(New GetVariableNode(Me.NodesControl.Nodes))
    End Sub

    Private Sub GroupToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles GroupToolStripMenuItem.Click
        Me.NodesControl.AddNode(New GroupNode(Me.NodesControl.Nodes))
    End Sub

    ''' <summary>
    ''' Redraws the graph on every timer tick, whether or not anything changed. How often that
    ''' happens depends on the timer's interval.
    ''' </summary>
    Private Sub updateTimer_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles updateTimer.Tick
        Me.NodesControl.Invalidate()
    End Sub

    ''' <summary>
    ''' InitializeComponent creates the designer-built parts that Load and the menu handlers rely
    ''' on, such as SplitContainer1, AddMenu, the menu items and updateTimer.
    ''' </summary>
    Public Sub New()
        Me.InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.

    End Sub

    ''' <summary>
    ''' Passes the control's selection list to the settings panel as-is. With an empty list, the
    ''' panel is given no nodes.
    ''' </summary>
    Private Sub NodesControl_SelectionChanged(ByVal sender As Object, ByVal e As List(Of Node)) Handles NodesControl.SelectionChanged
        nodeSettings.SetNodes(e)
    End Sub

#Region "Form Handling Code"

    ''' <summary>
    ''' Undoes the inactive state set by Load and Shown. It is tied to disposal rather than closing,
    ''' so a close cancelled in FormClosing does not reactivate the main window.
    ''' </summary>
    Private Sub BindingNodesForm_Disposed(sender As Object, e As EventArgs) Handles Me.Disposed
        MainUIForm.setFormActive(True)
    End Sub

    ''' <summary>
    ''' Shown fires after Load, so the main window is set inactive a second time. This keeps it
    ''' inactive even if something in between changed it.
    ''' </summary>
    Private Sub BindingNodesForm_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        MainUIForm.setFormActive(False)
    End Sub

#End Region

End Class
