Public MustInherit Class DMXDevice
    ''' <summary>The type of device.</summary>
    Public deviceType As deviceTypes
    ''' <summary>The universe index associated with this device.</summary>
    Public index As Integer
    ''' <summary>The universe number associated with this device.</summary>
    Public universe As Integer
    ''' <summary>
    ''' Target frame rate; the default of 40 means one frame every 25 ms.
    ''' </summary>
    Public framesPerSecond As Integer = 40
    ''' <summary>True to input DMX frames when available, false to ignore.</summary>
    Public inputDMX As Boolean = False
    ''' <summary>Whether the object was successfully initialized.</summary>
    Public initialized As Boolean = False
    ''' <summary>
    ''' WithEvents lets derived classes handle the worker's events with Handles clauses.
    ''' </summary>
    Protected WithEvents thread As New System.ComponentModel.BackgroundWorker
    ''' <summary>A stopwatch instance to use for framerate calculations.</summary>
    Protected clock As New Stopwatch
    Public Event DMXReceived(ByVal universe As Integer, ByVal dmx() As Byte)
    ''' <summary>
    ''' Derived classes cannot RaiseEvent an inherited event, so they report incoming frames through
    ''' this method.
    ''' </summary>
    Protected Overridable Sub raiseDMXReceived(ByVal universe As Integer, ByVal dmx() As Byte)
        RaiseEvent DMXReceived(universe, dmx)
    End Sub
    ''' <summary>Initialize the interface.</summary>
    Public MustOverride Function initialize() As Integer
    ''' <summary>Set the DMX values for all the channels.</summary>
    Public MustOverride Function setDMX(ByVal inDMX() As Byte) As Integer
    ''' <summary>Close the interface.</summary>
    Public MustOverride Function close() As Integer
    Public MustOverride Sub setUniverse(ByVal universeNumber As Integer)

    ''' <summary>A list of supported device types.</summary>
    Public Enum deviceTypes
        ''' <summary>
        ''' Explicit values keep each number fixed if members are reordered.
        ''' </summary>
        Enttec_Open_DMX_USB = 0
        Enttec_DMX_USB_Pro = 1
        Enttec_DMX_USB_Pro2 = 2
    End Enum
End Class
