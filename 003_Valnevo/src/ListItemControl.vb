''' <summary>
''' Draws a selectable list entry as a rounded box with its Name centred inside, filled by selection
''' and hover state; it has no children to arrange, so ControlLayout does nothing.
''' </summary>
Public Class ListItemControl : Inherits BaseControl

    Private buttonDown As Boolean
    Public bgColor As Color = Color.Gray
    Public Value As Boolean = False
    Private _selected As Boolean
    ''' <summary>
    ''' Only stores the flag for draw to read.
    ''' </summary>
    Public Property Selected As Boolean
        Get
            Return _selected
        End Get
        Set(value As Boolean)
            _selected = value
        End Set
    End Property

    Public Sub New(owner As Container, path As BindingPath)
        MyBase.New(owner, path)
    End Sub


    Public Overrides Sub draw(gr As System.Drawing.Graphics)
        MyBase.draw(gr)

        Dim path As New System.Drawing.Drawing2D.GraphicsPath

        ' Width and height of each corner arc's box, so corners bend with a radius of 3 pixels.
        Dim rad As Integer = 6

        Dim mt As New StringFormat
        mt.Alignment = StringAlignment.Center
        mt.LineAlignment = StringAlignment.Center

        ' The arcs run clockwise from the top-left corner; GraphicsPath joins them with straight
        ' edges, and the final line closes the left side.
        path.AddArc(Me.Bounds.X, Me.Bounds.Y, rad, rad, 180, 90)
        path.AddArc(Me.Bounds.X + Me.Bounds.Width - rad, Me.Bounds.Y, rad, rad, 270, 90)
        path.AddArc(Me.Bounds.X + Bounds.Width - rad, Me.Bounds.Y + Bounds.Height - rad, rad, rad, 0, 90)
        path.AddArc(Me.Bounds.X, Me.Bounds.Y + Me.Bounds.Height - rad, rad, rad, 90, 90)
        path.AddLine(Me.Bounds.X, Me.Bounds.Y + Me.Bounds.Height - rad, Me.Bounds.X, CInt(Me.Bounds.Y + rad / 2))

        Dim brush, fore As SolidBrush
        ' Unselected entries use dark fills with light text, selected ones use select colours with
        ' dark text; hover picks the first fill of each pair.
        If Selected = False Then
            If mouseHover = True Then
                brush = uiElements.PanelDim
            Else
                brush = uiElements.ContentDark
            End If
            fore = uiElements.LightText
        Else
            If mouseHover = True Then
                brush = uiElements.ControlSelect
            Else
                brush = uiElements.ControlSelectDim
            End If
            fore = uiElements.DarkText

        End If

        gr.FillPath(brush, path)
        gr.DrawPath(uiElements.Shadow, path)

        gr.DrawString(Name, uiElements.standardFont, fore, Me.Bounds, mt)
        ' Both objects are made anew on every draw, so they are disposed here.
        mt.Dispose()
        path.Dispose()

    End Sub

    Public Overrides Sub ControlLayout()

    End Sub

End Class
