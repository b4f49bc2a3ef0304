''' <summary>
''' Turns the levels of an attached AudioInput into three double outputs (combined, left, right). It
''' does nothing until AudioIn is assigned from outside.
''' </summary>
Public Class audioInputNode
    Inherits node

    Public AudioIn As AudioInput

    Public Sub New()
        Me.outputFormat = nodePin.valueType.valDouble
        Me.Name = "Audio Input"
        Me.addOutput("Combined", True)
        Me.addOutput("Left", True)
        Me.addOutput("Right", True)
        Me.tooltip = "Get the audio input values in a 0 to 1 value."
    End Sub

    Public Overrides Sub process()
        If Not IsNothing(Me.AudioIn) Then
            ' Dividing by 65535 maps a 16-bit level onto 0 to 1, so a level of 32768 comes out as
            ' about 0.5. With no AudioIn set, the outputs keep their last values.
            Me.outputs(0).setValue(Me.AudioIn.audioLevel / 65535, Me.outputFormat)
            Me.outputs(1).setValue(Me.AudioIn.audioLevelLeft / 65535, Me.outputFormat)
            Me.outputs(2).setValue(Me.AudioIn.audioLevelRight / 65535, Me.outputFormat)
        End If
    End Sub

    Public Overrides Sub modify(loc As System.Drawing.PointF)

    End Sub
End Class
