' A two-state button built on the gated double value: a press inside the bounds flips Value
' between 0 and 1, and the following release raises ValueApplied. Drawing uses either a rounded,
' colour-coded shape labelled with the control's name or, when buttonUpResource is set, one of two
' embedded images chosen by the current value. The press handler sets buttonDown so that only a
' release after an accepted press applies the value.
Imports System.Drawing
Imports System.Reflection

Public Class DoubleToggleControl
    Inherits DoubleValueControl

    'Press makes toggles to 1 if at 0

    Dim buttonDown As Boolean

    ''' <summary>
    ''' When left empty, draw uses the vector style and neither resource name is read.
    ''' </summary>
    Public buttonUpResource As String
    Public buttonDownResource As String
    Public bgColor As Color = System.Drawing.Color.Gray

    Public Event toggled(ByVal sender As Object, ByVal e As System.EventArgs)

    Public Sub New(owner As Container, path As BindingPath)
        MyBase.New(owner, path)

    End Sub

    Public Overrides Sub draw(gr As Drawing.Graphics)
        MyBase.draw(gr)
        If buttonUpResource = "" Then
            Dim p As New Drawing2D.GraphicsPath()
            Dim radius As Integer = 6
            Dim format As New StringFormat()
            format.Alignment = StringAlignment.Center
            format.LineAlignment = StringAlignment.Center

            ' Four quarter arcs go clockwise from the top-left corner, each fitted in a
            ' radius-by-radius square, so each corner curve spans 6 pixels; the closing line runs
            ' up the left edge.
            p.AddArc(Bounds.X, Bounds.Y, radius, radius, 180, 90)
            p.AddArc(Bounds.X + Bounds.Width - radius, Bounds.Y, radius, radius, 270, 90)
            p.AddArc(Bounds.X + Bounds.Width - radius, Bounds.Y + Bounds.Height - radius, radius, radius, 0, 90)
            p.AddArc(Bounds.X, Bounds.Y + Bounds.Height - radius, radius, radius, 90, 90)
            p.AddLine(Bounds.X, Bounds.Y + Bounds.Height - radius, Bounds.X, CInt(Bounds.Y + (radius / 2)))

            Dim c As SolidBrush
            Dim textColor As SolidBrush

            ' Any value other than exactly 0 is drawn in the selected colours, matching the press
            ' handler, which treats every non-zero value as on.
            If Me.Value = 0 Then
                If mouseHover Then c = uiElements.PanelDim Else c = uiElements.ContentDark
                textColor = uiElements.LightText
            Else
                If mouseHover Then c = uiElements.ControlSelect Else c = uiElements.ControlSelectDim
                textColor = uiElements.DarkText
            End If

            gr.FillPath(c, p)
            gr.DrawPath(uiElements.Shadow, p)
            Using f As New System.Drawing.Font("Arial", 8)
                gr.DrawString(Me.Name, f, textColor, Me.Bounds, format)
            End Using
            format.Dispose()
            p.Dispose()
        Else
            ' The image choice tests for exactly 1, so a value set elsewhere to, say, 0.5 shows
            ' the up image.
            If Me.Value = 1 Then
                addEmbeddedImage(buttonDownResource, Bounds, gr)
            Else
                addEmbeddedImage(buttonUpResource, Bounds, gr)
            End If
        End If

    End Sub

    Private Sub uiToggle_MouseDown(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseDown
        If Bounds.Contains(e.Location) And Enabled And Visible Then
            buttonDown = True

            ' Value reads the stored _value, which changes when the gate emits, and this write
            ' goes through the gate with Min/Max clamping.
            If Me.Value = 0 Then
                Me.Value = 1
            Else
                Me.Value = 0
            End If
            Parent.Invalidate(Bounds)
        End If
    End Sub

    Private Sub uiToggle_MouseUp(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseUp
        If Enabled And Visible Then
            ' Without the flag, a release whose press began outside the control, or while it was
            ' disabled or hidden, would also apply the value.
            If buttonDown Then
                buttonDown = False
                Parent.Invalidate(Bounds)
                ApplyValue()
            End If
        End If
    End Sub


    Public Sub addEmbeddedImage(name As String, bounds As Rectangle, gr As Graphics)
        Dim Str As System.IO.Stream
        ' Looked up in the executing assembly as "Valnevo." plus the name. A new Bitmap is
        ' decoded on every draw.
        Str = System.Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream("Valnevo." & name)
        Using Str
            Using Bmp As New Bitmap(Str)
                gr.DrawImage(Bmp, bounds)
            End Using
        End Using
    End Sub

End Class
