' Lets the user pick a color with three stacked faders for red, green and blue, and shows the
' result in a rounded swatch in a strip along the bottom. When a fader changes, updateColor turns
' the three values into SelectedColor and raises ColorChanged. SetColor works the other way: it
' takes channels on a 0–65535 scale and pushes them into the faders and the swatch. Until
' ControlLayout has run, colorSwatchBounds is an empty rectangle, so the swatch has no area; a
' resize reruns layout and repaints.
Imports System.Drawing

Public Class ColorFadersControl
    Inherits BaseControl

    Public bgColor As Color = Color.Gray

    Dim buttonDown As Boolean = False
    Dim border As Integer = 5
    Dim faderRegion As Double = 0.2         'The fraction of the control that the bottom color fader occupies.
    ''' <summary>
    ''' Written by ControlLayout and read by draw.
    ''' </summary>
    Dim colorSwatchBounds As Rectangle = New Rectangle

    Dim WithEvents colorRedFader As FaderControl
    Dim WithEvents colorGreenFader As FaderControl
    Dim WithEvents colorBlueFader As FaderControl

    Public Event ColorChanged(ByVal c As Color)
    ''' <summary>
    ''' The setter repaints on every assignment, even when the color is the same. It does not raise
    ''' ColorChanged; in this class only updateColor does.
    ''' </summary>
    Public Property SelectedColor As Color
        Get
            Return _selectedColor
        End Get
        Set(ByVal value As Color)
            Me._selectedColor = value
            Me.Parent.Invalidate(Me.Bounds)
        End Set
    End Property
    Private _selectedColor As Color
    ''' <summary>
    ''' Only a real change repaints. While set, draw outlines the upper fader area.
    ''' </summary>
    Public Property Hold As Boolean
        Get
            Return _hold
        End Get
        Set(ByVal value As Boolean)
            If Me._hold <> value Then
                Me._hold = value
                Me.Parent.Invalidate(Me.Bounds)
            End If
        End Set
    End Property
    Private _hold As Boolean

    Public Sub New(ByVal owner As Container, ByVal path As BindingPath)
        MyBase.New(owner, path)

        ' The faders are created against this control's Parent, not against this control. Each
        ' gets a child binding path ending in Red, Green or Blue, and all three are also added to
        ' uiControls.
        Me.colorRedFader = New FaderControl(Me.Parent, Me.BindingPath.Append("Red"))
        Me.colorGreenFader = New FaderControl(Me.Parent, Me.BindingPath.Append("Green"))
        Me.colorBlueFader = New FaderControl(Me.Parent, Me.BindingPath.Append("Blue"))

        Me.uiControls.Add(Me.colorRedFader)
        Me.uiControls.Add(Me.colorGreenFader)
        Me.uiControls.Add(Me.colorBlueFader)

        Me.colorRedFader.FaderValueBrush = New SolidBrush(Color.FromArgb(150, 80, 80))
        Me.colorGreenFader.FaderValueBrush = New SolidBrush(Color.FromArgb(80, 150, 80))
        Me.colorBlueFader.FaderValueBrush = New SolidBrush(Color.FromArgb(80, 80, 150))

        Me.colorRedFader.FaderValueHoverBrush = New SolidBrush(Color.FromArgb(200, 80, 80))
        Me.colorGreenFader.FaderValueHoverBrush = New SolidBrush(Color.FromArgb(80, 200, 80))
        Me.colorBlueFader.FaderValueHoverBrush = New SolidBrush(Color.FromArgb(80, 80, 200))

        Me.colorRedFader.Name = "Red"
        Me.colorGreenFader.Name = "Green"
        Me.colorBlueFader.Name = "Blue"
    End Sub

    Public Overrides Sub ControlLayout()
        ' Worked example with Width 200, Height 300 and border 5: the panel is inset by 10 on the
        ' left and top and is 180 wide. Its height is CInt(300 * 0.8) - 20 = 220, which leaves the
        ' bottom 60 for the swatch strip.
        Dim panelBounds As New Rectangle(Me.X + Me.border * 2, Me.Y + Me.border * 2, Me.Width - Me.border * 4, CInt(Me.Height * (1 - Me.faderRegion)) - Me.border * 4)

        ' Two border gaps separate the three faders, and the rest is split in thirds. Continuing
        ' the example, CInt((220 - 10) / 3) = 70, so the faders span Y+10 to Y+80, Y+85 to Y+155
        ' and Y+160 to Y+230.
        Dim faderHeight As Integer = CInt((panelBounds.Height - Me.border * 2) / 3)

        Me.colorRedFader.Bounds = New Rectangle(panelBounds.X, panelBounds.Y, panelBounds.Width, faderHeight)
        Me.colorGreenFader.Bounds = New Rectangle(panelBounds.X, Me.colorRedFader.Bounds.Bottom + Me.border, panelBounds.Width, faderHeight)
        Me.colorBlueFader.Bounds = New Rectangle(panelBounds.X, Me.colorGreenFader.Bounds.Bottom + Me.border, panelBounds.Width, faderHeight)

        ' The swatch takes the middle third of the width and sits inside the bottom strip. With
        ' the example sizes it starts at X+67, Y+250 and is 67 wide and CInt(60) - 15 = 45 high.
        Me.colorSwatchBounds = New Rectangle(CInt(Me.Width / 3) + Me.X, Me.Y + CInt(Me.Height * (1 - Me.faderRegion)) + Me.border * 2, CInt(Me.Width / 3), CInt(Me.Height * Me.faderRegion) - Me.border * 3)
    End Sub

    Public Overrides Sub draw(ByVal gr As Drawing.Graphics)
        ' Draw a panel in the bottom.
        gr.FillRectangle(uiElements.PanelDim, New Rectangle(Me.X, Me.Y + CInt(Me.Height * (1 - Me.faderRegion)) + Me.border, Me.Width, CInt(Me.Height * Me.faderRegion)))
        ' The swatch is filled with a fresh brush of SelectedColor on each draw.
        uiElements.addRoundedRectangle(Me.colorSwatchBounds, gr, New SolidBrush(Me.SelectedColor), Pens.Black, "", Nothing, Nothing)

        If Me.Hold Then
            ' The outline covers only the upper fader area, so the bottom strip is never included.
            gr.DrawRectangle(New Pen(uiElements.HoldNormal, 1.0), New Rectangle(Me.X, Me.Y, Me.Width - 1, CInt(Me.Height * (1 - Me.faderRegion))))
        End If

        ' The base draw comes after the panel, swatch and outline, so whatever it paints lies on
        ' top of them.
        MyBase.draw(gr)
    End Sub

    Private Sub uiColorWheel_Resized(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resized
        Layout()
        Parent.Invalidate(Bounds)
    End Sub

    Public Sub SetColor(ByVal r As Integer, ByVal g As Integer, ByVal b As Integer)
        ' An all-zero color is treated as "no color" unless Hold is set. For example, (65535, 0,
        ' 32768) sets the faders to 1, 0 and about 0.5, while (0, 0, 0) without Hold falls to the
        ' Else branch.
        If (r + g + b > 0 Or Hold = True) Then
            Me.colorRedFader.setValueSilently(r / 65535)
            Me.colorGreenFader.setValueSilently(g / 65535)
            Me.colorBlueFader.setValueSilently(b / 65535)
            SelectedColor = Color.FromArgb(Common.toInt8(r), Common.toInt8(g), Common.toInt8(b))
        Else
            ' With no color given and no hold, the faders are pushed to full and the swatch shows
            ' white, instead of showing black.
            Me.colorRedFader.setValueSilently(1)
            Me.colorGreenFader.setValueSilently(1)
            Me.colorBlueFader.setValueSilently(1)
            SelectedColor = Color.White
        End If
        Parent.Invalidate(Bounds)
    End Sub

    Private Sub colorRedFader_ValueChanged(ByVal sender As Object, ByVal value As Double) Handles colorRedFader.ValueChanged
        updateColor()
    End Sub

    Private Sub colorGreenFader_ValueChanged(ByVal sender As Object, ByVal value As Double) Handles colorGreenFader.ValueChanged
        updateColor()
    End Sub

    Private Sub colorBlueFader_ValueChanged(ByVal sender As Object, ByVal value As Double) Handles colorBlueFader.ValueChanged
        updateColor()
    End Sub

    Private Sub updateColor()
        ' Fader values are scaled by 255 and rounded by CInt. For example, 0.5 gives CInt(127.5) =
        ' 128. Color.FromArgb throws ArgumentException if a product falls outside 0–255.
        Me.SelectedColor = Color.FromArgb(CInt(Me.colorRedFader.Value * 255), CInt(Me.colorGreenFader.Value * 255), CInt(Me.colorBlueFader.Value * 255))
        RaiseEvent ColorChanged(SelectedColor)
    End Sub
End Class
