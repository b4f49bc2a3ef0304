' Stand-in for CSCore's IWaveSource and WaveFormat (CSCore is not served here). Every source
' that this stand-in makes gives 16-bit interleaved stereo PCM; Position and Length count bytes
' of that PCM.
Namespace CSCore

    Public Interface IWaveSource
        Inherits IDisposable

        Function Read(buffer As Byte(), offset As Integer, count As Integer) As Integer
        Property Position As Long
        ReadOnly Property Length As Long
        ReadOnly Property WaveFormat As WaveFormat
    End Interface

    ''' <summary>
    ''' 16-bit stereo at SampleRate: one frame of left and right sample is 4 bytes.
    ''' </summary>
    Public Class WaveFormat
        Public Const BlockAlign As Integer = 4

        Public ReadOnly Property SampleRate As Integer

        Public Sub New(sampleRate As Integer)
            Me.SampleRate = sampleRate
        End Sub

        Public ReadOnly Property BytesPerSecond As Integer
            Get
                Return SampleRate * BlockAlign
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Writes the 16-bit stereo frames that the sources give.
    ''' </summary>
    Friend Module Pcm16

        Public Sub WriteFrame(buffer As Byte(), index As Integer, left As Short, right As Short)
            buffer(index) = CByte(left And &HFF)
            buffer(index + 1) = CByte((left >> 8) And &HFF)
            buffer(index + 2) = CByte(right And &HFF)
            buffer(index + 3) = CByte((right >> 8) And &HFF)
        End Sub

        ''' <summary>
        ''' A sample from -1 to 1; louder samples are clipped.
        ''' </summary>
        Public Function FromFloat(sample As Single) As Short
            Return CShort(Math.Max(-1.0F, Math.Min(1.0F, sample)) * Short.MaxValue)
        End Function

    End Module

End Namespace
