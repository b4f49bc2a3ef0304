''' <summary>
''' The two-universe USB DMX interface (deviceType Enttec_DMX_USB_Pro2), reached through the FTDI
''' D2XX driver; its second port is the DMXUSBPro2_Universe2 child. While it is open, its worker
''' writes its own frame to port 1 and its child's to port 2, framesPerSecond times a second.
''' </summary>
Public Class DMXUSBPro2
    Inherits DMXDevice

    ''' <summary>The interface's index among the driver's devices.</summary>
    Public deviceIndex As Integer
    Public child As DMXUSBPro2_Universe2
    Public dmx(511) As Byte
    Private ReadOnly device As New FTD2XX_NET.FTDI
    ''' <summary>The labels of the requests that send a frame to port 1 and to port 2.</summary>
    Private Const sendDMXPort1 As Byte = 6, sendDMXPort2 As Byte = 202

    Public Sub New()
        deviceType = deviceTypes.Enttec_DMX_USB_Pro2
        thread.WorkerSupportsCancellation = True
    End Sub

    ''' <summary>
    ''' Opens the interface and starts the worker. Called again while open, it leaves both running.
    ''' </summary>
    Public Overrides Function initialize() As Integer
        If initialized Then Return 0
        If device.OpenByIndex(CUInt(deviceIndex)) <> FTD2XX_NET.FTDI.FT_STATUS.FT_OK Then Return -1
        initialized = True
        thread.RunWorkerAsync()
        Return 0
    End Function

    ''' <summary>
    ''' Only a full 512-byte frame is taken, as by the child.
    ''' </summary>
    Public Overrides Function setDMX(ByVal inDMX() As Byte) As Integer
        If inDMX Is Nothing OrElse inDMX.Length <> 512 Then Return -1
        dmx = inDMX
        Return 0
    End Function

    ''' <summary>
    ''' The worker stops before its next frame, and nothing is written after the interface closes.
    ''' </summary>
    Public Overrides Function close() As Integer
        thread.CancelAsync()
        initialized = False
        SyncLock device
            device.Close()
        End SyncLock
        Return 0
    End Function

    Public Overrides Sub setUniverse(ByVal universeNumber As Integer)
        universe = universeNumber
    End Sub

    Private Sub thread_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles thread.DoWork
        While True
            clock.Restart()
            SyncLock device
                If thread.CancellationPending Then Return
                send(sendDMXPort1, dmx)
                send(sendDMXPort2, child.dmx)
            End SyncLock
            System.Threading.Thread.Sleep(Math.Max(0, 1000 \ framesPerSecond - CInt(clock.ElapsedMilliseconds)))
        End While
    End Sub

    ''' <summary>
    ''' One request: 7E, the label, the data's length (low byte first), the start code 0 and the 512
    ''' channels, E7.
    ''' </summary>
    Private Sub send(ByVal label As Byte, ByVal frame() As Byte)
        Dim message(517) As Byte
        message(0) = &H7E
        message(1) = label
        message(2) = 513 And 255
        message(3) = 513 >> 8
        Array.Copy(frame, 0, message, 5, 512)
        message(517) = &HE7
        device.Write(message, message.Length, 0)
    End Sub
End Class
