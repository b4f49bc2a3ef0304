' Draws a selectable list entry as a rounded rectangle with its Name centred inside, picking fill
' and text colours from Selected and mouse hover. Selected only stores a flag; the look changes on
' the next draw.
Imports System.Drawing.Drawing2D

Public Class uiListItem
    Inherits uiControl

    Private buttonDown As Boolean
    Public bgColor As Color = Color.Gray
    Public Value As Boolean = False
    Private _selected As Boolean

    Public Property Selected() As Boolean
        Get
            Return _selected
        End Get
        Set(ByVal value As Boolean)
            _selected = value
        End Set
    End Property

    Public Sub New(owner As container)
        MyBase.New(owner)
    End Sub

    Public Overrides Sub draw(gr As Graphics)
        MyBase.draw(gr)

        Dim cont As SolidBrush
        Dim tcol As SolidBrush

        Dim b As GraphicsPath = New GraphicsPath()
        ' Diameter of each corner arc, giving a 3-pixel corner radius.
        Dim d As Integer = 6
        Dim sf = New StringFormat
        sf.Alignment = StringAlignment.Center
        sf.LineAlignment = StringAlignment.Center

        ' Arcs run clockwise from the top-left corner; the closing line joins the bottom-left arc
        ' back up the left edge.
        b.AddArc(Bounds.X, Bounds.Y, d, d, 180, 90)
        b.AddArc(Bounds.X + Bounds.Width - d, Bounds.Y, d, d, 270, 90)
        b.AddArc(Bounds.X + Bounds.Width - d, Bounds.Y + Bounds.Height - d, d, d, 0, 90)
        b.AddArc(Bounds.X, Bounds.Y + Bounds.Height - d, d, d, 90, 90)
        b.AddLine(Bounds.X, Bounds.Y + Bounds.Height - d, Bounds.X, CInt(Bounds.Y + d / 2))

        ' Unselected items use dark fills with light text, selected ones a select colour with dark
        ' text; hover picks the other shade of each.
        If Not Selected Then
            cont = If(mouseHover, uiElements.PanelDim, uiElements.ContentDark)
            tcol = uiElements.LightText
        Else
            cont = If(mouseHover, uiElements.ControlSelect, uiElements.ControlSelectDim)
            tcol = uiElements.DarkText
        End If

        gr.FillPath(cont, b)
        gr.DrawPath(uiElements.Shadow, b)
        gr.DrawString(Name, uiElements.standardFont, tcol, CType(Bounds, RectangleF), sf)
        sf.Dispose()
        b.Dispose()
    End Sub
End Class
