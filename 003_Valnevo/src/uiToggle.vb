' An on/off button drawn on its owning container. Each press inside its bounds flips Value; the
' setter raises toggled, and only the button's own region is repainted. draw either paints a
' rounded box with Name centred, coloured by state and hover, or draws the embedded image for the
' current state when buttonUpResource is set. setValueSilently changes the state without raising
' toggled.
Option Explicit On

Imports System.Drawing.Drawing2D
Imports System.Security.Permissions

Public Class uiToggle
    Inherits uiControl

    Public Sub New(ByVal owner As container)
        MyBase.new(owner)
    End Sub

    ''' <summary>
    ''' Raised on every assignment to Value, even when the new value equals the old one.
    ''' </summary>
    Public Event toggled(ByVal sender As Object, ByVal e As EventArgs)
    Dim buttonDown As Boolean
    ''' <summary>
    ''' An empty buttonUpResource selects the painted look; buttonDownResource is used only when
    ''' Value is True.
    ''' </summary>
    Public buttonUpResource As String
    Public buttonDownResource As String
    Public bgColor As Color = Color.Gray
    Private _value As Boolean = False

    Public Property Value() As Boolean
        Get
            Return _value
        End Get
        Set(ByVal value As Boolean)
            _value = value
            ' Raised unconditionally, so handlers that write Value back into this toggle trigger
            ' it again.
            RaiseEvent toggled(Me, New EventArgs)
        End Set
    End Property

    Public Overrides Sub draw(ByVal gr As System.Drawing.Graphics)
        MyBase.draw(gr)


        If buttonUpResource = "" Then
            Dim gp As GraphicsPath = New GraphicsPath
            Dim CornerSize As Integer = 6

            Dim sf As StringFormat = New StringFormat
            sf.Alignment = StringAlignment.Center
            sf.LineAlignment = StringAlignment.Center

            gp.AddArc(Bounds.X, Bounds.Y, CornerSize, CornerSize, 180, 90)
            gp.AddArc(Bounds.X + Bounds.Width - CornerSize, Bounds.Y, CornerSize, CornerSize, 270, 90)
            gp.AddArc(Bounds.X + Bounds.Width - CornerSize, Bounds.Y + Bounds.Height - CornerSize, CornerSize, CornerSize, 0, 90)
            gp.AddArc(Bounds.X, Bounds.Y + Bounds.Height - CornerSize, CornerSize, CornerSize, 90, 90)
            gp.AddLine(Bounds.X, Bounds.Y + Bounds.Height - CornerSize, Bounds.X, CInt(Bounds.Y + (CornerSize / 2)))

            Dim bgBrush As SolidBrush
            Dim fgBrush As SolidBrush

            ' When off, the background is PanelDim on hover and ContentDark otherwise, with light
            ' text. When on, it is ControlSelect on hover and ControlSelectDim otherwise, with
            ' dark text.
            If Not Value Then
                If mouseHover Then
                    bgBrush = uiElements.PanelDim
                Else
                    bgBrush = uiElements.ContentDark
                End If
                fgBrush = uiElements.LightText
            Else
                If mouseHover Then
                    bgBrush = uiElements.ControlSelect
                Else
                    bgBrush = uiElements.ControlSelectDim
                End If
                fgBrush = uiElements.DarkText
            End If

            gr.FillPath(bgBrush, gp)
            gr.DrawPath(uiElements.Shadow, gp)


            gr.DrawString(Name, uiElements.standardFont, fgBrush, Bounds, sf)
            sf.Dispose()
            gp.Dispose()

        Else
            If Value Then
                addEmbeddedImage(buttonDownResource, Bounds, gr)
            Else
                addEmbeddedImage(buttonUpResource, Bounds, gr)
            End If
        End If
    End Sub

    Private Sub uiToggle_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseDown
        ' The state flips on the press rather than the release; And evaluates all three
        ' conditions.
        If Bounds.Contains(e.Location) And enabled And Visible Then
            buttonDown = True

            Value = Not Value

            Parent.Invalidate(Bounds)
        End If
    End Sub

    Private Sub uiToggle_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseUp
        ' The release only clears buttonDown and repaints, because the value already changed on
        ' the press.
        If enabled And Visible And buttonDown Then
            buttonDown = False

            Parent.Invalidate(Bounds)
        End If
    End Sub

    ''' <summary>
    ''' Updates the state and repaints without raising toggled, for code that sets the display from
    ''' outside without triggering its own handlers.
    ''' </summary>
    Public Sub setValueSilently(ByVal val As Boolean)
        _value = val
        Parent.Invalidate(bounds)
    End Sub


    Public Sub addEmbeddedImage(ByVal name As String, ByVal bounds As System.Drawing.Rectangle, ByVal gr As System.Drawing.Graphics)
        Dim assemblyResources As System.Reflection.Assembly = System.Reflection.Assembly.GetExecutingAssembly()
        ' Resource names carry the Valnevo prefix. A missing resource gives no stream, and the
        ' Bitmap constructor then throws. The image is decoded again on every draw.
        Using imageStream As IO.Stream = assemblyResources.GetManifestResourceStream("Valnevo." & name)
            Using img As New System.Drawing.Bitmap(imageStream)
                gr.DrawImage(img, bounds)
            End Using
        End Using
    End Sub

End Class
