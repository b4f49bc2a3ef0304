' Opens a MIDI output device by index and sends channel messages to it, clamping the data value.
' initializeOutput must succeed before SendMessage can reach a device. closeOutput resets and
' closes the device and also asks the background worker to cancel.
Imports Sanford.Multimedia.Midi
Imports System.ComponentModel

Public Class MIDIOutput
    Dim inDevice As InputDevice = Nothing
    Dim outDevice As OutputDevice = Nothing
    Dim context As System.Threading.SynchronizationContext
    Private WithEvents worker As New BackgroundWorker With {.WorkerSupportsCancellation = True}

    ''' <summary>
    ''' Returns -1 if no output devices exist or the device constructor throws, and 0 otherwise.
    ''' </summary>
    Public Function initializeOutput(ByVal outDeviceID As Integer) As Integer
        If OutputDeviceBase.DeviceCount = 0 Then
            Return -1
        End If

        Try
            outDevice = New OutputDevice(outDeviceID)
        Catch ex As Exception
            Return -1
        End Try
        Return 0
    End Function

    Public Function closeOutput() As Integer
        If IsNothing(outDevice) = False Then
            Try
                outDevice.Reset()
                outDevice.Close()
                worker.CancelAsync()
            Catch ex As Exception
                Return -1
            End Try
            Return 0
        Else
            Return -1
        End If
    End Function

    ''' <summary>
    ''' List positions match the IDs that initializeOutput accepts.
    ''' </summary>
    Public Shared Function GetMidiOutputDevices() As List(Of String)
        Dim list As New List(Of String)
        For i = 0 To OutputDeviceBase.DeviceCount - 1
            Dim midiOutCaps As MidiOutCaps = OutputDeviceBase.GetDeviceCapabilities(i)
            list.Add(midiOutCaps.name)
        Next
        Return list
    End Function

    Public Function getDeviceCount() As Integer
        Return OutputDeviceBase.DeviceCount
    End Function

    ''' <summary>
    ''' Only value is clamped to 0..127, so 200 becomes 127 and -5 becomes 0. Send failures are
    ''' silently ignored, including sending before a device is opened.
    ''' </summary>
    Public Sub SendMessage(ByVal command As ChannelCommand, ByVal midiChannel As Integer, ByVal midiKey As Integer, ByVal value As Integer)
        If value > 127 Then value = 127
        If value < 0 Then value = 0
        Dim message As New ChannelMessage(command, midiChannel, midiKey, value)

        Try
            outDevice.Send(message)
        Catch

        End Try
    End Sub

End Class
