''' <summary>
''' Produces a pseudo-random double in [0, 1) from a seed input. A non-negative seed re-creates the
''' generator on every process, so a given seed always yields the same value. A negative seed keeps
''' drawing from the existing generator.
''' </summary>
Public Class randomNode
    Inherits node

    Private seed As Integer = 0
    Private rnd As New Random

    Public Sub New()
        Me.inputFormat = nodePin.valueType.valDouble
        Me.outputFormat = nodePin.valueType.valDouble
        Me.Name = "Random"
        Me.addInput("Seed", True)
        Me.addOutput("Value", True)
        Me.tooltip = "Generates a pseudo-random value based on a given input seed value."
    End Sub

    Public Overrides Sub process()
        ' The input is scaled by 10000 and rounded to an integer seed, so inputs 0.25 and 0.25004
        ' both give seed 2500 and the same output.
        Dim reqSeed As Integer = CInt(Me.inputs(0).getValue * 10000)
        If Not reqSeed < 0 Then
            Me.seed = reqSeed
            Me.rnd = New Random(Me.seed)
        End If

        Me.outputs(0).setValue(Me.rnd.NextDouble, Me.outputFormat)
    End Sub

    Public Overrides Sub modify(loc As System.Drawing.PointF)

    End Sub
End Class
