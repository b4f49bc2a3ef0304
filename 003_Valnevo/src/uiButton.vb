' A clickable button drawn by the control that owns it. Without image resource names it is painted
' as a rounded rectangle labelled with its Name, with colours for hover and press; otherwise an
' embedded bitmap is drawn for the up or down state. MouseDown inside Bounds sets the pressed
' state and GlobalMouseUp clears it, and each change invalidates only the button's area of the
' owning control so draw runs again. AutoSize sizes the button to fit its label.
Imports System.Reflection
Imports System.IO
Public Class uiButton
    Inherits uiControl
    ''' <summary>
    ''' True between a press inside the button and the next mouse release.
    ''' </summary>
    Private buttonDown As Boolean
    Public buttonUpResource, buttonDownResource As String
    Public bgColor As Color = Color.Gray

    Sub New(ByVal owner As container)
        MyBase.New(owner)
    End Sub
    Public Overrides Sub draw(ByVal gr As System.Drawing.Graphics)
        MyBase.draw(gr)
        If buttonUpResource = "" Then
            Dim brush As SolidBrush
            Dim path As New Drawing2D.GraphicsPath
            ' Corner arc diameter in pixels; each corner is a quarter circle of a 6 by 6 square.
            Dim off = 6
            Dim fStringFormat As StringFormat
            fStringFormat = New StringFormat()
            fStringFormat.Alignment = StringAlignment.Center
            fStringFormat.LineAlignment = StringAlignment.Center
            Dim textBrush As SolidBrush

            path.AddArc(Bounds.X, Bounds.Y, off, off, 180, 90)
            path.AddArc(Bounds.X + Bounds.Width - off, Bounds.Y, off, off, 270, 90)
            path.AddArc(Bounds.X + Bounds.Width - off, Bounds.Y + Bounds.Height - off, off, off, 0, 90)
            path.AddArc(Bounds.X, Bounds.Y + Bounds.Height - off, off, off, 90, 90)
            ' Closing edge back up the left side to the first arc, completing the outline.
            path.AddLine(Bounds.X, Bounds.Y + Bounds.Height - off, Bounds.X, CInt(Bounds.Y + off / 2))
            If Not buttonDown Then
                If mouseHover Then
                    Dim col = uiElements.ContentLight.Color
                    ' Hover lightens the normal fill by 10 on each RGB channel.
                    brush = New SolidBrush(Color.FromArgb(col.R + 10, col.G + 10, col.B + 10))
                Else
                    brush = uiElements.ContentLight
                End If
                textBrush = uiElements.LightText
            Else
                brush = uiElements.ControlSelect
                textBrush = uiElements.DarkText
            End If
            ' The 2 pixel outline is drawn before the fill, so the fill covers its inner half and
            ' leaves a thin border outside the shape.
            Using outlinePen As New Pen(uiElements.ContentDark, 2)
                gr.DrawPath(outlinePen, path)
            End Using
            gr.FillPath(brush, path)
            ' Only the brush made for hover is disposed here; the shared uiElements brushes are
            ' used again by other controls.
            If brush IsNot uiElements.ContentLight AndAlso brush IsNot uiElements.ControlSelect Then brush.Dispose()
            gr.DrawPath(uiElements.Shadow, path)

            gr.DrawString(Me.Name, uiElements.standardFont, textBrush, Me.Bounds, fStringFormat)
            fStringFormat.Dispose()
            path.Dispose()
        Else
            If buttonDown Then
                addEmbeddedImage(buttonDownResource, Bounds, gr)
            Else
                addEmbeddedImage(buttonUpResource, Bounds, gr)
            End If
        End If
    End Sub
    Public Sub AutoSize()
        Dim offset As Integer = 10
        Dim size As SizeF
        Using gr As Graphics = Parent.CreateGraphics()
            size = gr.MeasureString(Name, uiElements.standardFont)
        End Using

        ' Adds 10 pixels to both the measured width and height and keeps the current position.
        Bounds = New Rectangle(Bounds.X, Bounds.Y, CInt(size.Width) + offset, CInt(size.Height) + offset)
    End Sub
    Private Sub uiButton_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseDown
        If Bounds.Contains(e.Location) And Enabled And Visible Then
            buttonDown = True
            Parent.Invalidate(Bounds)
        End If
    End Sub
    ''' <summary>
    ''' Handles the global mouse up so that releasing outside the button also clears the pressed
    ''' state.
    ''' </summary>
    Private Sub uiButton_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.GlobalMouseUp
        If Enabled And Visible And buttonDown Then
            If buttonDown Then
                buttonDown = False
                Parent.Invalidate(Bounds)
            End If
        End If
    End Sub

    Public Sub addEmbeddedImage(ByVal name As String, ByVal bounds As Rectangle, ByVal gr As Graphics)
        Dim assembly As Assembly = Assembly.GetExecutingAssembly()
        ' Resource names in the assembly are prefixed with this namespace.
        Const file = "Valnevo."
        ' The name is prefixed with "Valnevo." and must match an embedded resource name
        ' exactly, or no stream is returned and creating the Bitmap fails.
        Using MyStream As Stream =
          assembly.GetManifestResourceStream(file & name)
            Using image As New Bitmap(MyStream)
                gr.DrawImage(image, bounds)
            End Using
        End Using
    End Sub
End Class
