' Draws a clickable button inside a parent container. It draws either a rounded rectangle with a
' centred caption and an optional embedded image, or only an embedded image when an up-image is
' set and the layout is Stretch. A mouse down inside the bounds sets a private pressed flag, and a
' global mouse up clears it. The flag's setter repaints the parent and publishes 1.0 or 0.0
' through the bindable Action property. Writing Action from outside goes the other way: it sets
' the pressed flag and raises synthetic mouse events at the button's centre.
Imports System.Reflection

Public Class ButtonControl : Inherits BaseControl

    'Interaction (Property for mouse down modifies another mouse-down property directly behind the scenes)
    Private _buttonDown As New Boolean
    ''' <summary>
    ''' Pressed state. Every write, even of an unchanged value, repaints the parent and pushes the
    ''' state through SetBindableProperty.
    ''' </summary>
    Private Property buttonDown As Boolean
        Get
            Return _buttonDown
        End Get
        Set(value As Boolean)
            _buttonDown = value
            Parent.Invalidate()
            If value Then
                SetBindableProperty("Action", 1.0)
            Else
                SetBindableProperty("Action", 0.0)
            End If
        End Set
    End Property

    Public Sub New(owner As Container, path As BindingPath)
        MyBase.New(owner, path)
        ' The caption is centred both horizontally and vertically within Bounds by default.
        Me.TextFormat.Alignment = StringAlignment.Center
        Me.TextFormat.LineAlignment = StringAlignment.Center
    End Sub

    'Appearance
    Private _font As Font = New Font("Arial", 8)
    Public Property Font As Font
        Get
            Return _font
        End Get
        Set(value As Font)
            _font = value
            Parent.Invalidate()
        End Set
    End Property

    Private _textFormat As StringFormat = New StringFormat()
    Public Property TextFormat As StringFormat
        Get
            Return _textFormat
        End Get
        Set(value As StringFormat)
            _textFormat = value
            Parent.Invalidate()
        End Set
    End Property

    ''' <summary>
    ''' Resource names are relative to the "Valnevo." prefix added in addEmbeddedImage. An empty up
    ''' name selects the drawn style, and an empty down name falls back to the up name when drawn.
    ''' </summary>
    Public buttonUpResource As String
    Public buttonDownResource As String

    Private _imageScaleMode As ImageLayout = ImageLayout.Stretch
    Public Property ImageScaleMode As ImageLayout
        Get
            Return _imageScaleMode
        End Get
        Set(value As ImageLayout)
            _imageScaleMode = value
            Parent.Invalidate()
        End Set
    End Property

    Public BackgroundColor As Color = uiElements.ContentLight.Color
    Public Overrides Sub draw(ByVal gr As Graphics)
        MyBase.draw(gr)

        ' For example, an up image "a.png" with Stretch takes the image-only branch, while the
        ' same image with Zoom gets the rounded body plus the zoomed image plus the caption.
        If buttonUpResource = "" Or ImageScaleMode <> ImageLayout.Stretch Then

            Dim path As Drawing2D.GraphicsPath = New Drawing2D.GraphicsPath
            ' Four 6-pixel corner arcs, which GraphicsPath joins with straight edges, plus a line
            ' back up the left side; for Bounds (10,20,100,30) the arcs sit at (10,20), (104,20),
            ' (104,44) and (10,44).
            Dim radius As Integer = 6
            path.AddArc(Bounds.X, Bounds.Y, radius, radius, 180, 90)
            path.AddArc(Bounds.X + Bounds.Width - radius, Bounds.Y, radius, radius, 270, 90)
            path.AddArc(Bounds.X + Bounds.Width - radius, Bounds.Y + Bounds.Height - radius, radius, radius, 0, 90)
            path.AddArc(Bounds.X, Bounds.Y + Bounds.Height - radius, radius, radius, 90, 90)
            path.AddLine(Bounds.X, Bounds.Y + Bounds.Height - radius, Bounds.X, CInt(Bounds.Y + (radius / 2)))

            Dim buttonBrush As SolidBrush
            Dim textBrush As SolidBrush
            If buttonDown = False Then
                If mouseHover Then
                    ' Hover lightens each channel by 10, clamped at 255, so an R of 250 becomes
                    ' 255.
                    buttonBrush = New SolidBrush(Color.FromArgb(Math.Min(255, BackgroundColor.R + 10), Math.Min(255, BackgroundColor.G + 10), Math.Min(255, BackgroundColor.B + 10)))
                Else
                    buttonBrush = New SolidBrush(BackgroundColor)
                End If
                textBrush = uiElements.LightText
            Else
                buttonBrush = uiElements.ControlSelect
                textBrush = uiElements.DarkText
            End If

            ' The outline is drawn before the fill, so the fill covers the inner half of the
            ' 2-pixel pen and the shadow path is drawn on top.
            Using outlinePen As New Pen(uiElements.ContentDark, 2)
                gr.DrawPath(outlinePen, path)
            End Using
            gr.FillPath(buttonBrush, path)
            ' Only brushes created above are disposed; the shared ControlSelect brush is left
            ' alone.
            If buttonBrush IsNot uiElements.ControlSelect Then buttonBrush.Dispose()
            gr.DrawPath(uiElements.Shadow, path)
            path.Dispose()

            If buttonUpResource <> "" Then
                ' The fallback is written into the field, so it persists for later draws.
                If buttonDownResource = "" Then buttonDownResource = buttonUpResource
                If buttonDown = True Then
                    addEmbeddedImage(buttonDownResource, Bounds, gr, ImageScaleMode)
                Else
                    addEmbeddedImage(buttonUpResource, Bounds, gr, ImageScaleMode)
                End If
            End If
            ' The caption text is the control's Name.
            gr.DrawString(Name, Font, textBrush, Bounds, TextFormat)
        Else
            'Custom Image button
            If buttonDownResource = "" Then buttonDownResource = buttonUpResource
            If buttonDown = True Then
                addEmbeddedImage(buttonDownResource, Bounds, gr, ImageScaleMode)
            Else
                addEmbeddedImage(buttonUpResource, Bounds, gr, ImageScaleMode)
            End If
        End If
    End Sub

    'Highlighting
    Protected Overrides Sub DrawHighlight(ByVal gr As Graphics)
        Dim path As Drawing2D.GraphicsPath = New Drawing2D.GraphicsPath
        Dim radius As Integer = 6
        path.AddArc(Bounds.X, Bounds.Y, radius, radius, 180, 90)
        path.AddArc(Bounds.X + Bounds.Width - radius, Bounds.Y, radius, radius, 270, 90)
        path.AddArc(Bounds.X + Bounds.Width - radius, Bounds.Y + Bounds.Height - radius, radius, radius, 0, 90)
        path.AddArc(Bounds.X, Bounds.Y + Bounds.Height - radius, radius, radius, 90, 90)
        path.AddLine(Bounds.X, Bounds.Y + Bounds.Height - radius, Bounds.X, CInt(Bounds.Y + (radius / 2)))

        ' Highlight opacity scales BindingHighlightValue to 0–255; for example, 0.5 gives an alpha
        ' of 128.
        Using highlightBrush As New SolidBrush(Color.FromArgb(CInt(255 * BindingHighlightValue), uiElements.ControlHighlight.Color)), highlightPen As New Pen(highlightBrush, 2)
            gr.DrawPath(highlightPen, path)
        End Using
        path.Dispose()
    End Sub

    'AutoSize
    Public Sub AutoSize()
        Dim padding As Integer = 10
        Dim textBounds As SizeF
        ' Measures with uiElements.standardFont rather than the Font property; for example, a
        ' 40×13 text gives a 50×23 size while keeping the current position.
        Using measureGraphics As Graphics = Parent.CreateGraphics
            textBounds = measureGraphics.MeasureString(Name, uiElements.standardFont)
        End Using
        Bounds = New Rectangle(Bounds.X, Bounds.Y, CInt(textBounds.Width) + padding, CInt(textBounds.Height) + padding)
    End Sub

    'Interaction
    Private Sub uiButton_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseDown
        ' A press only starts when the pointer is inside Bounds and the control is enabled and
        ' visible.
        If Bounds.Contains(e.Location) And Enabled And Visible = True Then
            buttonDown = True
        End If
    End Sub

    ''' <summary>
    ''' Handles the global mouse-up, so releasing anywhere ends a press that began on this button.
    ''' </summary>
    Private Sub uiButton_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles MyBase.GlobalMouseUp
        If Enabled And Visible = True And buttonDown = True Then
            buttonDown = False
        End If
    End Sub

    'Helpers
    Public Sub addEmbeddedImage(ByVal name As String, ByVal bounds As Rectangle, gr As Graphics, layout As ImageLayout)
        ' The resource name is prefixed with the "Valnevo." namespace.
        Dim buttonStream As System.IO.Stream = Assembly.GetExecutingAssembly.GetManifestResourceStream("Valnevo." & name)
        Dim buttonImage As New Bitmap(buttonStream)
        ' Zoom uses the smaller ratio to fit the whole image while keeping its aspect, then
        ' centres it: with bounds 100×40 and a 50×50 image, the ratios are 2 and 0.8, giving 40×40
        ' at X+30.
        Dim widthRatio As Double = bounds.Width / buttonImage.Width
        Dim heightRatio As Double = bounds.Height / buttonImage.Height

        Select Case layout
            Case ImageLayout.Zoom
                Dim drawLocation As Rectangle
                If widthRatio < heightRatio Then
                    drawLocation.Size = New Size(CInt(buttonImage.Width * widthRatio), CInt(buttonImage.Height * widthRatio))
                Else
                    drawLocation.Size = New Size(CInt(buttonImage.Width * heightRatio), CInt(buttonImage.Height * heightRatio))
                End If
                drawLocation.X = bounds.X + CInt((bounds.Width - drawLocation.Width) * 0.5)
                drawLocation.Y = bounds.Y + CInt((bounds.Height - drawLocation.Height) * 0.5)
                gr.DrawImage(buttonImage, drawLocation)
            ' Every other layout stretches the image to fill bounds.
            Case Else
                gr.DrawImage(buttonImage, bounds)
        End Select
        buttonImage.Dispose()
        buttonStream.Dispose()
    End Sub

    Public Overrides Sub ControlLayout()

    End Sub

    Private _action As Double
    <BindableInput()>
    <BindableOutput()>
    Public Property Action As Double
        Get
            Return _action
        End Get
        Set(value As Double)
            _action = value
            ' Synthetic left-click arguments at the button's centre, passed to the base mouse
            ' handlers.
            Dim args As New MouseEventArgs(MouseButtons.Left, 1, CInt(Bounds.X + (Bounds.Width / 2)), CInt(Bounds.Y + (Bounds.Height / 2)), 0)
            ' Values above 0.5 press the button; anything else releases it and also raises a
            ' click, so writing 0 counts as a completed click.
            If value > 0.5 Then
                buttonDown = True
                Control_MouseDown(Me, args)
            Else
                buttonDown = False
                Control_MouseUp(Me, args)
                Control_MouseClick(Me, args)
            End If
        End Set
    End Property

End Class
