' Stand-in for CSCore's sound outputs, WasapiOut and DirectSoundOut (CSCore is not served here,
' and there is no sound card): nothing is heard. While playing, the output reads its source in
' real time, as a sound card would, so the source's position moves on; at the end of the source
' it stops.
Imports System.Diagnostics
Imports System.Threading

Namespace CSCore.SoundOut

    Public Enum PlaybackState
        Stopped
        Playing
        Paused
    End Enum

    Public Interface ISoundOut
        Inherits IDisposable

        Sub Initialize(source As IWaveSource)
        Sub Play()
        Sub Pause()
        Sub [Stop]()
        Property Volume As Single
        ReadOnly Property PlaybackState As PlaybackState
    End Interface

    Public MustInherit Class SoundOutStandIn
        Implements ISoundOut

        ''' <summary>
        ''' How often the source is read while playing.
        ''' </summary>
        Private Const TickMilliseconds As Integer = 10

        Private source As IWaveSource
        Private state As PlaybackState = PlaybackState.Stopped
        Private ReadOnly clock As New Stopwatch
        Private ReadOnly ticker As Timer
        Private bytesPlayed As Long
        Private buffer As Byte() = {}

        Protected Sub New()
            ticker = New Timer(AddressOf Tick)
        End Sub

        Public Property Volume As Single = 1 Implements ISoundOut.Volume

        Public ReadOnly Property PlaybackState As PlaybackState Implements ISoundOut.PlaybackState
            Get
                Return state
            End Get
        End Property

        ''' <summary>
        ''' Takes the source that Play reads from; the output is stopped first.
        ''' </summary>
        Public Sub Initialize(source As IWaveSource) Implements ISoundOut.Initialize
            If source Is Nothing Then Throw New ArgumentNullException(NameOf(source))
            [Stop]()
            SyncLock Me
                Me.source = source
            End SyncLock
        End Sub

        ''' <summary>
        ''' Plays on from the source's present position.
        ''' </summary>
        Public Sub Play() Implements ISoundOut.Play
            SyncLock Me
                If source Is Nothing Then Throw New InvalidOperationException("Initialize the output first")
                If state = PlaybackState.Playing Then Return
                state = PlaybackState.Playing
                bytesPlayed = 0
                clock.Restart()
                ticker.Change(TickMilliseconds, TickMilliseconds)
            End SyncLock
        End Sub

        Public Sub Pause() Implements ISoundOut.Pause
            Halt(PlaybackState.Paused)
        End Sub

        Public Sub [Stop]() Implements ISoundOut.Stop
            Halt(PlaybackState.Stopped)
        End Sub

        ''' <summary>
        ''' Pause only pauses what is playing; Stop stops from any state.
        ''' </summary>
        Private Sub Halt(newState As PlaybackState)
            SyncLock Me
                If state <> PlaybackState.Playing AndAlso newState = PlaybackState.Paused Then Return
                ticker.Change(Timeout.Infinite, Timeout.Infinite)
                clock.Stop()
                state = newState
            End SyncLock
        End Sub

        ''' <summary>
        ''' Reads as many whole frames as the time played since Play calls for.
        ''' </summary>
        Private Sub Tick(unused As Object)
            SyncLock Me
                If state <> PlaybackState.Playing Then Return
                Dim format As WaveFormat = source.WaveFormat
                Dim due As Long = clock.ElapsedTicks * format.BytesPerSecond \ Stopwatch.Frequency
                Dim count As Integer = CInt((due - bytesPlayed) - (due - bytesPlayed) Mod WaveFormat.BlockAlign)
                If count <= 0 Then Return
                If buffer.Length < count Then buffer = New Byte(count - 1) {}
                Dim read As Integer = source.Read(buffer, 0, count)
                bytesPlayed += count
                If read < count Then
                    ticker.Change(Timeout.Infinite, Timeout.Infinite)
                    clock.Stop()
                    state = PlaybackState.Stopped
                End If
            End SyncLock
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            [Stop]()
            ticker.Dispose()
        End Sub

    End Class

    Public Class WasapiOut
        Inherits SoundOutStandIn

        ''' <summary>
        ''' WASAPI is a Windows sound API, never there for this stand-in.
        ''' </summary>
        Public Shared ReadOnly Property IsSupportedOnCurrentPlatform As Boolean
            Get
                Return False
            End Get
        End Property

    End Class

    Public Class DirectSoundOut
        Inherits SoundOutStandIn
    End Class

End Namespace
