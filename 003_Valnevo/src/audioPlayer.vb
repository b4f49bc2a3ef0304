' Plays one audio file at a time through CSCore inside a panel, with buttons to load, play or
' pause, and stop, plus a fader for seeking. The constructor registers the four controls with the
' base container, and every paint places them again and syncs the fader to the playback position.
' Files arrive through a dialog or a drag and drop, and both paths end in loadAudio. That method
' swaps the shared audioSource and initializes the shared output with it. The seek handler writes
' the position back to the source.
Imports CSCore
Imports CSCore.SoundOut
Imports CSCore.Codecs
Public Class audioPlayer
    Inherits Valnevo.container

    Dim spacing As Integer = 5
    Dim buttonWidth As Integer = 32
    Dim buttonHeight As Integer = 32

    Dim progressFader As New uiFader(Me)
    Dim playAudioButton As New uiButton(Me)
    Dim stopAudioButton As New uiButton(Me)
    Dim loadAudioButton As New uiButton(Me)

    ''' <summary>
    ''' Holds -1 until a file is loaded; buildAudioPlayer skips the position update while it still
    ''' holds -1.
    ''' </summary>
    Dim audioLength As Double = -1
    Dim audioSource As IWaveSource
    Dim output As ISoundOut

    <System.Diagnostics.DebuggerNonUserCode()> _
    Public Sub New(ByVal container As System.ComponentModel.IContainer)
        Me.New()

        If container IsNot Nothing Then
            container.Add(Me)
        End If
    End Sub
    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        ContainerType = PanelTypes.AudioPlayer

        ' Layout is recomputed in Paint, so resizing must trigger a repaint, and double buffering
        ' avoids flicker from those repaints.
        SetStyle(ControlStyles.ResizeRedraw, True)
        SetStyle(ControlStyles.DoubleBuffer, True)
        SetStyle(ControlStyles.AllPaintingInWmPaint, True)

        uiControls.Add(progressFader)
        uiControls.Add(playAudioButton)
        uiControls.Add(stopAudioButton)
        uiControls.Add(loadAudioButton)

        ' These bounds are placeholders; buildAudioPlayer sets the real ones on every paint.
        progressFader.Bounds = New Rectangle(0, 0, 30, 30)
        loadAudioButton.Bounds = New Rectangle(0, 0, 30, 30)
        playAudioButton.Bounds = New Rectangle(0, 0, 30, 30)
        stopAudioButton.Bounds = New Rectangle(0, 0, 30, 30)

        loadAudioButton.Name = "Load"
        playAudioButton.Name = "Play"
        stopAudioButton.Name = "Stop"

        loadAudioButton.tooltip = "Load an audio file."
        playAudioButton.tooltip = "Start or pause playback."
        stopAudioButton.tooltip = "Stop playback."

        progressFader.Enabled = False
        progressFader.showValueText = False
        progressFader.tooltip = "Seek to desired time."

        playAudioButton.buttonUpResource = "btnPlay.png"
        playAudioButton.buttonDownResource = "btnPlay_down.png"
        stopAudioButton.buttonUpResource = "btnStop.png"
        stopAudioButton.buttonDownResource = "btnStop_down.png"
        loadAudioButton.buttonUpResource = "btnFolder.png"
        loadAudioButton.buttonDownResource = "btnFolder_down.png"

        AddHandler progressFader.ValueChanged, AddressOf progressChanged
        AddHandler playAudioButton.MouseClick, AddressOf playAudioClick
        AddHandler stopAudioButton.MouseClick, AddressOf stopAudioClick
        AddHandler loadAudioButton.MouseClick, AddressOf loadAudioClick

        Me.ignoreAutoRedraw = False

        ' One output is created for the panel's lifetime; loadAudio initializes this same object
        ' again for each new source instead of creating another.
        Me.output = CSCoreAudioProvider.GetSoundOut()

        Me.AllowDrop = True
    End Sub
    ''' <summary>
    ''' The value is a fraction of the track length, and TimeSpan counts 100 ns ticks, so seconds
    ''' times 10,000,000 gives ticks; for example, 0.5 of a 120 s track is 60 s, or 600,000,000
    ''' ticks.
    ''' </summary>
    Private Sub progressChanged(sender As Object, value As Double)
        If Not IsNothing(audioSource) Then
            audioSource.SetPosition(New TimeSpan(value * audioLength * 10000000))
            If output.PlaybackState <> PlaybackState.Playing Then output.Pause()
        End If
    End Sub
    ''' <summary>
    ''' Does nothing until a file is loaded; the button shows the action of the next click, a pause
    ''' icon while playing and a play icon otherwise.
    ''' </summary>
    Private Sub playAudioClick(sender As Object, e As EventArgs)
        If Not IsNothing(audioSource) Then
            If output.PlaybackState = PlaybackState.Playing Then
                output.Pause()
                playAudioButton.buttonUpResource = "btnPlay.png"
                playAudioButton.buttonDownResource = "btnPlay_down.png"
            Else
                output.Play()
                playAudioButton.buttonUpResource = "btnPause.png"
                playAudioButton.buttonDownResource = "btnPause_down.png"
            End If
        End If
    End Sub
    ''' <summary>
    ''' Rewinding to zero makes the next Play start from the beginning; the output is stopped even
    ''' when no file is loaded.
    ''' </summary>
    Private Sub stopAudioClick(sender As Object, e As EventArgs)
        output.Stop()
        If Not IsNothing(audioSource) Then audioSource.SetPosition(TimeSpan.Zero)
        playAudioButton.buttonUpResource = "btnPlay.png"
        playAudioButton.buttonDownResource = "btnPlay_down.png"
    End Sub
    Private Sub loadAudioClick(sender As Object, e As EventArgs)
        Dim loadDialog As New OpenFileDialog

        loadDialog.Filter = "Audio Files|*.mp3;*.wav;*.wma;*.flac;*.aac;*.ac3|" + _
                            "MP3 (*.mp3)|*.mp3|" + _
                            "Wave (*.wav)|*.wav|" + _
                            "Windows Media Audio (*.wma)|*.wma|" + _
                            "Free Lossless Audio Codec (*.flac)|*.flac|" + _
                            "Advanced Audio Coding (*.aac)|*.aac|" + _
                            "Dolby AC-3 (*.ac3)|*.ac3"

        If loadDialog.ShowDialog = DialogResult.OK Then
            loadAudio(loadDialog.FileName)
        End If
    End Sub
    ''' <summary>
    ''' The new source is opened before anything is torn down, so if opening throws, the current
    ''' source and output are left as they were. Output is stopped before the old source it reads
    ''' from is disposed.
    ''' </summary>
    Private Sub loadAudio(ByVal file As String)
        Dim newSource As IWaveSource = CSCoreAudioProvider.GetSoundSource(file)
        If Not output.PlaybackState = PlaybackState.Stopped Then output.Stop()
        If Not IsNothing(audioSource) Then audioSource.Dispose()
        audioSource = newSource
        output.Initialize(audioSource)
        ' Length in seconds, the divisor for the fader fraction in buildAudioPlayer and the
        ' multiplier in progressChanged.
        audioLength = audioSource.GetLength().TotalSeconds
        progressFader.Enabled = True
        playAudioButton.buttonUpResource = "btnPlay.png"
        playAudioButton.buttonDownResource = "btnPlay_down.png"
    End Sub
    Private Sub cueControls_Paint(sender As Object, e As PaintEventArgs) Handles Me.Paint
        Try
            e.Graphics.Clear(uiElements.PanelLight.Color)
            e.Graphics.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
            ' Controls are positioned before the base paint draws them, so they use this frame's
            ' size.
            buildAudioPlayer()
            Call MyBase.container_Paint(sender, e)
        Catch : End Try
    End Sub
    Private Sub buildAudioPlayer()
        ' Places load at 5% of the width and ends stop at 95%, with play one spacing left of stop
        ' and the fader filling the gap; for example, Width 400 and Height 40 give load x 20, stop
        ' x 348, play x 311, and a fader from x 57 with width 249, all buttons at y 4.
        loadAudioButton.Bounds = New Rectangle(Width * 0.05, Height / 2 - buttonHeight / 2, ' X Y
                                               buttonWidth, buttonHeight)               ' Width Height

        stopAudioButton.Bounds = New Rectangle(CInt(Width * 0.95) - buttonWidth, ' X
                                               loadAudioButton.Bounds.Y, ' Y
                                               buttonWidth, buttonHeight) ' Width Height

        playAudioButton.Bounds = New Rectangle(stopAudioButton.Bounds.X - (buttonWidth + spacing), ' X
                                               loadAudioButton.Bounds.Y, ' Y
                                               buttonWidth, buttonHeight) ' Width Height

        progressFader.Bounds = New Rectangle(loadAudioButton.Bounds.Right + spacing, ' X
                                             Height / 2 - 8, ' Y
                                             playAudioButton.Bounds.X - (loadAudioButton.Bounds.Right + spacing + spacing), 16) ' Width Height

        ' Once loaded, the fader shows the position as a 0 to 1 fraction, and its Name carries the
        ' time as text.
        If audioLength > -1 Then
            Dim curPos As TimeSpan = audioSource.GetPosition

            progressFader.Value = curPos.TotalSeconds / audioLength
            progressFader.Name = secondsToHMS(curPos.TotalSeconds)
        End If

        ' Resets the icon when playback is no longer running, for example after the track reaches
        ' its end.
        If Not output.PlaybackState = PlaybackState.Playing Then
            playAudioButton.buttonUpResource = "btnPlay.png"
            playAudioButton.buttonDownResource = "btnPlay_down.png"
        End If
    End Sub
    ''' <summary>
    ''' Accepts the drag only if every path has a supported extension, compared in lowercase; one
    ''' other file rejects the whole drag.
    ''' </summary>
    Private Sub AudioPlayer_DragEnter(sender As Object, e As System.Windows.Forms.DragEventArgs) Handles Me.DragEnter
        If e.Data.GetDataPresent(DataFormats.FileDrop) Then
            Dim filePaths() As String = e.Data.GetData("FileDrop", False)

            Dim state As Boolean = True

            For file = 0 To filePaths.Length - 1
                Select Case IO.Path.GetExtension(filePaths(file)).ToLowerInvariant()
                    Case ".mp3", ".wav", ".wma", ".flac", ".ac3", ".aac"

                    Case Else
                        state = False
                End Select
            Next

            If state = True Then
                e.Effect = DragDropEffects.All
            Else
                e.Effect = DragDropEffects.None
            End If
        Else
            e.Effect = DragDropEffects.None
        End If
    End Sub

    Private Sub AudioPlayer_DragDrop(sender As Object, e As System.Windows.Forms.DragEventArgs) Handles Me.DragDrop
        Dim filePaths() As String = e.Data.GetData("FileDrop", False)
        Dim startTime As Double = timeHandler.time

        ' Only the first dropped file is loaded, even when several pass the DragEnter check.
        loadAudio(filePaths(0))
    End Sub
End Class
