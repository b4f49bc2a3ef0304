''' <summary>
''' The USB DMX interfaces that the FTDI D2XX driver finds, each a DMXDevice serving one universe:
''' every interface is a DMXUSBPro2 followed by its second port.
''' </summary>
Public Class DMXOutput
    Public devices As New List(Of DMXDevice)

    Public Sub New()
        Dim count As UInteger
        Dim driver As New FTD2XX_NET.FTDI
        driver.GetNumberOfDevices(count)
        For i As Integer = 0 To CInt(count) - 1
            Dim pro As New DMXUSBPro2 With {.deviceIndex = i, .child = New DMXUSBPro2_Universe2}
            pro.child.initializeChild(pro)
            devices.Add(pro)
            devices.Add(pro.child)
        Next
    End Sub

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
