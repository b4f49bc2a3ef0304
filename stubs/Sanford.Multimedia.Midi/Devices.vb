' Stand-in for the MIDI devices of the C# MIDI Toolkit (Sanford.Multimedia.Midi), which is not
' served here; there is no MIDI hardware either. There are no devices unless the environment
' variable MIDI_LOOPBACK_PORTS gives a number N: then there are N in-process loopback ports, input
' and output devices 0 to N-1 named "Loopback 1" to "Loopback N", and what output device k sends
' arrives on input device k as a message event, while that input is recording.
Imports System.Collections.Concurrent
Imports System.Threading

Namespace Sanford.Multimedia.Midi

    Public Structure MidiInCaps
        Public name As String
    End Structure

    Public Structure MidiOutCaps
        Public name As String
    End Structure

    Friend Module Loopback
        Private ReadOnly recordingDevices As New List(Of InputDevice)
        Private ReadOnly deliveries As New BlockingCollection(Of KeyValuePair(Of InputDevice, Byte()))
        Private deliveryThread As Thread

        ''' <summary>
        ''' Read at every call, so the variable may be set after start-up.
        ''' </summary>
        Function PortCount() As Integer
            Dim count As Integer
            Integer.TryParse(Environment.GetEnvironmentVariable("MIDI_LOOPBACK_PORTS"), count)
            Return Math.Max(count, 0)
        End Function

        Sub CheckDeviceID(deviceID As Integer)
            If deviceID < 0 Or deviceID >= PortCount() Then
                Throw New ArgumentOutOfRangeException(NameOf(deviceID), deviceID, "No MIDI device with this ID.")
            End If
        End Sub

        Function PortName(deviceID As Integer) As String
            CheckDeviceID(deviceID)
            Return "Loopback " & (deviceID + 1)
        End Function

        Sub SetRecording(device As InputDevice, recording As Boolean)
            SyncLock recordingDevices
                recordingDevices.Remove(device)
                If recording Then recordingDevices.Add(device)
            End SyncLock
        End Sub

        Function IsRecording(device As InputDevice) As Boolean
            SyncLock recordingDevices
                Return recordingDevices.Contains(device)
            End SyncLock
        End Function

        ''' <summary>
        ''' Queues the bytes for each input recording on the port. One thread, like a driver's, hands
        ''' them on in the order they were sent.
        ''' </summary>
        Sub Send(port As Integer, bytes As Byte())
            SyncLock recordingDevices
                For Each device In recordingDevices
                    If device.Port = port Then deliveries.Add(New KeyValuePair(Of InputDevice, Byte())(device, bytes))
                Next
                If deliveryThread Is Nothing Then
                    deliveryThread = New Thread(AddressOf Deliver) With {.IsBackground = True, .Name = "MIDI loopback"}
                    deliveryThread.Start()
                End If
            End SyncLock
        End Sub

        Private Sub Deliver()
            For Each delivery In deliveries.GetConsumingEnumerable()
                delivery.Key.Receive(delivery.Value)
            Next
        End Sub
    End Module

    Public Class InputDevice
        Friend ReadOnly Port As Integer

        Public Event ChannelMessageReceived As EventHandler(Of ChannelMessageEventArgs)
        Public Event SysExMessageReceived As EventHandler(Of SysExMessageEventArgs)
        Public Event SysCommonMessageReceived As EventHandler(Of SysCommonMessageEventArgs)

        Public Shared ReadOnly Property DeviceCount As Integer
            Get
                Return Loopback.PortCount()
            End Get
        End Property

        Public Shared Function GetDeviceCapabilities(deviceID As Integer) As MidiInCaps
            Return New MidiInCaps With {.name = Loopback.PortName(deviceID)}
        End Function

        Public Sub New(deviceID As Integer)
            Loopback.CheckDeviceID(deviceID)
            Port = deviceID
        End Sub

        Public Sub StartRecording()
            Loopback.SetRecording(Me, True)
        End Sub

        Public Sub StopRecording()
            Loopback.SetRecording(Me, False)
        End Sub

        Public Sub Reset()
            StopRecording()
        End Sub

        Public Sub Close()
            StopRecording()
        End Sub

        ''' <summary>
        ''' The status byte tells the kind of message: F0 SysEx, F1 to F7 system common, below F0 a
        ''' channel message.
        ''' </summary>
        Friend Sub Receive(bytes As Byte())
            If Not Loopback.IsRecording(Me) Then Return
            If bytes(0) = &HF0 Then
                RaiseEvent SysExMessageReceived(Me, New SysExMessageEventArgs(New SysExMessage(bytes)))
            ElseIf bytes(0) > &HF0 Then
                RaiseEvent SysCommonMessageReceived(Me, New SysCommonMessageEventArgs(New SysCommonMessage(bytes)))
            Else
                RaiseEvent ChannelMessageReceived(Me, New ChannelMessageEventArgs(New ChannelMessage(bytes)))
            End If
        End Sub
    End Class

    Public MustInherit Class OutputDeviceBase
        Public Shared ReadOnly Property DeviceCount As Integer
            Get
                Return Loopback.PortCount()
            End Get
        End Property

        Public Shared Function GetDeviceCapabilities(deviceID As Integer) As MidiOutCaps
            Return New MidiOutCaps With {.name = Loopback.PortName(deviceID)}
        End Function
    End Class

    Public Class OutputDevice
        Inherits OutputDeviceBase
        Private ReadOnly port As Integer
        Private closed As Boolean

        Public Sub New(deviceID As Integer)
            Loopback.CheckDeviceID(deviceID)
            port = deviceID
        End Sub

        Public ReadOnly Property IsDisposed As Boolean
            Get
                Return closed
            End Get
        End Property

        Public Sub Send(message As ChannelMessage)
            SendBytes(message.GetBytes())
        End Sub

        Public Sub Send(message As SysExMessage)
            SendBytes(message.GetBytes())
        End Sub

        Public Sub Send(message As SysCommonMessage)
            SendBytes(message.GetBytes())
        End Sub

        Private Sub SendBytes(bytes As Byte())
            If closed Then Throw New ObjectDisposedException(NameOf(OutputDevice))
            Loopback.Send(port, bytes)
        End Sub

        ''' <summary>
        ''' A loopback port has no sounding notes to turn off.
        ''' </summary>
        Public Sub Reset()
        End Sub

        Public Sub Close()
            closed = True
        End Sub
    End Class

End Namespace
