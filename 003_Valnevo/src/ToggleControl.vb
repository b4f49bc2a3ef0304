''' <summary>
''' Implements a two-state button drawn inside a parent container. A press inside its bounds flips
''' Value, which raises toggled, passes an on BindingValue of 1 or an off BindingValue of 0 to the
''' base class, and repaints the button's area in the parent. draw paints either a rounded rectangle
''' labelled with the control's name and coloured by state and hover, or, when buttonUpResource is
''' set, one of two embedded images. setValueSilently changes the state without raising the event or
''' passing a value.
''' </summary>
Public Class ToggleControl
    Inherits BaseControl

    ''' <summary>
    ''' Set on press and cleared on release. It only decides whether MouseUp repaints.
    ''' </summary>
    Dim buttonDown As Boolean
    Public buttonUpResource As String
    Public buttonDownResource As String
    Public bgColor As Color = Color.Gray
    Dim _value As Boolean = False
    Public Event toggled(sender As Object, e As EventArgs)

    ''' <summary>
    ''' The setter raises toggled and passes a binding value even when the new value equals the old
    ''' one.
    ''' </summary>
    Public Property Value As Boolean
        Get
            Return _value
        End Get
        Set(value As Boolean)
            _value = value
            RaiseEvent toggled(Me, New EventArgs())
            If value = True Then
                MyBase.PassValue(New BindingValue(BindingValue.ValueTypes.ValueOn, 1))
            Else
                MyBase.PassValue(New BindingValue(BindingValue.ValueTypes.ValueOff, 0))
            End If
        End Set
    End Property

    Sub New(ByVal owner As Container, path As BindingPath)
        MyBase.New(owner, path)
    End Sub

    Public Overrides Sub draw(gr As System.Drawing.Graphics)
        MyBase.draw(gr)

        If buttonUpResource = "" Then
            Dim path As New System.Drawing.Drawing2D.GraphicsPath
            Dim arc As Integer = 6
            Dim sf As New StringFormat()

            sf.Alignment = StringAlignment.Center
            sf.LineAlignment = StringAlignment.Center

            ' Four quarter arcs of diameter 6 trace the corners clockwise from the top-left, and
            ' the final line closes the left edge.
            path.AddArc(MyBase.Bounds.X, MyBase.Bounds.Y, arc, arc, 180, 90)
            path.AddArc(MyBase.Bounds.X + MyBase.Bounds.Width - arc, MyBase.Bounds.Y, arc, arc, 270, 90)
            path.AddArc(MyBase.Bounds.X + MyBase.Bounds.Width - arc, MyBase.Bounds.Y + MyBase.Bounds.Height - arc, arc, arc, 0, 90)
            path.AddArc(MyBase.Bounds.X, MyBase.Bounds.Y + MyBase.Bounds.Height - arc, arc, arc, 90, 90)
            path.AddLine(MyBase.Bounds.X, MyBase.Bounds.Y + MyBase.Bounds.Height - arc, MyBase.Bounds.X, CInt(MyBase.Bounds.Y + (arc / 2)))

            Dim fill, textBrush As SolidBrush
            ' Off uses dark fills with light text; on uses the select fills with dark text. A
            ' hover brightens either fill.
            If Value = False Then
                If mouseHover Then
                    fill = uiElements.PanelDim
                Else
                    fill = uiElements.ContentDark
                End If
                textBrush = uiElements.LightText
            Else
                If mouseHover Then
                    fill = uiElements.ControlSelect
                Else
                    fill = uiElements.ControlSelectDim
                End If
                textBrush = uiElements.DarkText
            End If

            gr.FillPath(fill, path)
            gr.DrawPath(uiElements.Shadow, path)
            gr.DrawString(MyBase.Name, uiElements.standardFont, textBrush, MyBase.Bounds, sf)
            path.Dispose()
            sf.Dispose()
        Else
            ' Only buttonUpResource is checked, so the down image is shown whenever an up image is
            ' set.
            If Value = True Then
                addEmbeddedImage(buttonDownResource, Bounds, gr)
            Else
                addEmbeddedImage(buttonUpResource, Bounds, gr)
            End If
        End If
    End Sub

    Private Sub uiToggle_MouseDown(sender As Object, e As MouseEventArgs) Handles Me.MouseDown
        ' The value flips on press, not on release.
        If MyBase.Bounds.Contains(e.Location) And MyBase.Enabled = True And MyBase.Visible = True Then
            buttonDown = True
            Value = Not Value
            MyBase.Parent.Invalidate(MyBase.Bounds)
        End If
    End Sub

    Private Sub uiToggle_MouseUp(sender As Object, e As MouseEventArgs) Handles Me.MouseUp
        If MyBase.Enabled = True And MyBase.Visible = True Then
            If buttonDown Then
                buttonDown = False
                MyBase.Parent.Invalidate(MyBase.Bounds)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Set the control's value without firing the toggled event
    ''' </summary>
    Public Sub setValueSilently(ByVal val As Boolean)
        ' Skips both toggled and PassValue, but still repaints.
        _value = val
        MyBase.Parent.Invalidate(MyBase.Bounds)
    End Sub


    Public Sub addEmbeddedImage(ByVal name As String, ByVal bounds As Rectangle, ByVal gr As Graphics)
        ' The resource is looked up as Valnevo. plus the name. A name that is not embedded gives
        ' no stream, and then nothing is drawn.
        Using stream As System.IO.Stream = System.Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream("Valnevo." + name)
            If stream Is Nothing Then Return
            Using image As System.Drawing.Image = New System.Drawing.Bitmap(stream)
                gr.DrawImage(image, bounds)
            End Using
        End Using
    End Sub

    Public Overrides Sub ControlLayout()

    End Sub
End Class
