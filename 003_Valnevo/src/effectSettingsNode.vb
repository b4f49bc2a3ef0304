Public Class effectSettingsNode
    Inherits node

    Public Sub New()
        Me.inputFormat = nodePin.valueType.valDouble
        Me.Name = "Effect Settings"
        Me.addInput("Rate", True)
        Me.tooltip = "Settings that adjust how this effect operates." & vbCrLf & "Rate adjusts the playback rate of this effect."
    End Sub

    Public Overrides Sub process()

    End Sub

    Public Function getRate() As Double
        ' An unconnected rate input gives 1.0, the normal playback rate.
        If Me.inputs(0).isConnected Then Return Me.inputs(0).getValue Else Return 1.0
    End Function
End Class
