''' <summary>
''' Shows a header with an effects-menu button above a scrollable stack of buttons, one for each
''' pinned effect path. Every change to PinnedEffectList is pushed into buttonStack through setList,
''' and getState/setState save and restore the list as "PinnedEffect" name/value pairs. Clicking a
''' pinned button, or picking a path in the selection dialog, raises EffectSelected with the path
''' prefixed by "effects\". If the dialog returns an effect object, EffectApplied is raised instead.
''' Scrolling and resizing move the stack below the header and switch the vertical scroll bar on or
''' off.
''' </summary>
Public Class EffectsPanel
    Inherits Container
    ''' <summary>
    ''' Holds only a path, and ToString drops folder and extension, so "fx\Glow.xml" gives "Glow".
    ''' </summary>
    Private PinnedEffectList As New List(Of PinnedEffectData) : Private Structure PinnedEffectData
        Dim Path As String

        Public Overrides Function ToString() As String
            Return IO.Path.GetFileNameWithoutExtension(Path)
        End Function
    End Structure
    ''' <summary>
    ''' Pixel layout: effectsButton sits at x = spacing*4 = 20, y = 5, and the stack starts at
    ''' headerHeight + spacing = 40.
    ''' </summary>
    Dim buttonWidth As Integer = 80, buttonHeight As Integer = 25, spacing As Integer = 5
    Dim selectedEffect As PinnedEffectData, headerHeight As Integer = 35
    Dim bindingPath As New BindingPath("Effects Panel")
    Dim WithEvents effectsButton As New ButtonControl(Me, bindingPath.Append("Effects Menu"))

    Public Event EffectSelected(ByVal path As String, ByVal name As String)
    Public Event EffectApplied(ByVal ef As Effect)

    Dim pinMenu As New ContextMenuStrip

    Dim model As ShowData
    Public Sub New(ByVal sm As ShowData)
        InitializeComponent()

        model = sm

        ContainerType = PanelTypes.EffectPanel
        SetStyle(ControlStyles.ResizeRedraw, True) : SetStyle(ControlStyles.DoubleBuffer, True) : SetStyle(ControlStyles.AllPaintingInWmPaint, True)

        pinMenu.Items.Add("Unpin")
        ' Index 0 is the Unpin item because it is the only item added to the menu.
        AddHandler pinMenu.Items(0).Click, AddressOf unPinEffect

        effectsButton.Bounds = New Rectangle(spacing * 4, spacing, buttonWidth, buttonHeight)
        effectsButton.Name = "Effects Menu" : effectsButton.tooltip = "Manage effects library."
        ' unPinEffect removes whatever item buttonStack reports as contextItem when this menu is
        ' used.
        buttonStack.buttonContextMenu = pinMenu

        uiControls.Add(buttonStack)
        uiControls.Add(effectsButton)

        ignoreAutoRedraw = True
    End Sub
    ''' <summary>
    ''' Writes one pair per pinned effect in list order, so two pins give two "PinnedEffect" pairs.
    ''' </summary>
    Public Overrides Function getState() As List(Of nameValuePair)
        Dim a As New List(Of nameValuePair)
        For Each b In PinnedEffectList
            Dim d As New nameValuePair : With d
                .name = "PinnedEffect"
                .value = b.Path
            End With
            a.Add(d)
        Next
        Return a
    End Function
    Public Overrides Sub setState(ByVal state As List(Of nameValuePair))
        ' Clearing first makes restore replace the list rather than append to it. Pairs with other
        ' names are ignored, and pinEffect runs with save False, so restoring does not call
        ' saveData.
        PinnedEffectList.Clear()

        For Each st In state
            If st.name = "PinnedEffect" Then
                pinEffect(st.value)
            End If
        Next
        buttonStack.setList(PinnedEffectList)
    End Sub

    ''' <summary>
    ''' Duplicate paths are not checked, so pinning the same path twice adds two buttons.
    ''' </summary>
    Private Sub pinEffect(ByVal path As String, Optional ByVal save As Boolean = False)
        Dim newEffect As New PinnedEffectData
        newEffect.Path = path

        PinnedEffectList.Add(newEffect)
        buttonStack.setList(PinnedEffectList)
        If save Then saveData("Effect Pinned", FileIO.saveType.ui)
        Invalidate()
    End Sub
    Private Sub unPinEffect(ByVal sender As Object, ByVal e As EventArgs)
        If Not IsNothing(selectedEffect) Then
            ' Remove matches by structure field equality and removes only the first entry with the
            ' same path.
            PinnedEffectList.Remove(buttonStack.contextItem)
            buttonStack.setList(PinnedEffectList)
            saveData("Effect Unpinned", FileIO.saveType.ui)
        End If
        Invalidate()
    End Sub


    Private Sub effectClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        If e.Button = Windows.Forms.MouseButtons.Left Then
            For Each effectControl In PinnedEffectList
            Next
        End If
    End Sub
    Private Sub effectMouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        For Each effectControl In PinnedEffectList
        Next
    End Sub


    Private Sub ScrollChange(ByVal dir As Windows.Forms.Orientation, ByVal scrollPos As Integer) Handles MyBase.ScrollChanged
        If dir = Windows.Forms.Orientation.Vertical Then
            ' Shifts the stack up by the scroll offset, so scrollPos 100 puts its Y at 40 - 100 =
            ' -60.
            buttonStack.Y = headerHeight + spacing - vScrollBar.scrollPos
            buttonStack.Control_Resize(Me, New EventArgs)
        End If
    End Sub

    Private Sub effectPanel_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles Me.Paint
        e.Graphics.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias

        ' The header is painted after the stack, so scrolled buttons pass underneath it.
        ' effectsButton is painted last, on top of the header.
        e.Graphics.Clear(uiElements.PanelDim.Color)
        buttonStack.draw(e.Graphics)

        e.Graphics.FillRectangle(uiElements.PanelLight, New Rectangle(0, 0, Me.Width, headerHeight))
        Using headerPen As New Pen(uiElements.ContentDark, 1)
            e.Graphics.DrawLine(headerPen, New Point(Bounds.X, headerHeight), New Point(Bounds.Right, headerHeight))
        End Using
        effectsButton.draw(e.Graphics)

        MyBase.container_Paint(sender, e)
    End Sub
    Private Sub effectPanel_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize
        ' Resize puts the stack back at its unscrolled position and stretches it to the panel
        ' width.
        buttonStack.Y = headerHeight + spacing
        buttonStack.Width = Me.Bounds.Width
        container_Resize(sender, e)

        ' The scroll bar is enabled only when the stack's bottom goes past the panel's bottom. Its
        ' Max is then that bottom coordinate.
        If buttonStack.Bounds.Bottom > Me.Bounds.Bottom Then
            vScrollBar.enabled = True
            vScrollBar.Max = buttonStack.Bounds.Bottom
        Else
            vScrollBar.enabled = False
        End If
        Invalidate()
    End Sub

    Private Sub buttonStack_ButtonClicked(ByVal sender As Object, ByVal e As MouseEventArgs) Handles buttonStack.ButtonClicked
        If e.Button = Windows.Forms.MouseButtons.Left Then
            ' sender is the clicked stack item, so it is cast back to the pinned entry to read its
            ' path.
            Dim effectPath = CType(sender, PinnedEffectData)

            RaiseEvent EffectSelected("effects\" + effectPath.Path, IO.Path.GetFileNameWithoutExtension(effectPath.Path))
        End If
    End Sub

#Region "buttons"
    Private WithEvents buttonStack As New ButtonStackControl(Of PinnedEffectData)(Me, bindingPath.Append("Pinned Effects"))
    Dim effects As New List(Of EffectData)

    Private Sub effectsButton_MouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles effectsButton.MouseClick
        ' Attaching pinEffect lets pins made inside the dialog show in the stack at once. Using
        ' disposes the dialog on exit.
        Using effectBrowser As New EffectSelectionDialog(model)
        AddHandler effectBrowser.pinEffect, AddressOf pinEffect
        If effectBrowser.ShowDialog() = Windows.Forms.DialogResult.OK Then
            ' A returned effect object takes precedence. Otherwise EffectSelected is raised only
            ' for a non-empty path, so an empty path raises nothing.
            If Not effectBrowser.applyEffect Is Nothing Then
                RaiseEvent EffectApplied(effectBrowser.applyEffect)
            Else
                If effectBrowser.effectPath.Length > 0 Then RaiseEvent EffectSelected("effects\" + effectBrowser.effectPath, effectBrowser.effectName)
            End If
        End If
        End Using
    End Sub
#End Region
End Class
