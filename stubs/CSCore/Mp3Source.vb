' Stand-in for CSCore's MP3 decoder (CSCore is not served here): NLayer decodes, and this turns
' its float samples into 16-bit stereo PCM. Mono is played on both sides.
Imports NLayer

Namespace CSCore.Codecs

    Friend Class Mp3Source
        Implements IWaveSource

        Private ReadOnly mpeg As MpegFile
        Private ReadOnly format As WaveFormat
        Private ReadOnly channels As Integer
        Private samples As Single() = {}

        Public Sub New(fileName As String)
            mpeg = New MpegFile(fileName)
            channels = mpeg.Channels
            format = New WaveFormat(mpeg.SampleRate)
        End Sub

        Public ReadOnly Property WaveFormat As WaveFormat Implements IWaveSource.WaveFormat
            Get
                Return format
            End Get
        End Property

        ''' <summary>
        ''' NLayer counts its position and length in bytes of 4-byte float samples over all
        ''' channels.
        ''' </summary>
        Private ReadOnly Property BytesPerMpegFrame As Integer
            Get
                Return 4 * channels
            End Get
        End Property

        Public ReadOnly Property Length As Long Implements IWaveSource.Length
            Get
                Return (mpeg.Length \ BytesPerMpegFrame) * WaveFormat.BlockAlign
            End Get
        End Property

        ''' <summary>
        ''' Set, it is kept within 0 to Length and rounded down to a whole frame. NLayer seeks to
        ''' the start of an MPEG frame, so the samples up to the wanted one are read and dropped.
        ''' </summary>
        Public Property Position As Long Implements IWaveSource.Position
            Get
                SyncLock Me
                    Return (mpeg.Position \ BytesPerMpegFrame) * WaveFormat.BlockAlign
                End SyncLock
            End Get
            Set(value As Long)
                SyncLock Me
                    Dim target As Long = (Math.Max(0, Math.Min(value, Length)) \ WaveFormat.BlockAlign) * BytesPerMpegFrame
                    mpeg.Position = target
                    Dim skip As Long = (target - mpeg.Position) \ 4
                    If samples.Length < 4096 Then samples = New Single(4095) {}
                    While skip > 0
                        Dim n As Integer = mpeg.ReadSamples(samples, 0, CInt(Math.Min(skip, samples.Length)))
                        If n = 0 Then Exit While
                        skip -= n
                    End While
                End SyncLock
            End Set
        End Property

        Public Function Read(buffer As Byte(), offset As Integer, count As Integer) As Integer Implements IWaveSource.Read
            SyncLock Me
                Dim wanted As Integer = (count \ WaveFormat.BlockAlign) * channels
                If samples.Length < wanted Then samples = New Single(wanted - 1) {}
                Dim frames As Integer = mpeg.ReadSamples(samples, 0, wanted) \ channels
                For i As Integer = 0 To frames - 1
                    Dim left As Short = Pcm16.FromFloat(samples(i * channels))
                    Dim right As Short = If(channels > 1, Pcm16.FromFloat(samples(i * channels + 1)), left)
                    Pcm16.WriteFrame(buffer, offset + i * WaveFormat.BlockAlign, left, right)
                Next
                Return frames * WaveFormat.BlockAlign
            End SyncLock
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            mpeg.Dispose()
        End Sub

    End Class

End Namespace
