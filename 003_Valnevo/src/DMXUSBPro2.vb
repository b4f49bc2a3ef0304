''' <summary>
''' Stand-in for the two-universe USB DMX interface (deviceType Enttec_DMX_USB_Pro2), whose second
''' port is DMXUSBPro2_Universe2. The interface is hardware that isn't here, reached through a
''' driver that can't be had, so initialize finds no device and frames go nowhere.
''' </summary>
Public Class DMXUSBPro2
    Inherits DMXDevice

    Public Sub New()
        deviceType = deviceTypes.Enttec_DMX_USB_Pro2
    End Sub

    Public Overrides Function initialize() As Integer
        Return -1
    End Function

    Public Overrides Function setDMX(ByVal inDMX() As Byte) As Integer
        Return -1
    End Function

    Public Overrides Function close() As Integer
        Return 0
    End Function

    Public Overrides Sub setUniverse(ByVal universeNumber As Integer)
        universe = universeNumber
    End Sub
End Class
