Public Class GateTests
    <Fact>
    Public Sub RaisesAtMostOncePerIntervalWithTheLatestValue()
        ' Made without a synchronization context (an earlier test's window may have left the
        ' thread one that nothing pumps here), the gate raises on the setter's or a timer thread.
        Threading.SynchronizationContext.SetSynchronizationContext(Nothing)
        Dim gate As New Gate(Of Integer)(200)
        Dim clock As Stopwatch = Stopwatch.StartNew()
        Dim seen As New Concurrent.ConcurrentQueue(Of Integer)
        Dim times As New Concurrent.ConcurrentQueue(Of Long)
        AddHandler gate.ValueChanged, Sub(sender As Object, v As Integer)
                                          seen.Enqueue(v)
                                          times.Enqueue(clock.ElapsedMilliseconds)
                                      End Sub

        gate.Value = 1
        gate.Value = 2
        gate.Value = 3
        Assert.Equal({1}, seen.ToArray())

        ' The held value goes out from a timer thread, which may start late while other tests run.
        Dim waited As Stopwatch = Stopwatch.StartNew()
        While seen.Count < 2 AndAlso waited.ElapsedMilliseconds < 5000
            Threading.Thread.Sleep(20)
        End While
        Threading.Thread.Sleep(300)
        Assert.Equal({1, 3}, seen.ToArray())
        Assert.True(times.ToArray()(1) - times.ToArray()(0) >= 190)
    End Sub
End Class
