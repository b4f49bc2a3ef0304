''' <summary>
''' Scales the trigger input by how fast triggers arrive. It times the gap between process calls,
''' averages the recent gaps, and divides the input by a factor that shrinks as the gaps get
''' shorter, so faster input gives larger output.
''' </summary>
Public Class EncoderSpeedNode
    Inherits Node

    Dim slowThreshold As Integer = 100
    Dim fastThreshold As Integer = 10
    Dim sw As New Stopwatch()
    Dim times As New List(Of Long)

    Sub New(ByVal container As NodeContainer)
        MyBase.New(container)
        Name = "Encoder Speed"
        outputFormat = NodePin.ValueType.valDouble '' Always output doubles to other nodes.
        inputFormat = NodePin.ValueType.valDouble '' Always get doubles from other nodes.
        addInput("Trigger")
        addOutput("Value")
        tooltip = "Vary output value by speed of input."
    End Sub

    Public Overrides Sub process()
        sw.Stop()
        fastThreshold = 1
        ' A pause over two seconds drops the history so a new burst is not averaged with old gaps;
        ' trimming before adding keeps at most 31 gaps.
        If sw.ElapsedMilliseconds > 2000 Then times.Clear()
        If times.Count > 30 Then
            times.RemoveAt(0)
        End If
        times.Add(sw.ElapsedMilliseconds)


        Dim avg As Long
        For Each t As Long In times
            avg += t
        Next

        avg /= times.Count

        Dim result As Double = 0


        Dim val As Double = inputs(0).getValue()

        If avg > slowThreshold Then
            avg = slowThreshold - fastThreshold
        ElseIf avg < fastThreshold Then
            avg = fastThreshold
        End If

        ' Averages above 100 ms become 99 and those below 1 ms become 1. A 50 ms average gives
        ' multi = 50/99*0.5 ≈ 0.253, so an input of 65535 outputs about 3.96, while a 10 ms
        ' average outputs about 19.8.
        Dim multi As Double = (avg / (slowThreshold - fastThreshold)) * 0.5

        result = val / (65535 * multi)

        outputs(0).setValue(result)
        sw.Restart()
    End Sub

End Class
