''' <summary>
''' The USB DMX interfaces, each a DMXDevice serving one universe. They are hardware that isn't
''' here, found through a driver that can't be had, so on this machine the devices list stays empty
''' and frames go out through Art-Net and ESP-Net only.
''' </summary>
Public Class DMXOutput
    Public devices As New List(Of DMXDevice)

    ''' <summary>
    ''' Binds device deviceIndex to universe index universe and opens it. The third argument is -1
    ''' at every call (Output.initDMX) and nothing shows another use, so it is not read.
    ''' </summary>
    Public Sub initializeDevice(ByVal deviceIndex As Integer, ByVal universe As Integer, ByVal x As Integer)
        devices(deviceIndex).index = universe
        devices(deviceIndex).setUniverse(universe)
        devices(deviceIndex).initialize()
    End Sub

    ''' <summary>
    ''' Hands the 512-byte frame of universe index universe to each open device that serves it.
    ''' </summary>
    Public Sub setDMX(ByVal universe As Integer, ByVal data As Byte())
        For Each d In devices
            If d.initialized AndAlso d.index = universe Then d.setDMX(data)
        Next
    End Sub

    Public Sub Close()
        For Each d In devices
            d.close()
        Next
    End Sub
End Class
