' Draws a two-state button and flips its numeric Value between 0 and 1 when pressed. If
' buttonUpResource is empty, it paints a rounded box labelled with Name and colored by state and
' hover. Otherwise it draws an embedded image for each state. A press inside the bounds toggles
' Value at once, which raises ValueChanged through the base class, and the matching release raises
' ValueApplied, so listeners see the change before the commit.
Imports System.Drawing.Drawing2D

Public Class uiDoubleToggle
    Inherits uiDoubleValueControl

    Dim buttonDown As Boolean

    Public buttonUpResource As String
    Public buttonDownResource As String

    Public bgColor As Color = Color.Gray

    Public Event toggled(sender As Object, e As EventArgs)

    Public Sub New(ByVal owner As container)
        MyBase.New(owner)
    End Sub

    Public Overrides Sub draw(gr As System.Drawing.Graphics)
        MyBase.draw(gr)
        If buttonUpResource = "" Then
            Dim path As New GraphicsPath
            ' An arc diameter of 6 gives each corner a 3-pixel radius.
            Dim dia = 6
            Dim s As New StringFormat With {.Alignment = StringAlignment.Center, .LineAlignment = StringAlignment.Center}

            path.AddArc(Bounds.X, Bounds.Y, dia, dia, 180, 90)
            path.AddArc(Bounds.X + Bounds.Width - dia, Bounds.Y, dia, dia, 270, 90)
            path.AddArc(Bounds.X + Bounds.Width - dia, Bounds.Y + Bounds.Height - dia, dia, dia, 0, 90)
            path.AddArc(Bounds.X, Bounds.Y + Bounds.Height - dia, dia, dia, 90, 90)
            path.AddLine(Bounds.X, Bounds.Y + Bounds.Height - dia, Bounds.X, CInt(Bounds.Y + dia / 2))

            Dim backBrush As SolidBrush
            Dim fontBrush As SolidBrush

            ' Exactly 0 counts as off, and any other value paints the on colors.
            If Value = 0 Then
                If mouseHover Then
                    backBrush = uiElements.PanelDim
                Else
                    backBrush = uiElements.ContentDark
                End If
                fontBrush = uiElements.LightText
            Else
                If mouseHover Then
                    backBrush = uiElements.ControlSelect
                Else
                    backBrush = uiElements.ControlSelectDim
                End If
                fontBrush = uiElements.DarkText
            End If

            gr.FillPath(backBrush, path)
            gr.DrawPath(uiElements.Shadow, path)
            gr.DrawString(Name, uiElements.standardFont, fontBrush, Bounds, s)
            s.Dispose()
            path.Dispose()
        Else
            ' Only exactly 1 picks the down image, so a value such as 0.5 shows the up image here
            ' but the on colors in the vector style.
            If Value = 1 Then
                addEmbeddedImage(buttonDownResource, Bounds, gr)

            Else
                addEmbeddedImage(buttonUpResource, Bounds, gr)

            End If

        End If

    End Sub

    Private Sub uiToggle_MouseDown(sender As Object, e As MouseEventArgs) Handles MyBase.MouseDown
        If Bounds.Contains(e.Location) And Enabled And Visible Then
            ' Records that the press began inside this control, so a release without a press
            ' applies nothing.
            buttonDown = True
            If Value = 0 Then
                Value = 1
            Else
                Value = 0
            End If
            ' Repaints only this control's rectangle, not the whole parent.
            Parent.Invalidate(Bounds)
        End If
    End Sub

    Private Sub uiToggle_MouseUp(sender As Object, e As MouseEventArgs) Handles MyBase.MouseUp
        If Enabled And Visible And buttonDown Then
            buttonDown = False
            Parent.Invalidate(Bounds)
            ApplyValue()
        End If
    End Sub

    Public Sub addEmbeddedImage(name As String, bounds As Rectangle, gr As Graphics)
        Dim myAssembly As Reflection.Assembly
        Dim myStream As IO.Stream
        Dim myBitmap As Bitmap

        myAssembly = Reflection.Assembly.GetExecutingAssembly
        ' Resources are looked up with the "Valnevo." prefix, so name must be the part after that
        ' prefix.
        myStream = myAssembly.GetManifestResourceStream("Valnevo." + name)
        ' The stream and bitmap are opened and disposed again on every draw call.
        Using myStream
            myBitmap = New Bitmap(myStream)
            Using myBitmap
                gr.DrawImage(myBitmap, bounds)
            End Using
        End Using

    End Sub

End Class
