''' <summary>
''' MIDI Show Control and MIDI time code through the loopback ports of the MIDI stand-in: what an
''' MSC sends on output k is read back from input k.
''' </summary>
Public Class MscTests
    Private Const Lighting = MSC.Command_Formats.Lighting

    Shared Sub New()
        Environment.SetEnvironmentVariable("MIDI_LOOPBACK_PORTS", "3")
    End Sub

    Private Shared Function Take(Of T)(received As BlockingCollection(Of T)) As T
        Dim item As T = Nothing
        Assert.True(received.TryTake(item, 5000), "nothing arrived on the loopback input")
        Return item
    End Function

    <Fact>
    Public Sub ShowControlCommandsPutMscSysExOnTheWire()
        Dim wire As New BlockingCollection(Of String)
        Dim input As New InputDevice(0)
        AddHandler input.SysExMessageReceived, Sub(sender, e) wire.Add(BitConverter.ToString(e.Message.GetBytes()))
        input.StartRecording()
        Dim msc As New MSC()
        Assert.Equal(0, msc.initializeOutput(0))

        msc.showControl_Go(1, Lighting, "5", "1", "")
        Assert.Equal("F0-7F-01-02-01-01-35-00-31-F7", Take(wire))
        msc.showControl_Stop(1, Lighting, "5", "", "")
        Assert.Equal("F0-7F-01-02-01-02-35-F7", Take(wire))
        msc.showControl_Resume(1, Lighting, "5", "", "2")
        Assert.Equal("F0-7F-01-02-01-03-35-00-32-F7", Take(wire))
        Dim time As New MSC.timecode With {.hours = 1, .minutes = 2, .seconds = 3, .frames = 4, .rate = MSC.timecodeType.Thirty}
        msc.showControl_Timed_Go(1, Lighting, time, "5", "", "")
        Assert.Equal("F0-7F-01-02-01-04-61-02-03-04-00-35-F7", Take(wire))
        msc.showControl_Load(1, Lighting, "5", "1", "")
        Assert.Equal("F0-7F-01-02-01-05-35-00-31-F7", Take(wire))
        msc.showControl_Set(1, Lighting, 7, 100)
        Assert.Equal("F0-7F-01-02-01-06-07-00-64-00-F7", Take(wire))
        msc.showControl_Data(1, Lighting, MSC.Command_Types.cmd_Fire, "9")
        Assert.Equal("F0-7F-01-02-01-07-39-F7", Take(wire))

        ' Time code was never started, and the device still closes.
        Assert.Equal(0, msc.closeOutput())
        input.Close()
    End Sub

    <Fact>
    Public Sub SendTimecodeSendsEightQuarterFrames()
        Dim wire As New BlockingCollection(Of String)
        Dim input As New InputDevice(1)
        AddHandler input.SysCommonMessageReceived, Sub(sender, e) wire.Add(CInt(e.Message.SysCommonType).ToString("X2") & "-" & e.Message.Data1.ToString("X2"))
        input.StartRecording()
        Dim msc As New MSC()
        Assert.Equal(0, msc.initializeOutput(1))
        Assert.Equal(0, msc.startMTC())

        ' 01:02:03, frame 23 at 25 fps: frames 17, seconds 03, minutes 02, then rate 1 with hours 1 (21).
        msc.SendTimecode(New MSC.timecode With {.hours = 1, .minutes = 2, .seconds = 3, .frames = 23, .rate = MSC.timecodeType.TwentyFive})
        For Each piece In {"F1-07", "F1-11", "F1-23", "F1-30", "F1-42", "F1-50", "F1-61", "F1-72"}
            Assert.Equal(piece, Take(wire))
        Next

        msc.closeOutput()
        input.Close()
    End Sub

    <Fact>
    Public Sub InputDecodesShowControlAndTimecode()
        Dim messages As New BlockingCollection(Of MSC.MSC_Message)
        Dim times As New BlockingCollection(Of MSC.timecode)
        Dim receiver As New MSC()
        AddHandler receiver.MessageReceived, Sub(message) messages.Add(message)
        AddHandler receiver.TimecodeReceived, Sub(inTime) times.Add(inTime)
        Assert.Equal(0, receiver.initializeInput(2))
        Assert.Equal(0, receiver.startCapture())
        Dim sender As New MSC()
        Assert.Equal(0, sender.initializeOutput(2))
        Dim time As New MSC.timecode With {.hours = 1, .minutes = 2, .seconds = 3, .frames = 4, .rate = MSC.timecodeType.Thirty}

        sender.showControl_Timed_Go(1, Lighting, time, "5", "1", "")
        Dim received = Take(messages)
        Assert.Equal(1, received.deviceID)
        Assert.Equal(Lighting, received.commandFormat)
        Assert.Equal(MSC.Command_Types.cmd_Timed_Go, received.commandType)
        Assert.Equal(time, received.time)
        Assert.Equal({"5", "1"}, received.parameters)

        ' Full-frame time code: F0 7F 7F 01 01 hours minutes seconds frames F7.
        Dim device As New OutputDevice(2)
        device.Send(New SysExMessage(New Byte() {&HF0, &H7F, &H7F, 1, 1, &H61, 2, 3, 4, &HF7}))
        received = Take(messages)
        Assert.True(received.MTC)
        Assert.Equal(time, received.time)

        Assert.Equal(0, sender.startMTC())
        sender.SendTimecode(time)
        Assert.Equal(time, Take(times))

        sender.closeOutput()
        receiver.closeInput()
    End Sub
End Class
