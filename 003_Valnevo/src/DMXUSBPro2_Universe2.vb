''' <summary>
''' Serves as a second DMX universe attached to a DMXUSBPro2 parent. initializeChild records the
''' parent, and setDMX swaps in a new 512-slot frame.
''' </summary>
Public Class DMXUSBPro2_Universe2
    Inherits DMXDevice
    Public Parent As DMXUSBPro2
    Public dmx(511) As Byte
    Public Overrides Function close() As Integer
        Return 0
    End Function

    Public Overrides Function initialize() As Integer
        initialized = True
        Return 0
    End Function

    Public Function initializeChild(ByVal parentDevice As DMXUSBPro2) As Integer
        Parent = parentDevice
        Return 0
    End Function

    Public Overrides Function setDMX(ByVal inDMX() As Byte) As Integer
        ' Only a non-null array of exactly 512 bytes is accepted. Anything else returns -1 and
        ' leaves the current frame untouched.
        If inDMX IsNot Nothing AndAlso inDMX.Length = 512 Then

            SyncLock dmx
                ' Stores the caller's array itself, so later writes to it change this frame.
                dmx = inDMX
            End SyncLock
            Return 0
        End If
        Return -1
    End Function
    Public Overrides Sub setUniverse(ByVal universeNumber As Integer)
        universe = universeNumber
    End Sub
End Class
