' Plays one audio file through CSCore, wrapping a decoded wave source and an output device behind
' the base provider's play, pause, seek and position calls. InitializeAudioFile creates both
' objects, and most other members check isInvalid before touching them. A seek mutes the output
' and starts a 100 ms timer whose single tick restores the volume. GenerateWaveform reads the
' source in 200-byte blocks, writes one byte per block to a .wfm file beside the audio, then loads
' that file into waveformBytes.
Imports System.Timers
Imports CSCore

Public Class CSCoreAudioProvider
    Inherits AudioProvider
    Private audio As CSCore.IWaveSource
    Private output As CSCore.SoundOut.ISoundOut
    Private WithEvents timer As Timer

    Public Sub New(strPath As String, sm As ShowData, Optional startTime As Double = 0)
        MyBase.New(strPath, sm, startTime)

        timer = New Timer
        timer.Interval = 100
    End Sub

    Protected Overrides Function InitializeAudioFile(path As String) As Boolean
        Try
            Dim extension As String = IO.Path.GetExtension(path)
            Dim validExtensions() As String = {".mp3", ".wav", ".flac", ".aac", ".ac3", ".wma", ".m4a"}
            ' The extension comparison is case-sensitive, so "song.MP3" returns False without
            ' opening anything.
            If Not validExtensions.Contains(extension) Then
                Return False
            Else
                audio = GetSoundSource(path)
                output = GetSoundOut()
                output.Initialize(audio)
                Return True
            End If
        Catch
            ' Any exception while opening the codec or initialising the device is reported as
            ' False instead of being thrown.
            Return False
        End Try
    End Function

    Protected Overrides Sub GenerateWaveform(path As String)

        Dim sampleLength As Integer = 200
        Dim data(sampleLength - 1) As Byte
        Dim s() As String = path.Split(".")
        ' Replaces the text after the last dot with "wfm", e.g. "C:\show\song.mp3" becomes
        ' "C:\show\song.wfm"; a path with no dot yields just "wfm".
        Dim wfmPath = path.Substring(0, path.Length - s(s.Count - 1).Length) & "wfm"
        Using wfm As New IO.FileStream(wfmPath, IO.FileMode.Create)
        While audio.Read(data, 0, sampleLength) > 0
            ' Only the first two 16-bit values of each block are sampled, and the one with the
            ' larger magnitude is kept, so the file holds one byte per 200 bytes of decoded audio.
            Dim left As Int16 = BitConverter.ToInt16(data, 0)
            Dim right As Int16 = BitConverter.ToInt16(data, 2)
            If Math.Abs(CInt(left)) > Math.Abs(CInt(right)) Then
                wfm.WriteByte(Int16toByte(left))
            Else
                wfm.WriteByte(Int16toByte(right))
            End If
        End While
        End Using

        'read and set waveform
        Dim wPath = System.IO.Path.GetDirectoryName(path) & "\" & System.IO.Path.GetFileNameWithoutExtension(path) + ".wfm"
        waveformBytes = My.Computer.FileSystem.ReadAllBytes(wPath)

    End Sub

    Public Overrides Function getPosition() As Double
        Return audio.GetPosition.TotalSeconds
    End Function

    Public Overrides Function isPlaying() As Boolean
        If(Not isInvalid) Then
            Return (output.PlaybackState = CSCore.SoundOut.PlaybackState.Playing)
        Else
            Return False
        End If
    End Function

    Public Overrides Sub Pause()
        If(Not isInvalid And Not lockTrack) Then 
            output.Pause()
        End If
    End Sub

    Public Overrides Sub Play()
        If ((Not isInvalid AndAlso Not isPlaying()) And Not lockTrack) Then
            output.Play()
        End If
    End Sub

    Protected Overrides Sub updatePosition(time As Double)
        If(Not isInvalid And Not lockTrack) Then 
            ' Volume goes to zero before the jump and timer_Tick restores it about 100 ms later,
            ' muting the seek.
            output.Volume = 0
            ' TimeSpan counts 100 ns ticks, so seconds are multiplied by 10,000,000; 2.5 s becomes
            ' 25,000,000 ticks.
            audio.SetPosition(New TimeSpan(time * 10000000))
            timer.Enabled = True
        End If
    End Sub

    Protected Overrides Sub SetTimeValues(path As String, Optional startTime As Double = 0)
        If(Not isInvalid) Then
            maxLength = audio.GetLength.TotalSeconds
        Else
            maxLength = 9999999 'nice clean number of 9999999 seconds (max track length)
        End If
        length = maxLength
        inPoint = startTime
    End Sub

    Public Shared Function GetSoundOut() As CSCore.SoundOut.ISoundOut
        ' WASAPI is used where the platform supports it, otherwise DirectSound.
        If CSCore.SoundOut.WasapiOut.IsSupportedOnCurrentPlatform Then
            Return New CSCore.SoundOut.WasapiOut()
        Else
            Return New CSCore.SoundOut.DirectSoundOut()
        End If
    End Function

    Public Shared Function GetSoundSource(path As String) As CSCore.IWaveSource
        If My.Computer.FileSystem.FileExists(path) Then
            Return CSCore.Codecs.CodecFactory.Instance.GetCodec(path)
        End If
        Return Nothing
    End Function

    'Cleanup
    Public Overrides Sub Dispose()
        If Not isInvalid Then
            output.Stop()
            audio.Dispose()
            output.Dispose()
        End If
    End Sub

    ''' <summary>
    ''' The timer disables itself so each seek restores the volume once; Elapsed runs on a
    ''' thread-pool thread, not the UI thread.
    ''' </summary>
    Private Sub timer_Tick(sender As Object, e As EventArgs) Handles timer.Elapsed
        If Not isInvalid Then
            output.Volume = 1
        End If
        timer.Enabled = False
    End Sub


End Class
