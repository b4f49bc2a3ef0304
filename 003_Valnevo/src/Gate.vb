''' <summary>
''' Passes values on at a limited rate: ValueChanged is raised at most once per interval, with the
''' latest value set. The first value after a quiet interval goes out at once; values set within the
''' interval wait for its end. The event is raised on the thread that made the gate, through its
''' synchronization context (the window's, for a control), since its handlers repaint controls; a
''' gate made without one raises on the setter's or a timer thread.
''' </summary>
Public Class Gate(Of T)
    Private interval As Integer
    Private _value As T
    Private pending As Boolean
    Private clock As New Stopwatch
    Private timer As Threading.Timer
    Private syncObject As New Object
    Private context As Threading.SynchronizationContext = Threading.SynchronizationContext.Current

    Public Event ValueChanged(sender As Object, value As T)

    Public Sub New(ByVal intervalMilliseconds As Integer)
        interval = intervalMilliseconds
        timer = New Threading.Timer(AddressOf timerElapsed)
    End Sub

    Public Property Value As T
        Get
            Return _value
        End Get
        Set(ByVal v As T)
            SyncLock syncObject
                _value = v
                ' A waiting send will carry this value.
                If pending Then Return
                If clock.IsRunning AndAlso clock.ElapsedMilliseconds < interval Then
                    pending = True
                    timer.Change(interval - clock.ElapsedMilliseconds, Threading.Timeout.Infinite)
                    Return
                End If
                clock.Restart()
            End SyncLock
            raise(v)
        End Set
    End Property

    Private Sub timerElapsed(ByVal state As Object)
        Dim v As T
        SyncLock syncObject
            pending = False
            clock.Restart()
            v = _value
        End SyncLock
        raise(v)
    End Sub

    Private Sub raise(ByVal v As T)
        If context Is Nothing OrElse context Is Threading.SynchronizationContext.Current Then
            RaiseEvent ValueChanged(Me, v)
        Else
            context.Post(Sub() RaiseEvent ValueChanged(Me, v), Nothing)
        End If
    End Sub
End Class
