''' <summary>
''' Hosts three interchangeable color editors (wheel, faders and swatches) next to a column of three
''' toggle buttons, shows one editor at a time, and re-raises each editor's color change as its own
''' colorChanged event. SetColor pushes one color, on a 0-65535 scale per channel, into all three
''' editors so they stay in step. Switching editors copies the visible editor's color into all of
''' them, updates the toggles and visibility, and saves the choice. Painting enables the editors'
''' hold controls when a selected group tracks its red attribute, and getState/setState persist the
''' shown editor as an integer.
''' </summary>
Public Class ColorPickerPanel
    Inherits Container
    ' Events ---------------------------------------------------------------------------------------------------------
    Public Event colorChanged(ByVal c As Color)                        ' color has changed
    ''' <summary>
    ''' Raised once for each of the red, green and blue attribute indexes from AttributeRegistry
    ''' when R is pressed with at least one group selected.
    ''' </summary>
    Public Event releaseAttribute(ByVal attr As Integer)
    ' Declarations ---------------------------------------------------------------------------------------------------
    Private selectedGroups As List(Of Group)
    ''' <summary>
    ''' When True, Paint still draws the background and child controls but skips the base
    ''' container's paint step.
    ''' </summary>
    Private _disableControls As Boolean = False
    Public Property disableControls() As Boolean
        Get
            Return Me._disableControls
        End Get
        Set(ByVal value As Boolean)
            Me._disableControls = value
        End Set
    End Property
    Private bindingPath As New BindingPath("Color Picker Panel")       ' used for data binding
    ''' <summary>
    ''' Each child's binding path is this panel's path with the child's name appended.
    ''' </summary>
    WithEvents colorWheelToggle As New ToggleControl(Me, bindingPath.Append("Color Wheel Selection"))     ' buttons to select color panel
    WithEvents colorFadersToggle As New ToggleControl(Me, bindingPath.Append("Color Faders Selection"))
    WithEvents colorSwatchesToggle As New ToggleControl(Me, bindingPath.Append("Color Swatches Selection"))
    WithEvents colorWheel As New ColorWheelControl(Me, bindingPath.Append("Color Wheel"))         ' color panels
    WithEvents colorFaders As New ColorFadersControl(Me, bindingPath.Append("Color Faders"))
    WithEvents colorSwatches As New ColorSwatchesControl(Me, bindingPath.Append("Color Swatches"))
    Private buttonSize As New Size(20, 20)                             ' width and height of buttons
    Private buttonMargin As Integer = 4                                ' space between button edges
    ''' <summary>
    ''' Starts as ColorWheel (0), is changed only by switchColorPanels, and is what getState saves.
    ''' </summary>
    Private selectedPanel As colorPanelTypes                           ' the color panel to display
    ''' <summary>
    ''' These numbers are what getState writes and setState reads back, so renumbering them changes
    ''' which editor a saved state restores.
    ''' </summary>
    Private Enum colorPanelTypes                                       ' color panels available
        ColorWheel = 0
        ColorFaders = 1
        ColorSwatches = 2
    End Enum

    ' Methods --------------------------------------------------------------------------------------------------------
    ''' <summary>
    ''' Create new color picker
    ''' </summary>
    Public Sub New(ByVal selected As List(Of Group))
        Me.initialize(selected)
    End Sub
    Public Sub New()
        Me.initialize(New List(Of Group))
    End Sub
    ''' <summary>
    ''' Child controls are registered in uiControls, and the wheel toggle starts on to match
    ''' selectedPanel's default. Layout is not computed here but on each Resize.
    ''' </summary>
    Private Sub initialize(ByVal selected As List(Of Group))
        InitializeComponent()
        uiControls.Add(Me.colorWheel)
        uiControls.Add(Me.colorFaders)
        uiControls.Add(Me.colorSwatches)
        uiControls.Add(Me.colorWheelToggle)
        uiControls.Add(Me.colorFadersToggle)
        uiControls.Add(Me.colorSwatchesToggle)
        Me.colorWheelToggle.tooltip = "Color Wheel Selector."
        Me.colorFadersToggle.tooltip = "Color Fader Selector."
        Me.colorSwatchesToggle.tooltip = "Color Swatches Selector."
        Me.colorWheelToggle.buttonDownResource = "colorWheel_On.png"
        Me.colorWheelToggle.buttonUpResource = "colorWheel_Off.png"
        Me.colorFadersToggle.buttonDownResource = "colorFaders_On.png"
        Me.colorFadersToggle.buttonUpResource = "colorFaders_Off.png"
        Me.colorSwatchesToggle.buttonDownResource = "colorSwatches_On.png"
        Me.colorSwatchesToggle.buttonUpResource = "colorSwatches_Off.png"
        Me.colorWheelToggle.Value = True
        Me.ContainerType = PanelTypes.ColorPicker
        Me.ignoreAutoRedraw = True                                     ' the picker will be updated manually
        selectedGroups = selected
    End Sub
    ''' <summary>
    ''' Set color in all pickers
    ''' </summary>
    ''' <param name="r">red (0-65535)</param>
    ''' <param name="g">green (0-65535)</param>
    ''' <param name="b">blue (0-65535)</param>
    Public Sub SetColor(ByVal r As Integer, ByVal g As Integer, ByVal b As Integer)
        ' The same 16-bit values go to every editor, including hidden ones, so whichever editor is
        ' shown next already shows the current color.
        Me.colorWheel.SetColor(r, g, b)
        Me.colorFaders.SetColor(r, g, b)
        Me.colorSwatches.SetColor(r, g, b)
    End Sub
    Private Sub colorPicker_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyUp
        ' Home resets to white and raises colorChanged, but does not mark the key as handled,
        ' unlike R.
        If e.KeyCode = Keys.Home Then
            Me.SetColor(65535, 65535, 65535)                           ' White
            RaiseEvent colorChanged(Color.White)
            Me.Invalidate()
        ElseIf e.KeyCode = Keys.R Then
            ' With groups selected, the three color attributes are released and the editors reset
            ' to white without raising colorChanged. The key is marked handled even when nothing
            ' is selected.
            If Me.selectedGroups.Count > 0 Then
                RaiseEvent releaseAttribute(AttributeRegistry.getIndex("Color Red"))
                RaiseEvent releaseAttribute(AttributeRegistry.getIndex("Color Green"))
                RaiseEvent releaseAttribute(AttributeRegistry.getIndex("Color Blue"))
                Me.SetColor(65535, 65535, 65535)
            End If
            e.Handled = True
        End If
    End Sub
    Private Sub colorWheel_ColorChanged(ByVal c As Color) Handles colorWheel.ColorChanged
        RaiseEvent colorChanged(c)                                      ' pass on event
    End Sub
    Private Sub colorFaders_ColorChanged(ByVal c As Color) Handles colorFaders.ColorChanged
        RaiseEvent colorChanged(c)                                      ' pass on event
    End Sub
    Private Sub colorSwatches_ColorChanged(ByVal c As Color) Handles colorSwatches.ColorChanged
        RaiseEvent colorChanged(c)                                      ' pass on event
    End Sub
    ''' <summary>
    ''' Update layout based on selected values
    ''' </summary>
    Private Sub updateLayout()
        ' Example: the column height is 20*3 + 4*2*2 = 76. With a panel height of 200 it starts at
        ' y = 62, the toggles sit at y 62, 90 and 118, and the editor area starts at x = 4+20+4 =
        ' 28 and fills the remaining width and full height.
        Dim numButtons As Integer = 3
        Dim buttonsHeight As Integer = (buttonSize.Height * numButtons) + (Me.buttonMargin * 2 * (numButtons - 1))
        ' CInt rounds the half-pixel of an odd height difference to the nearest even value. A
        ' panel shorter than 76 gives a negative y.
        Dim panel As New Rectangle(Me.buttonMargin, CInt((Me.Bounds.Height - buttonsHeight) / 2), Me.buttonSize.Width, buttonsHeight)
        Me.colorWheelToggle.Bounds = New Rectangle(panel.Location, Me.buttonSize)
        Me.colorFadersToggle.Bounds = New Rectangle(New Point(panel.X, colorWheelToggle.Bounds.Bottom + (Me.buttonMargin * 2)), Me.buttonSize)
        Me.colorSwatchesToggle.Bounds = New Rectangle(New Point(panel.X, colorFadersToggle.Bounds.Bottom + (Me.buttonMargin * 2)), Me.buttonSize)
        Dim picker As New Rectangle(panel.Right + buttonMargin, 0, Me.Width - (panel.Right + buttonMargin), Me.Height)
        ' All three editors share one rectangle; only their Visible flags decide which one is
        ' seen.
        Me.colorWheel.Bounds = picker
        Me.colorFaders.Bounds = picker
        Me.colorSwatches.Bounds = picker
    End Sub
    ''' <summary>
    ''' Draw the color picker panel
    ''' </summary>
    Private Overloads Sub container_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles Me.Paint
        Try
            ' Any error in this block is logged and swallowed, and the base paint below still
            ' runs.
            e.Graphics.Clear(uiElements.PanelMid.Color)
            Dim enableHold As Boolean = False
            ' Hold is enabled as soon as one selected group has its Color Red override attribute
            ' tracked; green and blue are not checked.
            If Not IsNothing(Me.selectedGroups) Then
                For index As Integer = 0 To Me.selectedGroups.Count - 1
                    Dim attr As AttributeData = Me.selectedGroups(index).getOverrideData.getAttribute(
                        AttributeRegistry.getIndex("Color Red"))
                    If attr.track = True Then enableHold = True : Exit For
                Next
            End If
            Me.colorWheel.Hold = enableHold                                    ' enable fader hold buttons
            Me.colorFaders.Hold = enableHold
            Me.colorSwatches.Hold = enableHold
            ' The strip is 20 + 2*4 = 28 wide, the same x offset at which updateLayout places the
            ' editors.
            e.Graphics.FillRectangle(uiElements.PanelLight, New Rectangle(0, 0, Me.buttonSize.Width + (Me.buttonMargin * 2), Me.Height))
            Me.DrawControls(e.Graphics)
        Catch ex As Exception
            Log.logError(ex.Message, ex.StackTrace)
        End Try
        ' The base paint call is outside the Try, so its errors are not caught here.
        If Me.disableControls = False Then
            MyBase.container_Paint(sender, e)
        End If
    End Sub
    Private Sub colorPicker_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize
        updateLayout()
    End Sub
    Private Sub colorWheelToggle_Toggled(ByVal sender As Object, ByVal e As System.EventArgs) Handles colorWheelToggle.toggled
        switchColorPanels(colorPanelTypes.ColorWheel)
    End Sub
    Private Sub colorFadersToggle_Toggled(ByVal sender As Object, ByVal e As System.EventArgs) Handles colorFadersToggle.toggled
        switchColorPanels(colorPanelTypes.ColorFaders)
    End Sub
    Private Sub colorSwatchesToggle_Toggled(ByVal sender As Object, ByVal e As System.EventArgs) Handles colorSwatchesToggle.toggled
        switchColorPanels(colorPanelTypes.ColorSwatches)
    End Sub
    ''' <summary>
    ''' Scales an 8-bit channel to 16 bits: 255*257 = 65535, 128*257 = 32896, and 0 stays 0.
    ''' </summary>
    Private Function colorConvert(ByVal val As Integer) As Integer
        Return val * 257
    End Function
    ''' <summary>
    ''' Switch color panel
    ''' </summary>
    ''' <param name="panelType">new color panel</param>
    Private Sub switchColorPanels(ByVal panelType As colorPanelTypes)
        ' If no editor is visible, c keeps the default Color, whose channels are all 0, and every
        ' editor is set to black.
        Dim c As Color
        If Me.colorWheel.Visible = True Then
            c = Me.colorWheel.SelectedColor
        ElseIf Me.colorFaders.Visible = True Then
            c = Me.colorFaders.SelectedColor
        ElseIf Me.colorSwatches.Visible = True Then
            c = Me.colorSwatches.SelectedColor
        End If
        ' The current color is copied into all editors before the switch, so the newly shown
        ' editor starts from the same color.
        SetColor(Me.colorConvert(c.R), Me.colorConvert(c.G), Me.colorConvert(c.B))
        ' Exactly one toggle ends up on for a known panel type. An unknown value leaves the
        ' toggles as they were, yet still is stored in selectedPanel.
        Select Case panelType
            Case colorPanelTypes.ColorWheel
                Me.colorWheelToggle.setValueSilently(True)
                Me.colorFadersToggle.setValueSilently(False)
                Me.colorSwatchesToggle.setValueSilently(False)
            Case colorPanelTypes.ColorFaders
                Me.colorWheelToggle.setValueSilently(False)
                Me.colorFadersToggle.setValueSilently(True)
                Me.colorSwatchesToggle.setValueSilently(False)
            Case colorPanelTypes.ColorSwatches
                Me.colorWheelToggle.setValueSilently(False)
                Me.colorFadersToggle.setValueSilently(False)
                Me.colorSwatchesToggle.setValueSilently(True)
        End Select
        ' Visibility follows the toggle values, so the shown editor always matches the lit button.
        Me.colorWheel.Visible = Me.colorWheelToggle.Value
        Me.colorFaders.Visible = Me.colorFadersToggle.Value
        Me.colorSwatches.Visible = Me.colorSwatchesToggle.Value
        Me.selectedPanel = panelType
        ' Saves UI data on every switch, including switches made by setState while restoring.
        saveData("Color Panel Change", FileIO.saveType.ui)
    End Sub
    ''' <summary>
    ''' Only the "colorPanelType" pair is used and other names are ignored. Convert.ToInt32 throws
    ''' on a non-numeric value, and a repeated pair triggers one switch for each occurrence.
    ''' </summary>
    Public Overrides Sub setState(ByVal state As System.Collections.Generic.List(Of Container.nameValuePair))
        For Each nvp In state
            If nvp.name = "colorPanelType" Then
                Me.switchColorPanels(CType(Convert.ToInt32(nvp.value), colorPanelTypes))
            End If
        Next
    End Sub
    ''' <summary>
    ''' Returns a single pair; for example, with the faders shown the value is "1".
    ''' </summary>
    Public Overrides Function getState() As System.Collections.Generic.List(Of Container.nameValuePair)
        Return New List(Of Container.nameValuePair) From {New Container.nameValuePair With {
            .name = "colorPanelType", .value = CInt(Me.selectedPanel).ToString}}
    End Function
End Class
