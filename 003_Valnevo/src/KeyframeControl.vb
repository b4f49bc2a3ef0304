''' <summary>
''' Draws one keyframe as a diamond-shaped toggle and offers a right-click menu to delete the key or
''' select its time. Pressing the mouse inside the bounds flips Value, which raises toggled.
''' setValueSilently sets the state without raising it. The menu items raise Delete and
''' SelectKeyTime with this control as sender, so handlers reach the keyframe through keyObject.
''' setPosition centres the diamond horizontally on a given coordinate.
''' </summary>
Public Class KeyframeControl
    Inherits BaseControl

    Private buttonDown As Boolean
    Public buttonUpResource As String
    Public buttonDownResource As String

    Public bgColor As Color = Color.Gray


    Private _value As Boolean = False
    Private MenuStrip As New ContextMenuStrip()
    ''' <summary>
    ''' The keyframe this marker stands for. Handlers of the events read it from the sender.
    ''' </summary>
    Public keyObject As effectKeyframe

    Public Property Value As Boolean
        Get
            Return _value
        End Get
        Set(ByVal value As Boolean)
            _value = value
            ' Every assignment raises toggled, even when the value does not change.
            RaiseEvent toggled(Me, New EventArgs())
        End Set
    End Property

    Public Event toggled(ByVal sender As Object, ByVal e As EventArgs)
    Public Event Delete(ByVal sender As Object, ByVal e As EventArgs)
    Public Event SelectKeyTime(ByVal sender As Object, ByVal e As EventArgs)

    Sub New(ByVal owner As Container, ByVal keyframe As effectKeyframe, ByVal path As BindingPath)
        MyBase.New(owner, path)

        keyObject = keyframe
        MenuStrip.Items.Add("Delete")
        MenuStrip.Items.Add("Select Time")

        ' Handlers are attached by item index, so item 0 is Delete and item 1 is Select Time, in
        ' the order they were added above.
        AddHandler MenuStrip.Items(0).Click, AddressOf DeleteKey
        AddHandler MenuStrip.Items(1).Click, AddressOf SelectTime
    End Sub

    Public Overrides Sub draw(gr As Graphics)
        MyBase.draw(gr)
        Dim kgp As New Drawing2D.GraphicsPath()
        Dim bgp As New Drawing2D.GraphicsPath()

        Dim pnt(3) As Point
        Dim pnt2(3) As Point
        Dim f As New Size(Bounds.Width / 2, Bounds.Height / 2)

        ' The outer diamond joins the midpoints of the four edges. A 12x12 box at (0,0) gives
        ' (6,0), (12,6), (6,12) and (0,6).
        pnt(0) = New Point(Bounds.X + f.Width, Bounds.Y)
        pnt(1) = New Point(Bounds.Right, Bounds.Y + f.Height)
        pnt(2) = New Point(Bounds.X + f.Width, Bounds.Bottom)
        pnt(3) = New Point(Bounds.X, Bounds.Y + f.Height)

        kgp.AddPolygon(pnt)

        Dim b As SolidBrush

        If Not Value Then
            ' When the key is off, bgp stays empty, so the AntiqueWhite fill below draws nothing.
            b = uiElements.ControlSelectDim
        Else
            b = uiElements.ControlSelect

            ' The inner diamond moves each vertex inward by a quarter of the height. For 12x12
            ' that gives (6,3), (9,6), (6,9) and (3,6).
            Dim f2 As New Size(Bounds.Width / 4, Bounds.Height / 4)
            pnt2(0) = pnt(0) + New Size(0, f2.Height)
            pnt2(1) = pnt(1) + New Size(-f2.Height, 0)
            pnt2(2) = pnt(2) + New Size(0, -f2.Height)
            pnt2(3) = pnt(3) + New Size(f2.Height, 0)

            bgp.AddPolygon(pnt2)
        End If

        gr.FillPath(b, kgp)
        gr.FillPath(System.Drawing.Brushes.AntiqueWhite, bgp)
        gr.DrawPath(uiElements.Shadow, kgp)
        bgp.Dispose()
        kgp.Dispose()
    End Sub

    ''' <summary>
    ''' Sets the state without raising toggled, so an outside update is not reported back as a user
    ''' toggle.
    ''' </summary>
    Public Sub setValueSilently(ByVal val As Boolean)
        _value = val
    End Sub

    Public Sub setPosition(ByVal pos As Integer)
        ' Centres the control on pos. With width 12 and pos 100, X becomes 94.
        Dim f As Integer = Bounds.Width / 2
        X = pos - f
    End Sub

    Private Sub uiKeyframe_MouseDown(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseDown
        If Bounds.Contains(e.Location) And Enabled And Visible Then
            buttonDown = True
            ' Any mouse button pressed inside the bounds toggles the key, including the right
            ' press that opens the menu.
            Value = Not Value
            Parent.Invalidate(Bounds)
        End If
    End Sub

    Private Sub uiKeyframe_MouseUp(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseUp
        ' The menu opens on right-button release inside the bounds, at the click point mapped to
        ' screen coordinates through Parent.
        If Bounds.Contains(e.Location) And e.Button = Windows.Forms.MouseButtons.Right Then
            MenuStrip.Show(Parent.PointToScreen(e.Location))
        End If

        If Enabled And Visible And buttonDown Then
            buttonDown = False
            Parent.Invalidate(Bounds)
        End If
    End Sub

    Private Sub DeleteKey(sender As Object, e As EventArgs)
        RaiseEvent Delete(Me, e)
    End Sub

    Private Sub SelectTime(sender As Object, e As EventArgs)
        RaiseEvent SelectKeyTime(Me, e)
    End Sub

    ''' <summary>
    ''' The resource name is prefixed with "Valnevo.". GetManifestResourceStream returns Nothing
    ''' for an unknown name, and the Bitmap constructor then throws.
    ''' </summary>
    Public Sub addEmbeddedImage(ByVal name As String, bounds As Rectangle, ByVal gr As Graphics)
        Using stream As System.IO.Stream = System.Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream("Valnevo." + name)
            Using bmp As New Bitmap(stream)
                gr.DrawImage(bmp, bounds)
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' There are no children to arrange. Placement comes only from setPosition or X.
    ''' </summary>
    Public Overrides Sub ControlLayout()
    End Sub

End Class
