Imports System.Net
Imports System.Net.Sockets
Imports Sanford.Multimedia.Midi

''' <summary>
''' What leaves and enters the console from its start, as show\settings.xml says: DMX over Art-Net
''' and ESP-Net from the output loop, MIDI Show Control and time code during playback, and a
''' controller moving the control it is bound to and getting its level back. The network goes to
''' 127.0.0.1 and MIDI runs on the stand-in's loopback ports.
''' </summary>
Public Class OutputTests

    Private Shared Sub EditSettings(ByVal edit As Func(Of String, String))
        Dim path As String = Common.App_Data() & "show\settings.xml"
        IO.File.WriteAllText(path, edit(IO.File.ReadAllText(path)))
    End Sub

    ''' <summary>
    ''' The first packet on the socket whose channel 5 (after a header of the given length) is lit.
    ''' </summary>
    Private Shared Function LitPacket(ByVal socket As UdpClient, ByVal header As Integer) As Byte()
        Dim lit As Byte() = Nothing
        ' Evaluation mode blacks the output out for its first 3 seconds.
        WaitFor(Function()
                    While lit Is Nothing AndAlso socket.Available > 0
                        Dim packet As Byte() = socket.Receive(New IPEndPoint(IPAddress.Any, 0))
                        If packet(header + 4) > 0 Then lit = packet
                    End While
                    Return lit IsNot Nothing
                End Function, 10000)
        Return lit
    End Function

    <Fact>
    Public Sub AChannelCheckPastTheLastChannelIsRefused()
        NewAppData()
        Dim show As ShowData = NewShow()
        Assert.Equal(1, show.outputData.getUniverseCount())
        Assert.Equal(0, show.outputData.ExecuteCommand("cc 512"))
        Assert.Equal(-1, show.outputData.ExecuteCommand("cc 513"))
        Assert.Equal(-1, show.outputData.ExecuteCommand("cc 2:1"))
    End Sub

    <Fact>
    Public Sub APatchedDimmersLevelGoesOutOverArtNetAndESPNet()
        NewAppData()
        ' The default show already points both at 127.0.0.1.
        EditSettings(Function(s) s.Replace("<useArtnet>0</useArtnet>", "<useArtnet>-1</useArtnet>").Replace("<useESPnet>0</useESPnet>", "<useESPnet>-1</useESPnet>"))
        Using artNet As New UdpClient(New IPEndPoint(IPAddress.Loopback, 6454)), espNet As New UdpClient(New IPEndPoint(IPAddress.Loopback, 3333))
            Dim console As MainUIForm = StartConsole()
            Try
                Dim show As ShowData = console.showManager
                Dim dimmer As Group = AddDimmer(show, 4)
                dimmer.setOverrideValue(AttributeRegistry.getIndex("Intensity"), 40000)

                Dim frame As Byte() = LitPacket(artNet, 18)
                Assert.Equal("Art-Net" & vbNullChar, Text.Encoding.ASCII.GetString(frame, 0, 8))
                ' Universe 1 of the settings is port address 0.
                Assert.Equal(0, CInt(frame(14)) Or CInt(frame(15)) << 8)
                Assert.Equal(CByte(40000 \ 256), frame(18 + 4))
                Assert.Equal(0, frame.Skip(18).Where(Function(b, i) i <> 4 AndAlso b <> 0).Count())

                frame = LitPacket(espNet, 9)
                Assert.Equal("ESDD", Text.Encoding.ASCII.GetString(frame, 0, 4))
                ' ESP-Net universe 0 of the file is 1 in the settings and the packet.
                Assert.Equal(1, frame(4))
                Assert.Equal(CByte(40000 \ 256), frame(9 + 4))
            Finally
                CloseConsole(console)
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub PlaybackSendsTheMarkersGoAndTimeCode()
        NewAppData()
        Environment.SetEnvironmentVariable("MIDI_LOOPBACK_PORTS", "1")
        EditSettings(Function(s) s.Replace("<MSCOutput>0</MSCOutput>", "<MSCOutput>-1</MSCOutput>").Replace("<MTCOutput>0</MTCOutput>", "<MTCOutput>-1</MTCOutput>").Replace("</settings>", "<midiOutputDevice>Loopback 1</midiOutputDevice>" & vbLf & "</settings>"))
        ' An MSC marker half way through the default show's one-second cue: GO cue 5 in list 1 to
        ' every lighting device.
        Dim cues As String = Common.App_Data() & "show\cues\Cues.xml"
        Dim variables As String = String.Concat({"msc_label", "House", "command_count", "1", "device_cmd0", "127", "format_cmd0", "1", "type_cmd0", "1", "param1_cmd0", "5", "param2_cmd0", "1", "param3_cmd0", ""}.
            Select(Function(v, i) If(i Mod 2 = 0, "<markerVariable><markerVarName>" & v & "</markerVarName>", "<markerVarValue>" & v & "</markerVarValue></markerVariable>")))
        IO.File.WriteAllText(cues, IO.File.ReadAllText(cues).Replace("<markerList>", "<markerList>" & vbLf & "<marker><markerType>2</markerType><markerTime>0.5</markerTime><markerRelative>-1</markerRelative><markerData>" & variables & "</markerData></marker>"))

        Dim sysEx As New Concurrent.ConcurrentQueue(Of Byte())
        Dim quarterFrames As New Concurrent.ConcurrentQueue(Of Integer)
        Dim port As New InputDevice(0)
        AddHandler port.SysExMessageReceived, Sub(sender, e) sysEx.Enqueue(e.Message.GetBytes())
        AddHandler port.SysCommonMessageReceived, Sub(sender, e) quarterFrames.Enqueue(e.Message.Data1)
        port.StartRecording()
        Dim console As MainUIForm = StartConsole()
        Try
            console.showManager.transport.setPosition(0, True)
            console.showManager.transport.PlayPause()
            WaitFor(Function() Not console.showManager.transport.isPlaying AndAlso sysEx.Count > 0 AndAlso quarterFrames.Count >= 8)
            Assert.Equal({&HF0, &H7F, 127, 2, 1, 1, Asc("5"), 0, Asc("1"), &HF7}, sysEx.Single().Select(Function(b) CInt(b)))
            ' Each frame goes out in eight quarter frames, pieces 0 to 7.
            Assert.Equal(Enumerable.Range(0, 8), quarterFrames.Take(8).Select(Function(b) b >> 4))
        Finally
            CloseConsole(console)
            port.Close()
            Environment.SetEnvironmentVariable("MIDI_LOOPBACK_PORTS", Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' A node as the binding editor's SaveNodes writes it.
    ''' </summary>
    Private Shared Function NodeXml(ByVal type As String, ByVal bindable As String, ByVal pins As String) As String
        Return "<node>" & vbLf & "<nodeType>" & type & "</nodeType>" & vbLf & "<nodeTitle></nodeTitle>" & vbLf & "<nodeID>" & Guid.NewGuid.ToString & "</nodeID>" & vbLf &
            "<nodeX>0</nodeX>" & vbLf & "<nodeY>0</nodeY>" & vbLf & "<nodeShowValues>False</nodeShowValues>" & vbLf &
            "<nodeSettings>" & vbLf & "<nodeVariable>" & vbLf & "<nodeVariableName>bindable</nodeVariableName>" & vbLf & "<nodeVariableValue>" & bindable & "</nodeVariableValue>" & vbLf & "</nodeVariable>" & vbLf & "</nodeSettings>" & vbLf &
            "<pins>" & vbLf & pins & "</pins>" & vbLf & "</node>" & vbLf
    End Function

    Private Shared Function PinXml(ByVal name As String, ByVal direction As NodePin.PinDirection, Optional ByVal id As Guid = Nothing, Optional ByVal connection As Guid = Nothing) As String
        If id = Guid.Empty Then id = Guid.NewGuid
        Return "<pin>" & vbLf & "<pinName>" & name & "</pinName>" & vbLf & "<pinID>" & id.ToString & "</pinID>" & vbLf & "<pinDirection>" & CInt(direction) & "</pinDirection>" & vbLf &
            "<pinFormat>" & CInt(NodePin.ValueType.valDouble) & "</pinFormat>" & vbLf & "<pinShowValue>False</pinShowValue>" & vbLf &
            If(connection = Guid.Empty, "", "<pinConnection>" & connection.ToString & "</pinConnection>" & vbLf) & "</pin>" & vbLf
    End Function

    ''' <summary>
    ''' Binding input "Loopback 2", output "Loopback 1" and the enabled map Faders: controller 7
    ''' on channel 0 of the input into the first submaster's level, and that level out as controller
    ''' 7 on the output, as the binding editor's SaveNodes writes it.
    ''' </summary>
    Private Shared Function BindingSettings(ByVal settings As String) As String
        Dim messages As String() = {"Note Off", "Note On", "Poly Pressure", "Controller", "Program Change", "Channel Pressure", "Pitch Bend"}
        Dim controller As Guid = Guid.NewGuid, faderValue As Guid = Guid.NewGuid
        Dim midiPins As String = String.Concat(messages.Select(Function(n) PinXml(n, NodePin.PinDirection.output, If(n = "Controller", controller, Guid.Empty))))
        Dim submasterPins As String = String.Concat({"Value", "Add Value", "Subtract Value", "Action A", "Action B", "Forward", "Back"}.
            Select(Function(n) PinXml(n, NodePin.PinDirection.input, connection:=If(n = "Value", controller, Guid.Empty)))) &
            String.Concat({"Fader Value", "Forward Value", "Back Value"}.Select(Function(n) PinXml(n, NodePin.PinDirection.output, If(n = "Fader Value", faderValue, Guid.Empty))))
        Dim feedbackPins As String = String.Concat(messages.Select(Function(n) PinXml(n, NodePin.PinDirection.input, connection:=If(n = "Controller", faderValue, Guid.Empty))))
        IO.File.WriteAllText(Common.App_Data() & "Bindings\Faders.xml", "<nodes>" & vbLf & "<version>" & Common.versionNum & "</version>" & vbLf &
            NodeXml("Midi In", "Loopback 2\Input\Channel 0\Note 7", midiPins) & NodeXml("Bindable Control", "Submasters Panel\Submaster 1", submasterPins) &
            NodeXml("Midi Out", "Loopback 1\Output\Channel 0\Note 7", feedbackPins) & "</nodes>" & vbLf)
        ' The controls of a console started earlier in this process are still registered, and the
        ' first registration of a path wins.
        BindingRegistry.bindableObjects.Clear()
        Return settings.Replace("</settings>", "<MIDIBindingInputs>" & vbLf & "<MIDIBindingInput>Loopback 2</MIDIBindingInput>" & vbLf & "</MIDIBindingInputs>" & vbLf &
                                "<MIDIBindingOutputs>" & vbLf & "<MIDIBindingOutput>Loopback 1</MIDIBindingOutput>" & vbLf & "</MIDIBindingOutputs>" & vbLf &
                                "<EnabledBindingMaps>" & vbLf & "<EnabledBindingMap>Faders</EnabledBindingMap>" & vbLf & "</EnabledBindingMaps>" & vbLf & "</settings>")
    End Function

    Private Shared Sub MovesTheSubmaster(ByVal console As MainUIForm, ByVal level As Integer)
        Dim controllerOut As New OutputDevice(1)
        controllerOut.Send(New ChannelMessage(ChannelCommand.Controller, 0, 7, level))
        controllerOut.Close()
        WaitFor(Function() Math.Abs(console.showManager.submasters(0).value - level / 127) < 0.00001)
    End Sub

    <Fact>
    Public Sub AControllerOnTheBindingInputMovesTheBoundSubmaster()
        NewAppData()
        Environment.SetEnvironmentVariable("MIDI_LOOPBACK_PORTS", "2")
        EditSettings(AddressOf BindingSettings)
        Dim feedback As New Concurrent.ConcurrentQueue(Of Integer)
        Dim port As New InputDevice(0)
        AddHandler port.ChannelMessageReceived, Sub(sender, e) feedback.Enqueue(e.Message.Data2)
        port.StartRecording()
        Dim console As MainUIForm = StartConsole()
        Try
            MovesTheSubmaster(console, 100)
            ' The fader's level goes back out on the binding output, as to a motorised fader.
            WaitFor(Function() feedback.Contains(100))
        Finally
            CloseConsole(console)
            port.Close()
            Environment.SetEnvironmentVariable("MIDI_LOOPBACK_PORTS", Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' OK in the settings dialog sets the MIDI devices up again: the binding devices and maps it
    ''' has no controls for stay, and time code goes on.
    ''' </summary>
    <Fact>
    Public Sub AfterTheSettingsDialogBindingsAndTimeCodeStillWork()
        NewAppData()
        Environment.SetEnvironmentVariable("MIDI_LOOPBACK_PORTS", "2")
        EditSettings(Function(s) BindingSettings(s.Replace("<MTCOutput>0</MTCOutput>", "<MTCOutput>-1</MTCOutput>").Replace("<MSCOutput>0</MSCOutput>", "<MSCOutput>-1</MSCOutput>").Replace("</settings>", "<midiOutputDevice>Loopback 1</midiOutputDevice>" & vbLf & "</settings>")))
        Dim quarterFrames As Integer
        Dim port As New InputDevice(0)
        AddHandler port.SysCommonMessageReceived, Sub(sender, e) Threading.Interlocked.Increment(quarterFrames)
        port.StartRecording()
        Dim console As MainUIForm = StartConsole()
        Try
            Answer(Of settingsDialog)(Sub(d) d.OK_Button.PerformClick())
            console.SettingsMenu.PerformClick()
            MovesTheSubmaster(console, 90)
            console.showManager.transport.setPosition(0, True)
            console.showManager.transport.PlayPause()
            WaitFor(Function() quarterFrames >= 8)
        Finally
            CloseConsole(console)
            port.Close()
            Environment.SetEnvironmentVariable("MIDI_LOOPBACK_PORTS", Nothing)
        End Try
    End Sub

End Class
