' Stand-in for CSCore's CodecFactory (CSCore is not served here): WAV files go to the reader in
' WaveFileSource.vb, MP3 files to NLayer (Mp3Source.vb). Other formats have no decoder here.
Namespace CSCore.Codecs

    Public Class CodecFactory

        Public Shared ReadOnly Property Instance As New CodecFactory

        ''' <summary>
        ''' Chooses the decoder by the file's extension. A missing file throws FileNotFoundException,
        ''' a format with no decoder NotSupportedException.
        ''' </summary>
        Public Function GetCodec(fileName As String) As IWaveSource
            Select Case IO.Path.GetExtension(fileName).ToLowerInvariant()
                Case ".wav"
                    Return New WaveFileSource(fileName)
                Case ".mp3"
                    Return New Mp3Source(fileName)
                Case Else
                    Throw New NotSupportedException("No decoder for " & IO.Path.GetFileName(fileName))
            End Select
        End Function

    End Class

End Namespace
