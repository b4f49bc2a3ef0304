' Opens a MIDI input device by index and passes its channel messages on to listeners as
' ChannelReceived events. Call initializeInput first, then startCapture to begin recording, and
' closeInput to stop, reset and close the device. Each returns 0 on success or -1 on failure.
Imports Sanford.Multimedia.Midi

Public Class MIDIInput
    Dim inDevice As InputDevice = Nothing
    Dim outDevice As OutputDevice = Nothing
    Dim context As System.Threading.SynchronizationContext

    Public Event ChannelReceived(ByVal sender As Object, ByVal e As ChannelMessageEventArgs)
    Dim lastStatus As Integer = -1

    Private isValid As Boolean = True

    ''' <summary>
    ''' Returns -1 when no input devices exist or when opening the given index throws. Opening the
    ''' device does not start recording.
    ''' </summary>
    Public Function initializeInput(ByVal inDeviceID As Integer) As Integer
        If InputDevice.DeviceCount = 0 Then
            Return -1
        End If

        Try
            context = System.Threading.SynchronizationContext.Current

            inDevice = New InputDevice(inDeviceID)
            AddHandler inDevice.SysCommonMessageReceived, AddressOf sysCommonMessageReceived
            AddHandler inDevice.SysExMessageReceived, AddressOf sysExMessageReceived
            ' Only channel messages reach subscribers, because the system common and SysEx
            ' handlers are empty.
            AddHandler inDevice.ChannelMessageReceived, AddressOf channelMessageReceived
        Catch ex As Exception
            Return -1
        End Try
        Return 0
    End Function

    ''' <summary>
    ''' Names are listed in device index order, so a position in this list can be passed to
    ''' initializeInput.
    ''' </summary>
    Public Shared Function GetMidiInputDevices() As List(Of String)
        Dim list As New List(Of String)
        For i = 0 To InputDevice.DeviceCount - 1
            Dim midiInCaps As MidiInCaps = InputDevice.GetDeviceCapabilities(i)
            list.Add(midiInCaps.name)
        Next
        Return list
    End Function

    Public Function closeInput() As Integer
        If IsNothing(inDevice) = False Then
            Try
                inDevice.StopRecording()
                inDevice.Reset()
                inDevice.Close()
            Catch ex As Exception
                Return -1
            End Try
            Return 0
        Else
            Return -1
        End If
    End Function

    ''' <summary>
    ''' Returns -1 if no device was opened, because the call on Nothing throws inside the Try.
    ''' </summary>
    Public Function startCapture() As Integer
        Try
            inDevice.StartRecording()
        Catch ex As Exception
            Return -1
        End Try
        Return 0
    End Function

    Private Sub sysCommonMessageReceived(ByVal sender As Object, ByVal e As SysCommonMessageEventArgs)
    End Sub

    Private Sub sysExMessageReceived(ByVal sender As Object, ByVal e As SysExMessageEventArgs)
    End Sub

    Private Sub channelMessageReceived(ByVal sender As Object, ByVal e As ChannelMessageEventArgs)
        RaiseEvent ChannelReceived(sender, e)
    End Sub
End Class
