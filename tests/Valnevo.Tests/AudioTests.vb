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
        Dim model As ShowData = NewShow("AudioDrop")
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
        Dim model As ShowData = NewShow("AudioPlay")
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

    ''' <summary>
    ''' A show as the program starts one, on a new cuelist of the given name.
    ''' </summary>
    Private Shared Function NewShow(cuelist As String) As ShowData
        ' The show's background workers run for the program's life: with no synchronization
        ' context, xunit does not wait for them to end.
        Threading.SynchronizationContext.SetSynchronizationContext(Nothing)
        IO.Directory.CreateDirectory(Common.App_Data() & "show\cues\")
        IO.Directory.CreateDirectory(Common.App_Data() & "addons\")
        Dim files As New FileIO(Nothing)
        Dim model As New ShowData(files)
        Container.showFiles = files
        model.addCuelist(cuelist & Guid.NewGuid.ToString("N"))
        ' The new cuelist is rebuilt in the background, and the rebuild sets the show time again.
        WaitFor(Function() Not model.cues.rebuilding)
        Return model
    End Function

    ''' <summary>
    ''' Writes a 16-bit stereo 8 kHz WAV of a 440 Hz tone to a new file in App_Data.
    ''' </summary>
    Private Shared Function WriteWav(seconds As Integer) As String
        Dim path As String = Common.App_Data() & Guid.NewGuid.ToString("N") & ".wav"
        Dim frames As Integer = 8000 * seconds
        Using writer As New IO.BinaryWriter(IO.File.Create(path))
            writer.Write(Text.Encoding.ASCII.GetBytes("RIFF"))
            writer.Write(36 + frames * 4)
            writer.Write(Text.Encoding.ASCII.GetBytes("WAVEfmt "))
            writer.Write(16)
            writer.Write(CShort(1))
            writer.Write(CShort(2))
            writer.Write(8000)
            writer.Write(8000 * 4)
            writer.Write(CShort(4))
            writer.Write(CShort(16))
            writer.Write(Text.Encoding.ASCII.GetBytes("data"))
            writer.Write(frames * 4)
            For i As Integer = 0 To frames - 1
                Dim sample As Short = CShort(Math.Sin(2 * Math.PI * 440 * i / 8000) * 16000)
                writer.Write(sample)
                writer.Write(sample)
            Next
        End Using
        Return path
    End Function

    Private Shared Sub WaitFor(condition As Func(Of Boolean))
        Dim waited As Stopwatch = Stopwatch.StartNew()
        While Not condition() AndAlso waited.ElapsedMilliseconds < 5000
            Threading.Thread.Sleep(20)
        End While
        Assert.True(condition())
    End Sub

End Class
