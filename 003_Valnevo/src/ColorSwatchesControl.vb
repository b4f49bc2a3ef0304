' Lets the user pick one of 21 preset colors from a grid of buttons and shows the choice in a
' rounded swatch in a strip along the bottom. A button's MouseUp copies its BackgroundColor into
' SelectedColor and raises ColorChanged. SetColor takes an outside color on a 0–65535 scale and
' only updates the swatch; the buttons stay as they are. ControlLayout fills a 5×5 grid with the
' corners left out and places the swatch, and a resize reruns layout and repaints.
Imports System.Drawing

Public Class ColorSwatchesControl
    Inherits BaseControl

    Public bgColor As Color = Color.Gray

    Dim buttonDown As Boolean = False
    Dim border As Integer = 5
    Dim faderRegion As Double = 0.2         'The fraction of the control that the bottom color fader occupies.
    ''' <summary>
    ''' Set by ControlLayout and used by draw; it stays empty while the layout guard returns early.
    ''' </summary>
    Dim colorSwatchBounds As Rectangle = New Rectangle

    Dim colorButtons As New List(Of ButtonControl)
    Public Event ColorChanged(ByVal c As Color)
    ''' <summary>
    ''' The setter repaints on every assignment and does not raise ColorChanged itself.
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

        ' There are 21 buttons, one for each cell of the 5×5 grid without its four corners. Each
        ' gets a binding path "1" to "21" and shares the same MouseUp handler.
        For i = 0 To 20
            Me.colorButtons.Add(New ButtonControl(Me.Parent, Me.BindingPath.Append((i + 1).ToString)))
            Me.uiControls.Add(Me.colorButtons(i))
            AddHandler Me.colorButtons(i).MouseUp, AddressOf colorButtons_MouseUp
        Next

        colorButtons(0).BackgroundColor = Color.FromArgb(&H0, &HFF, &H80)
        colorButtons(1).BackgroundColor = Color.FromArgb(&H0, &HFF, &HFF)
        colorButtons(2).BackgroundColor = Color.FromArgb(&H0, &H80, &HFF)
        colorButtons(3).BackgroundColor = Color.FromArgb(&H0, &HFF, &H0)
        colorButtons(4).BackgroundColor = Color.FromArgb(&HB4, &HFF, &HB4)
        colorButtons(5).BackgroundColor = Color.FromArgb(&HB4, &HFF, &HFF)
        colorButtons(6).BackgroundColor = Color.FromArgb(&H80, &HB4, &HFF)
        colorButtons(7).BackgroundColor = Color.FromArgb(&H0, &H0, &HFF)
        colorButtons(8).BackgroundColor = Color.FromArgb(&H80, &HFF, &H0)
        colorButtons(9).BackgroundColor = Color.FromArgb(&HB4, &HFF, &H80)
        colorButtons(10).BackgroundColor = Color.FromArgb(&HFF, &HFF, &HFF)
        colorButtons(11).BackgroundColor = Color.FromArgb(&HB4, &H80, &HFF)
        colorButtons(12).BackgroundColor = Color.FromArgb(&H80, &H0, &HFF)
        colorButtons(13).BackgroundColor = Color.FromArgb(&HFF, &HFF, &H0)
        colorButtons(14).BackgroundColor = Color.FromArgb(&HFF, &HB4, &H80)
        colorButtons(15).BackgroundColor = Color.FromArgb(&HFF, &HB4, &HB4)
        colorButtons(16).BackgroundColor = Color.FromArgb(&HFF, &H80, &HFF)
        colorButtons(17).BackgroundColor = Color.FromArgb(&HFF, &H0, &HFF)
        colorButtons(18).BackgroundColor = Color.FromArgb(&HFF, &H80, &H0)
        colorButtons(19).BackgroundColor = Color.FromArgb(&HFF, &H0, &H0)
        colorButtons(20).BackgroundColor = Color.FromArgb(&HFF, &H0, &H80)

    End Sub

    Private Sub colorButtons_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        Dim button As ButtonControl = DirectCast(sender, ButtonControl)
        ' The sender must be one of the ButtonControl instances wired above, or DirectCast throws.
        Me.SelectedColor = button.BackgroundColor
        RaiseEvent ColorChanged(SelectedColor)
    End Sub

    Public Overrides Sub ControlLayout()
        Dim panelBounds As New Rectangle(Me.X + Me.border * 2, Me.Y + Me.border * 2, Me.Width - Me.border * 4, CInt(Me.Height * (1 - Me.faderRegion)) - Me.border * 4)
        ' Five cells with four border gaps per row and per column. For example, a panel 180 wide
        ' gives CInt((180 - 20) / 5) = 32, so the columns start at 0, 37, 74, 111 and 148 from the
        ' panel edge.
        Dim element As New Size(CInt((panelBounds.Width - Me.border * 4) / 5), CInt((panelBounds.Height - Me.border * 4) / 5))

        ' A control too small for the panel yields negative cell sizes. Returning here leaves the
        ' buttons and the swatch where they were.
        If element.Width < 0 Or element.Height < 0 Then Return

        Dim i As Integer = 0
        For row As Integer = 0 To 4
            For column As Integer = 0 To 4
                ' The four corners are skipped, so i runs 0–2 on row 0, 3–7 on row 1, 8–12 on row
                ' 2, 13–17 on row 3 and 18–20 on row 4. This matches the color order set in the
                ' constructor.
                If (column = 0 Or column = 4) And (row = 0 Or row = 4) Then Continue For
                Me.colorButtons(i).Bounds = New Rectangle(panelBounds.X + (element.Width + Me.border) * column, panelBounds.Y + (element.Height + Me.border) * row, element.Width, element.Height)
                i += 1
            Next
        Next

        ' Same geometry as in ColorFadersControl: the middle third of the width, inside the bottom
        ' strip.
        Me.colorSwatchBounds = New Rectangle(CInt(Me.Width / 3) + Me.X, Me.Y + CInt(Me.Height * (1 - Me.faderRegion)) + Me.border * 2, CInt(Me.Width / 3), CInt(Me.Height * Me.faderRegion) - Me.border * 3)
    End Sub

    Public Overrides Sub draw(ByVal gr As Drawing.Graphics)
        ' Draw a panel in the bottom.
        gr.FillRectangle(uiElements.PanelDim, New Rectangle(Me.X, Me.Y + CInt(Me.Height * (1 - Me.faderRegion)) + Me.border, Me.Width, CInt(Me.Height * Me.faderRegion)))
        uiElements.addRoundedRectangle(Me.colorSwatchBounds, gr, New SolidBrush(Me.SelectedColor), Pens.Black, "", Nothing, Nothing)

        If Me.Hold Then
            ' The outline covers only the upper grid area.
            gr.DrawRectangle(New Pen(uiElements.HoldNormal, 1.0), New Rectangle(Me.X, Me.Y, Me.Width - 1, CInt(Me.Height * (1 - Me.faderRegion))))
        End If

        MyBase.draw(gr)
    End Sub

    Private Sub uiColorWheel_Resized(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resized
        Layout()
        Parent.Invalidate(Bounds)
    End Sub

    Public Sub SetColor(ByVal r As Integer, ByVal g As Integer, ByVal b As Integer)
        ' The rule is the same as in the fader control: all-zero without Hold shows white. Here no
        ' button is marked, and ColorChanged is not raised.
        If (r + g + b > 0 Or Hold = True) Then
            SelectedColor = Color.FromArgb(Common.toInt8(r), Common.toInt8(g), Common.toInt8(b))
        Else
            SelectedColor = Color.White
        End If
        Parent.Invalidate(Bounds)
    End Sub
End Class
