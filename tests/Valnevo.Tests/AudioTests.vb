''' <summary>
''' Show audio: a file dropped on the timeline is loaded, saved with its cuelist and loaded back;
''' the transport plays it in step with the show time.
''' </summary>
Public Class AudioTests

    ''' <summary>
    ''' A timeline drop target whose drop the test can make.
    ''' </summary>
    Private Class DropTimeline
        Inherits TimelinePanel

        Public Sub New(sm As ShowData)
            MyBase.New(sm)
        End Sub

        Public Sub Drop(file As String, screenPoint As Point)
            Dim data As New DataObject(DataFormats.FileDrop, New String() {file})
            OnDragDrop(New DragEventArgs(data, 0, screenPoint.X, screenPoint.Y, DragDropEffects.All, DragDropEffects.All))
        End Sub
    End Class

    <Fact>
    Public Sub DroppedAudioIsSavedWithItsCuelistAndLoadsBackWithItsLength()
        NewAppData()
        Dim model As ShowData = NewShow()
        Dim wav As String = WriteWav(1)
        Using form As New Form With {.StartPosition = FormStartPosition.Manual, .Location = New Point(200, 150)}
            Dim timeline As New DropTimeline(model) With {.Left = 40, .Size = New Size(600, 300)}
            form.Controls.Add(timeline)
            form.Show()
            ' Dropped where the time scale begins, past the 170-pixel track labels, the track starts
            ' at 0.
            timeline.Drop(wav, timeline.PointToScreen(New Point(170, 100)))
            Assert.Equal(1, model.audioTracks.Count)
            Assert.Equal(0, model.audioTracks(0).getIn, 3)
            Assert.True(IO.File.Exists(IO.Path.ChangeExtension(wav, "wfm")))

            model.audioTracks(0).setLength(0.5)
            timeline.saveData("Audio In/Out Modified", FileIO.saveType.audio)
        End Using

        model.files.LoadCues(model.cues.path)
        Assert.Equal(wav, model.audioTracks(0).filePath)
        Assert.Equal(0.5, model.audioTracks(0).getLength, 3)
        Assert.False(model.audioTracks(0).isInvalid)
    End Sub

    <Fact>
    Public Sub TheTransportPlaysPausesAndSeeksTheAudio()
        NewAppData()
        Dim model As ShowData = NewShow()
        TimeHandler.time = 0
        model.api.cues.addAudio(WriteWav(12), 0)
        Dim track As AudioProvider = model.audioTracks(0)

        ' Drawing the waveform read the file to its end; playing starts it at the show time.
        model.transport.PlayPause()
        WaitFor(Function() track.isPlaying)
        WaitFor(Function() track.getPosition > 0.2 AndAlso Math.Abs(track.getPosition - TimeHandler.time) < 0.2)

        model.transport.setPosition(6, False)
        WaitFor(Function() track.getPosition > 6)

        model.transport.PlayPause()
        WaitFor(Function() Not track.isPlaying)
        Dim pausedAt As Double = track.getPosition
        Threading.Thread.Sleep(200)
        Assert.Equal(pausedAt, track.getPosition)
    End Sub

End Class
