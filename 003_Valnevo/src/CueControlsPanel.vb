' A horizontal control strip for a cue timeline: previous, reverse, play, pause and next buttons,
' then add-audio, add-cue, update-cue and delete buttons, a crossfade toggle and a fade-time text
' box. Each control is built with this panel as owner and a binding path under the panel's own
' path, then registered in uiControls by the parameterless constructor. Button clicks and the
' toggle are turned into a single buttonPress event carrying a buttonType value, and text edits
' become fadeTimeChange with a Double. Every Resize re-runs buildButtons, so positions always
' follow the current Width and Height, and painting clears the background before handing off to
' container_Paint.
Partial Public Class CueControlsPanel : Inherits Container
    ''' <summary>
    ''' Root path for the panel; every child control's path is this path with the control's label
    ''' appended.
    ''' </summary>
    Dim bindingPath As New BindingPath("Cue Controls Panel")

    Private WithEvents btnAddCue As New ButtonControl(Me, bindingPath.Append("Add Cue"))
    Private WithEvents btnUpdateCue As New ButtonControl(Me, bindingPath.Append("Update Cue"))
    Private WithEvents btnAddAudio As New ButtonControl(Me, bindingPath.Append("Add Audio"))
    Private WithEvents btnDelete As New ButtonControl(Me, bindingPath.Append("Delete"))
    Private WithEvents btnPlay As New ButtonControl(Me, bindingPath.Append("Play"))
    Private WithEvents btnReverse As New ButtonControl(Me, bindingPath.Append("Reverse"))
    Private WithEvents btnPause As New ButtonControl(Me, bindingPath.Append("Pause"))
    Private WithEvents btnNext As New ButtonControl(Me, bindingPath.Append("Next Cue"))
    Private WithEvents btnPrev As New ButtonControl(Me, bindingPath.Append("Previous Cue"))
    Private WithEvents btnCrossfade As New ToggleControl(Me, bindingPath.Append("Crossfade"))

    ''' <summary>
    ''' Pixel gap between neighbouring buttons in buildButtons; wider 15-pixel gaps between groups
    ''' are written out there.
    ''' </summary>
    Dim spacing As Integer = 5
    Dim buttonSize As New Size(32, 32)
    Dim audio As New libZPlay.ZPlay

    Private WithEvents txtFadeTime As New TextBoxControl(Me, bindingPath.Append("Fade Time"))

    Dim crossFade As Boolean = True

    ''' <summary>
    ''' Values carried by buttonPress so a listener can tell which control fired without handling
    ''' each button itself.
    ''' </summary>
    Enum buttonType
        PlayButton = 0
        ReverseButton = 1
        PauseButton = 2
        NextCue = 3
        PreviousCue = 4
        AddCue = 5
        AddAudio = 6
        UpdateCue = 7
        [Delete] = 8
        Crossfade = 9
    End Enum

    Event buttonPress(b As buttonType)

    ''' <summary>
    ''' Raised with the fade time converted from the text box; an empty box is reported as 0.
    ''' </summary>
    Event fadeTimeChange(t As Double)

    <System.Diagnostics.DebuggerNonUserCode()> _
    Public Sub New(ByVal container As System.ComponentModel.IContainer)
        ' MyClass.New runs this class's parameterless constructor, so designer-created panels get
        ' the same controls and styles before being added to the container.
        MyClass.New()

        'Required for Windows.Forms Class Composition Designer support
        If (container IsNot Nothing) Then
            container.Add(Me)
        End If

    End Sub

    Public Sub New()
        MyBase.New()
        InitializeComponent()

        ' Placeholder bounds only; buildButtons overwrites them on the first Resize.
        txtFadeTime.Bounds = New Rectangle(0, 0, 100, 50)
        txtFadeTime.Name = "3.0"
        txtFadeTime.NumericOnly = True
        uiControls.add(txtFadeTime)
        txtFadeTime.tooltip = "Crossfade duration."

        ContainerType = Valnevo.Container.PanelTypes.CueControls
        ' ResizeRedraw repaints the whole panel when it changes size, and DoubleBuffer with
        ' AllPaintingInWmPaint draws off screen in one pass to cut flicker while the layout moves.
        Me.SetStyle(ControlStyles.ResizeRedraw, True)
        Me.SetStyle(ControlStyles.DoubleBuffer, True)
        Me.SetStyle(ControlStyles.AllPaintingInWmPaint, True)
        ignoreAutoRedraw = True

        ' Each button gets an up image and a pressed image; for the crossfade toggle the pair is
        ' the off and on image.
        btnAddCue.buttonUpResource = "btnAddCue.png"
        btnUpdateCue.buttonUpResource = "btnUpdate.png"
        btnAddAudio.buttonUpResource = "btnAddAudio.png"
        btnDelete.buttonUpResource = "btnDelete.png"
        btnPlay.buttonUpResource = "btnPlay.png"
        btnReverse.buttonUpResource = "btnReverse.png"
        btnPause.buttonUpResource = "btnPause.png"
        btnNext.buttonUpResource = "btnNext.png"
        btnPrev.buttonUpResource = "btnPrev.png"
        btnCrossfade.buttonUpResource = "btnCrossfade_off.png"

        btnAddCue.buttonDownResource = "btnAddCue_down.png"
        btnUpdateCue.buttonDownResource = "btnUpdate_down.png"
        btnAddAudio.buttonDownResource = "btnAddAudio_down.png"
        btnDelete.buttonDownResource = "btnDelete_down.png"
        btnPlay.buttonDownResource = "btnPlay_down.png"
        btnReverse.buttonDownResource = "btnReverse_down.png"
        btnPause.buttonDownResource = "btnPause_down.png"
        btnNext.buttonDownResource = "btnNext_down.png"
        btnPrev.buttonDownResource = "btnPrev_down.png"
        btnCrossfade.buttonDownResource = "btnCrossfade_on.png"

        btnAddCue.tooltip = "Add a new cue to the timeline."
        btnUpdateCue.tooltip = "Update the selected cue."
        btnAddAudio.tooltip = "Add an audio file to the timeline."
        btnDelete.tooltip = "Delete the selected cues, or audio. (Delete)"
        btnPlay.tooltip = "Start Playback. (Space Bar)"
        btnReverse.tooltip = "Play backwards. (Backspace)"
        btnPause.tooltip = "Pause playback."
        btnNext.tooltip = "Go to the next cue. (Right Arrow)"
        btnPrev.tooltip = "Go to previous cue. (Left Arrow)"
        btnCrossfade.tooltip = "Toggle crossfading on palette recalls, intensity changes, etc."

        ' Registration order here only builds the uiControls list; on-screen order comes from
        ' buildButtons.
        uiControls.add(btnAddCue)
        uiControls.add(btnUpdateCue)
        uiControls.add(btnAddAudio)
        uiControls.add(btnDelete)
        uiControls.add(btnPlay)
        uiControls.add(btnReverse)
        uiControls.add(btnPause)
        uiControls.add(btnNext)
        uiControls.add(btnPrev)
        uiControls.add(btnCrossfade)

        ' Crossfade starts switched on, matching the crossFade field's initial True.
        btnCrossfade.setValueSilently(True)

    End Sub

    Private Sub txtFadeTime_TextChanged(sender As Object, text As String) Handles txtFadeTime.TextChanged
        ' An empty string cannot convert to Double, so clearing the box reports 0 instead of
        ' attempting the conversion.
        If text = "" Then
            RaiseEvent fadeTimeChange(0)
        Else
            RaiseEvent fadeTimeChange(text)
        End If
    End Sub

    Private Sub cueControls_Paint(sender As Object, e As System.Windows.Forms.PaintEventArgs) Handles Me.Paint
        Try
            ' Background is cleared to the panel colour first so the base container painting draws
            ' over a fresh surface each time.
            e.Graphics.Clear(uiElements.PanelLight.Color)
            e.Graphics.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias


            container_Paint(sender, e)
        Catch

        End Try
    End Sub

    Private Sub buildButtons()
        ' Nine button widths plus spacing make the centred span; the crossfade toggle, text box
        ' and the two 15-pixel group gaps are not in this count.
        Dim buttonCount As Integer = 9
        ' "/" gives a Double that is rounded on assignment to Integer: with Width 600 the span is
        ' 9 × 37 = 333, (600 − 333) / 2 = 133.5, stored as 134.
        Dim margin As Integer = (Width - ((buttonCount * (buttonSize.Width + spacing)))) / 2
        ' Only the background image's height is used here, to centre it vertically; its X is
        ' replaced by the computed margin.
        Dim rect As Rectangle = uiElements.getImageBounds("Timeline-Buttons-BG.png")
        rect.X = margin
        rect.Y = ((Height - rect.Height) / 2)

        ' The row sits 10 pixels below the top of the centred background area, and every later
        ' button copies a Top that traces back to btnPrev, so all share one baseline.
        btnPrev.Bounds = New Rectangle(rect.Location + New Size(0, 10), buttonSize)
        btnReverse.Bounds = New Rectangle(New Point(btnPrev.Bounds.Right + spacing, btnPrev.Bounds.Top), buttonSize)
        btnPlay.Bounds = New Rectangle(New Point(btnReverse.Bounds.Right + spacing, btnReverse.Bounds.Top), buttonSize)
        btnPause.Bounds = New Rectangle(New Point(btnPlay.Bounds.Right + spacing, btnPlay.Bounds.Top), buttonSize)
        btnNext.Bounds = New Rectangle(New Point(btnPause.Bounds.Right + spacing, btnPause.Bounds.Top), buttonSize)

        ' A 15-pixel gap separates the transport group from the editing group that starts with
        ' add-audio.
        btnAddAudio.Bounds = New Rectangle(New Point(btnNext.Bounds.Right + 15, btnPause.Bounds.Top), buttonSize)
        btnAddCue.Bounds = New Rectangle(New Point(btnAddAudio.Bounds.Right + spacing, btnPrev.Bounds.Top), buttonSize)
        btnUpdateCue.Bounds = New Rectangle(New Point(btnAddCue.Bounds.Right + spacing, btnPlay.Bounds.Top), buttonSize)
        btnDelete.Bounds = New Rectangle(New Point(btnUpdateCue.Bounds.Right + spacing, btnPause.Bounds.Top), buttonSize)
        ' Another 15-pixel gap sets the crossfade toggle apart from the editing buttons.
        btnCrossfade.Bounds = New Rectangle(New Point(btnDelete.Bounds.Right + 15, btnPause.Bounds.Top), buttonSize)
        ' The text box sits just right of the toggle, 35 pixels wide, inset 3 pixels top and
        ' bottom so it is 6 pixels shorter than a button.
        txtFadeTime.Bounds = New Rectangle(btnCrossfade.Bounds.Right + spacing, btnCrossfade.Y + 3, 35, btnCrossfade.Height - 6)
    End Sub

    ''' <summary>
    ''' Each click handler below only translates its button into the matching buttonType; what the
    ''' action does is left to whoever handles buttonPress.
    ''' </summary>
    Private Sub btnAddAudio_MouseClick(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles btnAddAudio.MouseClick
        RaiseEvent buttonPress(buttonType.AddAudio)
    End Sub

    Private Sub btnAddCue_MouseClick(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles btnAddCue.MouseClick
        RaiseEvent buttonPress(buttonType.AddCue)
    End Sub

    ''' <summary>
    ''' Uses toggled rather than MouseClick, so buttonPress(Crossfade) follows the toggle's state
    ''' change; listeners must read that state themselves, since the event carries only the button
    ''' type.
    ''' </summary>
    Private Sub btnCrossfade_toggled(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnCrossfade.toggled
        RaiseEvent buttonPress(buttonType.Crossfade)
    End Sub

    Private Sub btnDelete_MouseClick(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles btnDelete.MouseClick
        RaiseEvent buttonPress(buttonType.Delete)
    End Sub

    Private Sub btnNext_MouseClick(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles btnNext.MouseClick
        RaiseEvent buttonPress(buttonType.NextCue)
    End Sub

    Private Sub btnPause_MouseClick(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles btnPause.MouseClick
        RaiseEvent buttonPress(buttonType.PauseButton)
    End Sub

    Private Sub btnPlay_MouseClick(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles btnPlay.MouseClick
        RaiseEvent buttonPress(buttonType.PlayButton)
    End Sub

    Private Sub btnPrev_MouseClick(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles btnPrev.MouseClick
        RaiseEvent buttonPress(buttonType.PreviousCue)
    End Sub

    Private Sub btnReverse_MouseClick(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles btnReverse.MouseClick
        RaiseEvent buttonPress(buttonType.ReverseButton)
    End Sub

    Private Sub btnUpdateCue_MouseClick(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles btnUpdateCue.MouseClick
        RaiseEvent buttonPress(buttonType.UpdateCue)
    End Sub

    ''' <summary>
    ''' Layout is recomputed on every size change; ResizeRedraw then repaints with the new
    ''' positions.
    ''' </summary>
    Private Sub CueControlsPanel_Resize(sender As Object, e As System.EventArgs) Handles Me.Resize
        buildButtons()
    End Sub
End Class
