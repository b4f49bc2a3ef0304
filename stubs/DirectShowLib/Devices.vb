' Stand-in for DirectShowLib's device list (DirectShowLib is not served here). This machine has no
' DirectShow and no capture device, so every category lists no device.
Imports System.Runtime.InteropServices.ComTypes

Namespace DirectShowLib

    Public Class DsDevice

        Public ReadOnly Property Name As String
        Public ReadOnly Property Mon As IMoniker

        ''' <summary>
        ''' An empty list, not an exception: a caller (AudioInput.GetAudioPorts) has no Try.
        ''' </summary>
        Public Shared Function GetDevicesOfCat(category As Guid) As DsDevice()
            Return New DsDevice() {}
        End Function

    End Class

    ''' <summary>
    ''' The Windows SDK's device categories.
    ''' </summary>
    Public NotInheritable Class FilterCategory
        Public Shared ReadOnly AudioInputDevice As New Guid("33d9a762-90c8-11d0-bd43-00a0c911ce86")
        Public Shared ReadOnly AudioCompressorCategory As New Guid("33d9a761-90c8-11d0-bd43-00a0c911ce86")
        Public Shared ReadOnly AudioRendererCategory As New Guid("e0f158e1-cb04-11d0-bd4e-00a0c911ce86")
    End Class

    ''' <summary>
    ''' Entry in the running object table; with no graph on show here, only the type is needed.
    ''' </summary>
    Public Class DsROTEntry
    End Class

End Namespace
