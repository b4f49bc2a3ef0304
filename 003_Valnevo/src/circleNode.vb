''' <summary>
''' Maps a phase input onto a point on the unit circle and emits it as X and Y doubles between -1
''' and 1. Each call to process reads the phase, converts it to an angle in degrees and picks one of
''' four quadrant formulas. Each formula is a rewritten form of cos(angle) and sin(angle).
''' </summary>
Public Class circleNode
    Inherits node

    Public Sub New()
        Me.outputFormat = nodePin.valueType.valDouble
        Me.inputFormat = nodePin.valueType.valDouble
        Me.Name = "Circle"
        Me.addInput("Phase", True)
        Me.addOutput("X", True)
        Me.addOutput("Y", True)
        Me.tooltip = "Generate a circle pattern and output the X,Y coordinates" & vbCrLf & " based on the phase, or completion percentage of the effect."
    End Sub

    Public Overrides Sub process()
        ' Mod 1.0 keeps only the fractional part, so phase 1.25 acts like 0.25. A negative phase
        ' leaves a negative remainder; that angle falls into the first branch, where cos and sin
        ' still give the right point.
        Dim phaseVal As Double = Me.inputs(0).getValue Mod 1.0R 'Get the current phase value
        Dim angle As Double = phaseVal * 360

        Dim degreeToRadian As Double = 0.017453292519943295

        Dim xPos, yPos As Double

        ' Worked example: phase 0.375 gives angle 135, which hits the second branch. That yields X
        ' = -sin(45°) ≈ -0.707 and Y = cos(45°) ≈ 0.707, the same as cos 135° and sin 135°.
        If angle < 90 Then
            xPos = Math.Cos(angle * degreeToRadian)
            yPos = Math.Sin(angle * degreeToRadian)
        ElseIf angle < 180 Then
            xPos = -(Math.Sin((angle - 90) * degreeToRadian))
            yPos = Math.Cos((angle - 90) * degreeToRadian)
        ElseIf angle < 270 Then
            xPos = -(Math.Cos((angle - 180) * degreeToRadian))
            yPos = -(Math.Sin((angle - 180) * degreeToRadian))
        ElseIf angle < 360 Then
            xPos = Math.Sin((angle - 270) * degreeToRadian)
            yPos = -(Math.Cos((angle - 270) * degreeToRadian))
        End If

        Dim testu As Double = Math.Sin(Me.inputs(0).getValue * 2 * Math.PI) / 2

        Me.outputs(0).setValue(xPos, Me.outputFormat)
        Me.outputs(1).setValue(yPos, Me.outputFormat)
    End Sub

    Public Overrides Sub modify(loc As System.Drawing.PointF)

    End Sub
End Class
