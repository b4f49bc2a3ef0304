' Stand-in for CSCore's WAV decoder (CSCore is not served here): a small RIFF reader for integer
' PCM of 8, 16, 24 or 32 bits and 32-bit float, in plain or extensible format. Mono is played on
' both sides; past two channels, the first two are kept.
Imports System.IO

Namespace CSCore.Codecs

    Friend Class WaveFileSource
        Implements IWaveSource

        Private Const FormatPcm As Integer = 1
        Private Const FormatFloat As Integer = 3
        Private Const FormatExtensible As Integer = &HFFFE

        Private ReadOnly stream As FileStream
        Private ReadOnly reader As BinaryReader
        Private ReadOnly format As WaveFormat
        Private formatTag As Integer
        Private channels As Integer
        Private bitsPerSample As Integer
        Private fileBlockAlign As Integer
        Private dataStart As Long
        Private frameCount As Long
        Private frame As Long
        Private fileBuffer As Byte() = {}

        Public Sub New(fileName As String)
            stream = New FileStream(fileName, FileMode.Open, FileAccess.Read, FileShare.Read)
            reader = New BinaryReader(stream)
            Try
                Dim sampleRate As Integer = ReadChunks()
                format = New WaveFormat(sampleRate)
                stream.Position = dataStart
            Catch
                stream.Dispose()
                Throw
            End Try
        End Sub

        ''' <summary>
        ''' Reads the "fmt " chunk and finds the "data" chunk; returns the sample rate.
        ''' </summary>
        Private Function ReadChunks() As Integer
            If ReadTag() <> "RIFF" Then Throw New InvalidDataException("Not a RIFF file")
            reader.ReadUInt32()
            If ReadTag() <> "WAVE" Then Throw New InvalidDataException("Not a WAVE file")
            Dim sampleRate As Integer = 0
            While stream.Position + 8 <= stream.Length
                Dim tag As String = ReadTag()
                Dim size As Long = reader.ReadUInt32()
                Dim chunkStart As Long = stream.Position
                If tag = "fmt " Then
                    formatTag = reader.ReadUInt16()
                    channels = reader.ReadUInt16()
                    sampleRate = reader.ReadInt32()
                    reader.ReadInt32()
                    fileBlockAlign = reader.ReadUInt16()
                    bitsPerSample = reader.ReadUInt16()
                    If formatTag = FormatExtensible AndAlso size >= 40 Then
                        ' cbSize, valid bits and channel mask, then the sub-format GUID, whose
                        ' first two bytes are the format tag.
                        reader.ReadBytes(8)
                        formatTag = reader.ReadUInt16()
                    End If
                ElseIf tag = "data" Then
                    If sampleRate = 0 Then Throw New InvalidDataException("No format before the data")
                    dataStart = chunkStart
                    ' A writer that never finished leaves a size past the end of the file.
                    frameCount = Math.Min(size, stream.Length - chunkStart) \ fileBlockAlign
                    CheckFormat()
                    Return sampleRate
                End If
                ' Chunks are padded to an even size.
                stream.Position = chunkStart + size + (size And 1)
            End While
            Throw New InvalidDataException("No data chunk")
        End Function

        Private Sub CheckFormat()
            Dim supported As Boolean = channels > 0 AndAlso fileBlockAlign = channels * bitsPerSample \ 8 AndAlso
                ((formatTag = FormatPcm AndAlso (bitsPerSample = 8 OrElse bitsPerSample = 16 OrElse bitsPerSample = 24 OrElse bitsPerSample = 32)) OrElse
                 (formatTag = FormatFloat AndAlso bitsPerSample = 32))
            If Not supported Then
                Throw New NotSupportedException(String.Format("WAV format {0} with {1} bits and {2} channels", formatTag, bitsPerSample, channels))
            End If
        End Sub

        Private Function ReadTag() As String
            Return Text.Encoding.ASCII.GetString(reader.ReadBytes(4))
        End Function

        Public ReadOnly Property WaveFormat As WaveFormat Implements IWaveSource.WaveFormat
            Get
                Return format
            End Get
        End Property

        Public ReadOnly Property Length As Long Implements IWaveSource.Length
            Get
                Return frameCount * WaveFormat.BlockAlign
            End Get
        End Property

        ''' <summary>
        ''' Set, it is kept within 0 to Length and rounded down to a whole frame.
        ''' </summary>
        Public Property Position As Long Implements IWaveSource.Position
            Get
                SyncLock Me
                    Return frame * WaveFormat.BlockAlign
                End SyncLock
            End Get
            Set(value As Long)
                SyncLock Me
                    frame = Math.Max(0, Math.Min(value, Length)) \ WaveFormat.BlockAlign
                    stream.Position = dataStart + frame * fileBlockAlign
                End SyncLock
            End Set
        End Property

        Public Function Read(buffer As Byte(), offset As Integer, count As Integer) As Integer Implements IWaveSource.Read
            SyncLock Me
                Dim frames As Integer = CInt(Math.Min(count \ WaveFormat.BlockAlign, frameCount - frame))
                If frames <= 0 Then Return 0
                Dim size As Integer = frames * fileBlockAlign
                If fileBuffer.Length < size Then fileBuffer = New Byte(size - 1) {}
                Dim got As Integer = 0
                While got < size
                    Dim n As Integer = stream.Read(fileBuffer, got, size - got)
                    If n = 0 Then Exit While
                    got += n
                End While
                frames = got \ fileBlockAlign
                Dim bytesPerSample As Integer = bitsPerSample \ 8
                For i As Integer = 0 To frames - 1
                    Dim at As Integer = i * fileBlockAlign
                    Dim left As Short = Sample(at)
                    Dim right As Short = If(channels > 1, Sample(at + bytesPerSample), left)
                    Pcm16.WriteFrame(buffer, offset + i * WaveFormat.BlockAlign, left, right)
                Next
                frame += frames
                Return frames * WaveFormat.BlockAlign
            End SyncLock
        End Function

        ''' <summary>
        ''' The sample at the given index of the file buffer, as 16 bits: wider integers keep their
        ''' top two bytes, 8-bit samples (unsigned) are centred and widened.
        ''' </summary>
        Private Function Sample(index As Integer) As Short
            If formatTag = FormatFloat Then Return Pcm16.FromFloat(BitConverter.ToSingle(fileBuffer, index))
            Select Case bitsPerSample
                Case 8
                    Return CShort((CInt(fileBuffer(index)) - 128) << 8)
                Case 16
                    Return BitConverter.ToInt16(fileBuffer, index)
                Case 24
                    Return BitConverter.ToInt16(fileBuffer, index + 1)
                Case Else
                    Return BitConverter.ToInt16(fileBuffer, index + 2)
            End Select
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            stream.Dispose()
        End Sub

    End Class

End Namespace
