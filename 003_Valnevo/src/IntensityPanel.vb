''' <summary>
''' One fader for the selected groups' Intensity. Moving it raises intensityChanged with the value
''' from 0 to 65535; the fader shows the hold frame while the last selected group has Intensity
''' under tracked override, and R releases the attribute. The panel is redrawn with the others, so
''' the fader follows a crossfade to the level it started.
''' </summary>
Public Class IntensityPanel
    Inherits Container

    Public Event intensityChanged(ByVal value As Integer, ByVal override As Boolean)
    Public Event releaseAttribute(ByVal attr As Integer)

    Private selectedGroups As List(Of Group)
    Private bindingPath As New BindingPath("Intensity Panel")
    Private WithEvents fader As New FaderControl(Me, bindingPath.Append("Intensity"))
    ''' <summary>
    ''' The fader fills the width less this share on each side, at most 30 px high.
    ''' </summary>
    Private drawPadding As Double = 0.05
    Private faderHeight As Integer = 30

    Sub New(ByVal selected As List(Of Group))
        InitializeComponent()
        ContainerType = PanelTypes.Intensity
        selectedGroups = selected

        fader.Name = "Intensity"
        fader.tooltip = "Intensity of the selected fixtures."
        uiControls.Add(fader)

        SetStyle(ControlStyles.ResizeRedraw, True)
        SetStyle(ControlStyles.DoubleBuffer, True)
        SetStyle(ControlStyles.AllPaintingInWmPaint, True)
    End Sub

    ''' <summary>
    ''' Fader values run 0 to 1 and the attribute 0 to 65535; a fader move is never an override.
    ''' </summary>
    Private Sub fader_ValueChanged(ByVal sender As Object, ByVal value As Double) Handles fader.ValueChanged
        RaiseEvent intensityChanged(CInt(value * 65535), False)
        Invalidate()
    End Sub

    ''' <summary>
    ''' R releases Intensity from the selected groups, as R does in the positioner. Home and End are
    ''' the fader's own (out and full).
    ''' </summary>
    Private Sub intensity_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyUp
        If e.KeyCode = Keys.R Then
            If selectedGroups.Count > 0 Then
                RaiseEvent releaseAttribute(AttributeRegistry.getIndex("Intensity"))
            End If
            e.Handled = True
        End If
    End Sub

    Private Sub intensity_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles Me.Paint
        Try
            e.Graphics.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
            e.Graphics.Clear(uiElements.PanelDim.Color)
            ' Value and hold frame come from the last group in the selection, as in the secondary
            ' attributes panel.
            If selectedGroups.Count > 0 AndAlso Not IsNothing(selectedGroups(selectedGroups.Count - 1)) Then
                Dim g As Group = selectedGroups(selectedGroups.Count - 1)
                Dim attr As Integer = AttributeRegistry.getIndex("Intensity")
                fader.Highlight = g.getOverrideData.getAttribute(attr).track
                fader.setValueSilently(g.getOutputValue(attr) / 65535)
            End If
            fader.draw(e.Graphics)
            MyBase.container_Paint(sender, e)
        Catch ex As Exception
            Log.logError(ex.Message, ex.StackTrace)
        End Try
    End Sub

    Private Sub intensity_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize
        Dim h As Integer = Math.Min(faderHeight, Math.Max(Height - 10, 1))
        fader.Bounds = New Rectangle(CInt(Width * drawPadding), CInt((Height - h) / 2), CInt(Width * (1 - drawPadding * 2)), h)
        Invalidate()
    End Sub
End Class
