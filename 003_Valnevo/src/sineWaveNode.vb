''' <summary>
''' Outputs a sine wave shifted into the 0.0 to 1.0 range, with one full cycle per unit of phase
''' input.
''' </summary>
Public Class sineWaveNode
    Inherits node

    Public Sub New()
        Me.outputFormat = nodePin.valueType.valDouble
        Me.inputFormat = nodePin.valueType.valDouble
        Me.Name = "Sine Wave"
        Me.addInput("Phase", True)
        Me.addOutput("Value", True)
        Me.tooltip = "Generates a 0.0 to 1.0 sine wave with phase based on a given input value."
    End Sub

    Public Overrides Sub process()
        ' Halving the sine gives -0.5 to 0.5, and the offset below lifts it. Phase 0 gives 0.5,
        ' phase 0.25 gives 1.0, and phase 0.75 gives 0.0.
        Dim newVal As Double = Math.Sin(Me.inputs(0).getValue * 2 * Math.PI) / 2
        Me.outputs(0).setValue(newVal + 0.5, Me.outputFormat)
    End Sub

    Public Overrides Sub modify(loc As System.Drawing.PointF)

    End Sub
End Class
