' Example of the MIDI Show Control library: sends an MSC Go and a time code on MIDI output 0 and
' receives them through the library on MIDI input 0. Here the MIDI stand-in's loopback port
' carries them from output 0 to input 0 (see the README):
'     MIDI_LOOPBACK_PORTS=1 mono MscExample.exe
Module MscExample

    Sub Main()
        ' Input: the library decodes what arrives and raises MessageReceived and TimecodeReceived.
        Dim received As New Threading.CountdownEvent(2)
        Dim input As New MSC()
        AddHandler input.MessageReceived, Sub(message)
                                              Console.WriteLine("Received {0} {1} for device {2}: cue {3}, list {4}", message.commandFormat, message.commandType, message.deviceID, message.parameters(0), message.parameters(1))
                                              received.Signal()
                                          End Sub
        AddHandler input.TimecodeReceived, Sub(time)
                                               Console.WriteLine("Received time code {0:00}:{1:00}:{2:00}:{3:00} at {4}", time.hours, time.minutes, time.seconds, time.frames, time.rate)
                                               received.Signal()
                                           End Sub
        If input.initializeInput(0) = -1 Then
            Console.WriteLine("No MIDI device: set MIDI_LOOPBACK_PORTS=1")
            Return
        End If
        input.startCapture()

        ' Output: Go cue 5 of cue list 1 to all lighting devices (device ID 127 calls all).
        Dim output As New MSC()
        output.initializeOutput(0)
        output.showControl_Go(127, MSC.Command_Formats.Lighting, "5", "1", "")
        ' Time code goes out as eight quarter frames while the time code loop runs.
        output.startMTC()
        output.SendTimecode(New MSC.timecode With {.hours = 1, .minutes = 2, .seconds = 3, .frames = 4, .rate = MSC.timecodeType.TwentyFive})

        received.Wait(5000)
        output.closeOutput()
        input.closeInput()
    End Sub

End Module
