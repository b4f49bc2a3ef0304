' Stand-in for CSCore's extension methods that turn a source's byte position and length into
' time (CSCore is not served here).
Imports System.Runtime.CompilerServices

Namespace CSCore

    Public Module Extensions

        <Extension()>
        Public Function GetPosition(source As IWaveSource) As TimeSpan
            Return BytesToTime(source, source.Position)
        End Function

        ''' <summary>
        ''' Moves the source to the frame at the given time, rounded down to a whole frame.
        ''' </summary>
        <Extension()>
        Public Sub SetPosition(source As IWaveSource, position As TimeSpan)
            Dim bytes As Long = position.Ticks * source.WaveFormat.BytesPerSecond \ TimeSpan.TicksPerSecond
            source.Position = bytes - bytes Mod WaveFormat.BlockAlign
        End Sub

        <Extension()>
        Public Function GetLength(source As IWaveSource) As TimeSpan
            Return BytesToTime(source, source.Length)
        End Function

        Private Function BytesToTime(source As IWaveSource, bytes As Long) As TimeSpan
            Return New TimeSpan(bytes * TimeSpan.TicksPerSecond \ source.WaveFormat.BytesPerSecond)
        End Function

    End Module

End Namespace
