' Hosts three color editors (a wheel, faders and swatches) in one shared rectangle, with three
' toggles acting as a radio group that chooses which editor is visible. When a toggle fires,
' switchColorPanels copies the color from the editor that is visible now into all three editors
' through SetColor, then sets the toggles silently and shows only the chosen editor. draw places
' the toggles and editors each time it runs, fixes Height to the editor size and fills a rounded
' background whose shade depends on Value and hover.
Imports System.Drawing.Drawing2D
Public Class DoubleColorControl
    Inherits DoubleValueControl

    ''' <summary>
    ''' VB runs instance field initializers after MyBase.New returns, so Parent and BindingPath are
    ''' already set by the base constructor when these children are built.
    ''' </summary>
    Dim WithEvents colorWheelToggle As New ToggleControl(Parent, Me.BindingPath.Append("Color Wheel Selection"))
    Dim WithEvents colorFadersToggle As New ToggleControl(Parent, Me.BindingPath.Append("Color Faders Selection"))
    Dim WithEvents colorSwatchesToggle As New ToggleControl(Parent, Me.BindingPath.Append("Color Swatches Selection"))

    Dim WithEvents colorWheel As New ColorWheelControl(Parent, Me.BindingPath.Append("Color Wheel"))
    Dim WithEvents colorFaders As New ColorFadersControl(Parent, Me.BindingPath.Append("Color Faders"))
    Dim WithEvents colorSwatches As New ColorSwatchesControl(Parent, Me.BindingPath.Append("Color Swatches"))

    Public SelectedColor As Color = Color.White

    Private Enum colorPanelTypes
        ColorWheel
        ColorFaders
        ColorSwatches
    End Enum

    Dim selectedPanel As colorPanelTypes

    Dim margin As Integer = 4
    Dim minimizeHeight As Integer = 25

    Public Sub New(owner As Container, path As BindingPath)
        MyBase.New(owner, path)

        uiControls.Add(colorWheel)
        uiControls.Add(colorFaders)
        uiControls.Add(colorSwatches)

        uiControls.Add(colorWheelToggle)
        uiControls.Add(colorFadersToggle)
        uiControls.Add(colorSwatchesToggle)

        colorWheelToggle.tooltip = "Color Wheel Selector."
        colorFadersToggle.tooltip = "Color Fader Selector."
        colorSwatchesToggle.tooltip = "Color Swatches Selector."

        colorWheelToggle.buttonDownResource = "colorWheel_On.png"
        colorWheelToggle.buttonUpResource = "colorWheel_Off.png"
        colorFadersToggle.buttonDownResource = "colorFaders_On.png"
        colorFadersToggle.buttonUpResource = "colorFaders_Off.png"
        colorSwatchesToggle.buttonDownResource = "colorSwatches_On.png"
        colorSwatchesToggle.buttonUpResource = "colorSwatches_Off.png"

        ' This uses the plain Value setter, not setValueSilently as switchColorPanels does, and
        ' marks the wheel as the initial selection.
        colorWheelToggle.Value = True

    End Sub

    Private Sub colorWheelToggle_Toggled(sender As System.Object, e As System.EventArgs) Handles colorWheelToggle.toggled
        switchColorPanels(colorPanelTypes.ColorWheel)
    End Sub
    Private Sub colorFadersToggle_Toggled(sender As System.Object, e As System.EventArgs) Handles colorFadersToggle.toggled
        switchColorPanels(colorPanelTypes.ColorFaders)
    End Sub
    Private Sub colorSwatchesToggle_Toggled(sender As System.Object, e As System.EventArgs) Handles colorSwatchesToggle.toggled
        switchColorPanels(colorPanelTypes.ColorSwatches)
    End Sub

    ''' <summary>
    ''' Maps a 0 to 255 channel onto 0 to 65535: 255 × 257 = 65535, 128 × 257 = 32896 and 0 stays 0.
    ''' </summary>
    Private Function colorConvert(val As Integer) As Integer
        Return val * 257
    End Function

    ''' <summary>
    ''' The color is read from the editor that is visible before the switch, so the user's current
    ''' color carries over to the newly chosen editor.
    ''' </summary>
    Private Sub switchColorPanels(panelType As colorPanelTypes)
        Dim panelColor As Color
        'Transfer selected color
        If colorWheel.Visible Then
            panelColor = colorWheel.SelectedColor
        ElseIf colorFaders.Visible Then
            panelColor = colorFaders.SelectedColor
        ElseIf colorSwatches.Visible Then
            panelColor = colorSwatches.SelectedColor
        End If

        ' All three editors receive the scaled color, so whichever one becomes visible already
        ' shows it.
        SetColor(colorConvert(panelColor.R), colorConvert(panelColor.G), colorConvert(panelColor.B))

        'Set toggles
        Select Case panelType
            Case colorPanelTypes.ColorWheel
                ' setValueSilently keeps these writes from raising toggled again, which would call
                ' switchColorPanels recursively.
                colorWheelToggle.setValueSilently(True)
                colorFadersToggle.setValueSilently(False)
                colorSwatchesToggle.setValueSilently(False)
            Case colorPanelTypes.ColorFaders
                colorWheelToggle.setValueSilently(False)
                colorFadersToggle.setValueSilently(True)
                colorSwatchesToggle.setValueSilently(False)
            Case colorPanelTypes.ColorSwatches
                colorWheelToggle.setValueSilently(False)
                colorFadersToggle.setValueSilently(False)
                colorSwatchesToggle.setValueSilently(True)
        End Select

        ' Visibility follows the toggle values just set, so only the chosen editor is shown.
        colorWheel.Visible = colorWheelToggle.Value
        colorFaders.Visible = colorFadersToggle.Value
        colorSwatches.Visible = colorSwatchesToggle.Value
        selectedPanel = panelType
    End Sub

    Public Sub SetColor(r As Integer, g As Integer, b As Integer)
        colorWheel.SetColor(r, g, b)
        colorFaders.SetColor(r, g, b)
        colorSwatches.SetColor(r, g, b)
    End Sub

    Public Overrides Sub draw(ByVal gr As System.Drawing.Graphics)

        ' With margin 4 and minimizeHeight 25 each toggle is 17 pixels square. If Bounds.Right is
        ' 200, the swatches, faders and wheel toggles start at X 179, 158 and 137, each one 21
        ' pixels left of the previous.
        Dim dim2 = minimizeHeight - margin * 2

        Dim pos As Point = New Point(Bounds.Right - (dim2 + margin), Bounds.Y + margin)
        colorSwatchesToggle.Bounds = New Rectangle(pos.X, pos.Y, dim2, dim2)
        colorFadersToggle.Bounds = New Rectangle(colorSwatchesToggle.Bounds.X - (dim2 + margin), colorSwatchesToggle.Y, dim2, dim2)
        colorWheelToggle.Bounds = New Rectangle(colorFadersToggle.Bounds.X - (dim2 + margin), colorFadersToggle.Y, dim2, dim2)

        ' The three editors overlap exactly in one 120 by 120 square inset by margin from the left
        ' edge, and the control's Height is then forced to match it.
        Dim panelBounds As New Rectangle(X + margin, Y, 120, 120)

        colorSwatches.Bounds = panelBounds
        colorFaders.Bounds = panelBounds
        colorWheel.Bounds = panelBounds

        Height = panelBounds.Height

        'Panel
        Dim path = New GraphicsPath
        Dim radius2 As Integer = margin
        ' Each corner is an arc in a 4 pixel box, which gives a radius of 2. The four arcs run
        ' clockwise from top-left, and the final line closes the left edge.
        path.AddArc(Bounds.X, Bounds.Y, radius2, radius2, 180, 90)
        path.AddArc(Bounds.X + Bounds.Width - radius2, Bounds.Y, radius2, radius2, 270, 90)
        path.AddArc(Bounds.X + Bounds.Width - radius2, Bounds.Y + Bounds.Height - radius2, radius2, radius2, 0, 90)
        path.AddArc(Bounds.X, Bounds.Y + Bounds.Height - radius2, radius2, radius2, 90, 90)
        path.AddLine(Bounds.X, Bounds.Y + Bounds.Height - radius2, Bounds.X, CInt(Bounds.Y + radius2 / 2))

        Dim Color As SolidBrush, ForeColor As SolidBrush
        ' A Value of 0 draws the dim panel shades, and any other Value draws the selected shades,
        ' each brightened while the mouse hovers.
        If Me.Value = 0 Then
            If mouseHover Then
                Color = uiElements.PanelDim
            Else
                Color = uiElements.ContentDark
            End If
            ForeColor = uiElements.LightText
        Else
            If mouseHover Then
                Color = uiElements.ControlSelect
            Else
                Color = uiElements.ControlSelectDim
            End If
            ForeColor = uiElements.DarkText
        End If

        gr.FillPath(Color, path)
        ' The path is built again on every draw and disposed right after the fill.
        path.Dispose()

        MyBase.draw(gr)
    End Sub

End Class
