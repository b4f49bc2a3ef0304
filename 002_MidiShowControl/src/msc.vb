Imports Sanford.Multimedia.Midi
Imports Sanford.Multimedia.Timers
Imports System.Threading

Public Class MSC


    '--------------------------------------------------------------------------
    'Define constants
    '--------------------------------------------------------------------------
    Private Const delimiter As Short = &H0S
    ''' <summary>
    ''' F0 starts a SysEx message and 7F marks it as universal real-time. Every MSC and full-frame
    ''' timecode message starts with these two bytes.
    ''' </summary>
    Private Const startHexA As Short = &HF0S
    Private Const startHexB As Short = &H7FS
    Private Const endHex As Short = &HF7S
    Private Const subID As Short = &H2S
    Private Const SysExBufferSize As Integer = 128
    '--------------------------------------------------------------------------
    'MIDI SHOW CONTROL dataset
    '--------------------------------------------------------------------------

    Enum Command_Formats As Integer
        reserved = 0 'reserved
        'category: lighting
        Lighting = 1 'all lighting devices
        Moving_Lights = 2 'all moving lights
        Color_Changers = 3 'all color effects units
        Strobes = 4 'all strobes
        Lasers = 5 'all lasers
        Chasers = 6 'all chasers
        'category sound
        Sound = 16 'all sound devices
        Music = 17 'all music devices
        CD_Players = 18 'all CD players
        EPROM_Playback = 19 'all EPROM players
        Audio_Tape_Machines = 20 'all audio tape machines
        Intercoms = 21 'all intercoms
        Amplifiers = 22 'all amplifiers
        Audio_Effects_Devices = 23 'all audio effect devices
        Equalizers = 24 'all equalizers
        'category machinery
        Machinery = 32 'all machinery
        Rigging = 33 'all rigging
        Flys = 34 'all flying effects
        Lifts = 35 'all lifts
        Turntables = 36 'all turntables
        Trusses = 37 'all trusses
        Robots = 38 'all robots
        Animation = 39 'all animation systems
        Floats = 40 'all floats
        Breakaways = 41 'all breakaways
        Barges = 42 'all barges
        'cateogry video
        Video = 48 'all video devices
        Video_Tape_Machines = 49 'all video tape machines
        Video_Cassette_Machines = 50 'all video cassette machines
        Video_Disc_Players = 51 'all video disc players
        Video_Switchers = 52 'all video switchers
        Video_Effects = 53 'all video effects
        Video_Character_Generators = 54 'all video character generators
        Video_Still_Stores = 55 'all video still store
        Video_Monitors = 56 'all video monitors
        'category projection
        Projection = 64 'all projection devices
        Film_Projectors = 65 'all film projectors
        Slide_Projectors = 66 'all slide projectors
        Video_Projectors = 67 'all video projectors
        Dissolvers = 68 'all dissolvers
        Shutter_Controls = 69 'all shutter controls
        'category process control
        Process_Control = 80 'all process control
        Hydraulic_Oil = 81 'all hydraulic oil
        H20 = 82 'all water
        CO2 = 83 'all co2
        Compressed_Air = 84 'all compressed air
        Natural_Gas = 85 'all natural gas
        Fog = 86 'all fog
        Smoke = 87 'all smoke
        Cracked_Haze = 88 'all cracked haze
        'category pyro
        Pyro = 96 'all pyro devices
        Fireworks = 97 'all fireworks
        Explosions = 98 'all explosions
        Flame = 99 'all flame effects
        Smoke_Pots = 100 'all smoke pots
        All_Types = 127 'all types
        'rest of range reserved
    End Enum


    Enum Command_Types As Integer
        cmd_Reserved = 0
        cmd_Go = 1 'execute cue
        cmd_Stop = 2 'stop cue
        cmd_Resume = 3 'resume cue
        cmd_Timed_Go = 4 'timed go
        cmd_Load = 5 'load cue
        cmd_Set = 6 'set text
        cmd_Fire = 7 'system macro
        cmd_All_Off = 8 'all off
        cmd_Restore = 9 'restore
        cmd_Reset = 10 'reset
        cmd_Go_Off = 11 'go/off
        'standard calls
        cmd_Go_Jam_Clock = 16 'manual advance timecode
        cmd_Standby_Plus = 17 'go to next cue in cue list
        cmd_Standby_Minus = 18 'go to previous cue in cue list
        cmd_Sequence_Plus = 19 'increment cue number and execute
        cmd_Sequence_Minus = 20 'decrement cue number
        cmd_Start_Clock = 21 'start timecode
        cmd_Stop_Clock = 22 'stop timecode
        cmd_Zero_Clock = 23 'set timecode to all zeroes
        cmd_Set_Clock = 24 'set timecode
        cmd_MTC_Chase_On = 25 'start chase mode
        cmd_MTC_Chase_Off = 26 'stop chase mode
        'extended timecode
        cmd_Open_Cue_List = 27 'open cue list
        cmd_Close_Cue_List = 28 'close cue list
        cmd_Open_Cue_Path = 29 'open cue path
        'everything else reserved
    End Enum

    '--------------------------------------------------------------------------
    'Other Data structures
    '--------------------------------------------------------------------------
    Enum timecodeType
        ''' <summary>
        ''' These values are the two-bit rate code carried in MTC and MSC timecode. Their order and
        ''' numbers must not change, because they are shifted straight into and out of the wire
        ''' bytes.
        ''' </summary>
        TwentyFour = 0
        TwentyFive = 1
        SMPTEDropFrame = 2
        Thirty = 3
    End Enum

    Structure timecode
        Dim hours As Integer
        Dim minutes As Integer
        Dim seconds As Integer
        Dim frames As Integer
        Dim subframe As Integer
        Dim rate As timecodeType
    End Structure

    ''' <summary>
    ''' Parameters holds the strings in wire order: cue number, then list, then path. Data holds the
    ''' raw bytes between the command type and the closing F7. MTC is set only for full-frame
    ''' timecode messages.
    ''' </summary>
    Structure MSC_Message
        Dim deviceID As Integer
        Dim commandFormat As Command_Formats
        Dim commandType As Command_Types
        Dim parameters As List(Of String)
        Dim data As Byte()
        Dim time As timecode
        Dim usesTimecode As Boolean
        Dim MTC As Boolean
    End Structure

    '-------------------------------------------------------------------------
    ' EVENTS
    '-------------------------------------------------------------------------
    Delegate Sub MTCProcessEndedEventHandler()
    Delegate Sub MessageReceivedEventHandler(message As MSC_Message)
    Delegate Sub TimecodeReceivedEventHandler(inTime As timecode)
    Event MTCProcessEnded As MTCProcessEndedEventHandler
    Event MessageReceived As MessageReceivedEventHandler
    Event TimecodeReceived As TimecodeReceivedEventHandler

    '-------------------------------------------------------------------------
    ' Global MSC variables
    '-------------------------------------------------------------------------
    Dim inDevice As InputDevice = Nothing
    Dim outDevice As OutputDevice = Nothing
    Dim context As SynchronizationContext
    ''' <summary>
    ''' Quarter-frame input fills this field piece by piece, so between pieces it can hold a mix of
    ''' two frames.
    ''' </summary>
    Public currentTime As timecode
    WithEvents worker As New System.ComponentModel.BackgroundWorker

    '-------------------------------------------------------------------------
    ' MTC in
    '-------------------------------------------------------------------------
    Dim lastStatus As Integer = -1
    Dim isValid As Boolean = True
   
    ''' <summary>
    ''' Returns 0 on success and -1 when there are no input devices or the device will not open.
    ''' Recording does not start here, so startCapture must be called next.
    ''' </summary>
    Function initializeInput(inDeviceID As Integer) As Integer

        ' If there are no devices, quit early
        If InputDevice.DeviceCount = 0 Then
            Return -1
        End If

        ' Open input device with ID set in user preferences
        Try
            context = SynchronizationContext.Current
            inDevice = New InputDevice(inDeviceID)
            AddHandler inDevice.SysCommonMessageReceived, AddressOf sysCommonMessageReceived
            AddHandler inDevice.SysExMessageReceived, AddressOf sysExMessageReceived
        Catch ex As Exception
            Return -1
        End Try

        Return 0

    End Function

    ''' <summary>
    ''' Returns -1 if input was never opened. Recording is stopped before the device is reset and
    ''' closed.
    ''' </summary>
    Function closeInput() As Integer
        If Not IsNothing(inDevice) Then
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
    ''' Needs a successful initializeInput first. If inDevice is still Nothing, the exception is
    ''' caught and -1 is returned.
    ''' </summary>
    Function startCapture() As Integer
        Try
            inDevice.StartRecording()
        Catch ex As Exception
            Return -1
        End Try
        Return 0
    End Function

    Private Sub sysCommonMessageReceived(sender As Object, e As SysCommonMessageEventArgs)
        'for midi timecode
        Dim status As Integer = e.Message.Data1 >> 4
        Dim valuesCode As Integer = e.Message.Data1 And &HF

        ' Pieces must arrive as 0, 1, 2 and so on. Because lastStatus starts at -1, a frame joined
        ' partway through is marked invalid and is not reported.
        If (status <> lastStatus + 1) Then
            isValid = False
        End If

        lastStatus = status

        Select Case status
            Case 0
                currentTime.frames = valuesCode
            Case 1
                currentTime.frames = currentTime.frames Or (valuesCode << 4)
            Case 2
                currentTime.seconds = valuesCode
            Case 3
                currentTime.seconds = currentTime.seconds Or (valuesCode << 4)
            Case 4
                currentTime.minutes = valuesCode
            Case 5
                currentTime.minutes = currentTime.minutes Or (valuesCode << 4)
            Case 6
                currentTime.hours = valuesCode
            Case 7
                ' In piece 7, bit 0 is hours bit 4 and bits 1 and 2 are the rate. For example,
                ' nibble 6 gives hours bit 0 and rate 3, which is Thirty.
                currentTime.hours = currentTime.hours Or ((valuesCode And 1) << 4)
                currentTime.rate = CType((valuesCode And &H6) >> 1, timecodeType)

                ' The event fires only after all eight pieces have arrived in order. The handler
                ' gets a copy of the structure.
                If (isValid) Then
                    RaiseEvent TimecodeReceived(currentTime)
                End If
                ' Reset so that the next frame must start again at piece 0.
                lastStatus = -1
                isValid = True
        End Select
    End Sub

    Private Sub sysExMessageReceived(sender As Object, e As SysExMessageEventArgs)
        Dim inMessage As MSC_Message
        inMessage.parameters = New List(Of String)
        Dim curParameter As String = ""
        Dim foundTime As Boolean = False
        Dim timecodeIn As timecode
        Dim timecodeCount As Integer = 0

        ' Byte 3 is the sub-ID after F0 7F and the device ID. A value of 2 is MSC (the same as
        ' subID) and 1 is full-frame timecode.
        If (e.Message.Item(3) = &H2S) Then
            'MSC message
            For i As Integer = 0 To e.Message.Length - 1
                If (i = 2) Then
                    'device ID
                    inMessage.deviceID = e.Message(i)
                ElseIf (i = 4) Then
                    'command format
                    inMessage.commandFormat = CType(e.Message(i), Command_Formats)
                ElseIf (i = 5) Then
                    'command type
                    inMessage.commandType = CType(e.Message(i), Command_Types)
                    If (e.Message.Length > 6) Then
                        'data included
                        Dim data(0 To e.Message.Length - 8) As Byte
                        Array.Copy(e.Message.GetBytes(), 6, data, 0, data.Length)
                        inMessage.data = data
                    End If
                ElseIf (i > 5 And i < e.Message.Length - 1) Then
                    'parameters
                    If (usesTimecode(inMessage.commandType) = True And foundTime = False) Then
                        'add in timecode data
                        Select Case timecodeCount
                            Case 0
                                ' Bits 0 to 4 are hours and bits 5 and 6 are the rate. For
                                ' example, &H61 gives hours 1 and rate 3.
                                timecodeIn.hours = e.Message(i) And &H1FS
                                timecodeIn.rate = (e.Message(i) And &H60S) >> 5
                            Case 1
                                timecodeIn.minutes = e.Message(i)
                            Case 2
                                timecodeIn.seconds = e.Message(i)
                            Case 3
                                timecodeIn.frames = e.Message(i)
                            Case 4
                                timecodeIn.subframe = e.Message(i)
                                'end of timecode data
                                inMessage.time = timecodeIn
                                inMessage.usesTimecode = True
                                foundTime = True
                        End Select
                        timecodeCount += 1
                    Else
                        ' A 00 byte closes the current string. The last string is added when the
                        ' F7 index is reached, so a message with no parameter bytes still yields
                        ' one empty string.
                        If (e.Message(i) = &H0S) Then
                            'delimiter
                            inMessage.parameters.Add(curParameter)
                            curParameter = ""
                        Else
                            ' Each byte becomes one character.
                            curParameter += CStr(Chr(e.Message(i)))
                        End If
                    End If
                ElseIf (i = e.Message.Length - 1) Then
                    'last index in buffer
                    inMessage.parameters.Add(curParameter)
                End If
            Next
        ElseIf (e.Message(3) = &H1S) Then
            'MTC full frame
            For i As Integer = 5 To e.Message.Length - 1
                If (foundTime = False) Then


                    Select Case timecodeCount
                        Case 0
                            timecodeIn.hours = e.Message(i) And &H1FS
                            timecodeIn.rate = (e.Message(i) And &H60S) >> 5
                        Case 1
                            timecodeIn.minutes = e.Message(i)
                        Case 2
                            timecodeIn.seconds = e.Message(i)
                        Case 3
                            timecodeIn.frames = e.Message(i)
                            'end of timecode data
                            inMessage.time = timecodeIn
                            inMessage.usesTimecode = True
                            foundTime = True
                            inMessage.MTC = True
                    End Select
                    timecodeCount += 1
                End If
            Next
        End If

        ' Raise the MessageReceived event
        RaiseEvent MessageReceived(inMessage)


    End Sub

    Private Function usesTimecode(cmd As Command_Types) As Boolean
        Select Case cmd
            Case Command_Types.cmd_Timed_Go
                Return True
            Case Else
                Return False
        End Select
    End Function


    ''' <summary>
    ''' Returns 0 on success and -1 when there are no output devices or the device will not open.
    ''' </summary>
    Function initializeOutput(outDeviceID As Integer) As Integer
        'Open midi device for MSC output
        ' If there are no devices, quit early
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

    ''' <summary>
    ''' Returns -1 if the worker is already running. Stopping is cooperative, and MTCProcessEnded is
    ''' raised once the loop exits.
    ''' </summary>
    Function startMTC() As Integer
        If (Not worker.IsBusy) Then
            worker.WorkerSupportsCancellation = True
            worker.RunWorkerAsync()
            Return 0
        Else
            Return -1
        End If
    End Function

    Function stopMTC() As Integer
        If (worker.IsBusy) Then
            worker.CancelAsync()
            Return 0
        Else
            Return -1
        End If
    End Function

    ''' <summary>
    ''' The worker loop also ends on its own once outDevice is Nothing or disposed.
    ''' </summary>
    Function closeOutput() As Integer
        If Not IsNothing(outDevice) Then
            Try
                outDevice.Reset()
                outDevice.Close()
                stopMTC()
            Catch ex As Exception
                Return -1
            End Try
            Return 0
        Else
            Return -1
        End If
    End Function

    Function getDeviceCount() As Integer
        Return Sanford.Multimedia.Midi.OutputDeviceBase.DeviceCount
    End Function

    ''' <summary>
    ''' The layout is F0 7F deviceID 02 format command bytes F7, so str has command.Length + 6
    ''' elements. Each value is narrowed with CType to Byte, so a value outside 0 to 255 throws
    ''' OverflowException unless overflow checks are off.
    ''' </summary>
    Private Sub sendMessage(deviceID As Short, commandFormat As Command_Formats, command As Short())
        Dim str(0 To command.Length + 5) As Short
        ' Get the product of SysEx start, all call ID, sub ID 1, all call command format, command, and SysEx end
        str(0) = startHexA
        str(1) = startHexB
        str(2) = deviceID
        str(3) = subID
        str(4) = CType(commandFormat, Short)
        command.CopyTo(str, 5)
        ' Get MSC command in proper format
        str(str.Length - 1) = endHex
        Dim sysExMSC(0 To str.Length - 1) As Byte
        sysExMSC(0) = startHexA
        For u = 0 To str.Length - 1
            sysExMSC(u) = CType(str(u), Byte)
        Next
        Dim msgToSend As SysExMessage = New SysExMessage(sysExMSC)
        ' Send MSC command
        outDevice.Send(msgToSend)
    End Sub

    '-------------------------------------------------------------------------
    'FUNCTIONS FOR SENDING ALL DEFINED MSC COMMANDS
    '-------------------------------------------------------------------------

    Public Sub showControl_Data(deviceID As Integer, commandFormat As Command_Formats, commandType As Command_Types, data As String)
        Dim commandOut(0 To 0) As Short
        commandOut(0) = CType(commandType, Short)
        commandOut = addParameters(commandOut, data, False)
        sendMessage(CType(deviceID, Short), commandFormat, commandOut)
    End Sub

    ''' <summary>
    ''' The cue number follows the command byte with no delimiter. List and path are each preceded
    ''' by 00 and are left out entirely when empty. For example, Go "5", "1", "" gives 01 35 00 31.
    ''' </summary>
    Public Sub showControl_Go(deviceID As Integer, commandFormat As Command_Formats, cueNumber As String, cueList As String, cuePath As String)
        ' GO command
        Dim commandOut(0 To 0) As Short
        commandOut(0) = 1
        commandOut = addParameters(commandOut, cueNumber, False)
        commandOut = addParameters(commandOut, cueList, True)
        commandOut = addParameters(commandOut, cuePath, True)
        ' Send GO command
        sendMessage(CType(deviceID, Short), commandFormat, commandOut)
    End Sub

    Public Sub showControl_Stop(deviceID As Integer, commandFormat As Command_Formats, cueNumber As String, cueList As String, cuePath As String)
        ' STOP command
        Dim commandOut(0 To 0) As Short
        commandOut(0) = 2
        commandOut = addParameters(commandOut, cueNumber, False)
        commandOut = addParameters(commandOut, cueList, True)
        commandOut = addParameters(commandOut, cuePath, True)
        ' Send STOP command
        sendMessage(CType(deviceID, Short), commandFormat, commandOut)
    End Sub

    Public Sub showControl_Resume(deviceID As Integer, commandFormat As Command_Formats, cueNumber As String, cueList As String, cuePath As String)
        ' RESUME command
        Dim commandOut(0 To 0) As Short
        commandOut(0) = 3
        commandOut = addParameters(commandOut, cueNumber, False)
        commandOut = addParameters(commandOut, cueList, True)
        commandOut = addParameters(commandOut, cuePath, True)
        ' Send RESUME command
        sendMessage(CType(deviceID, Short), commandFormat, commandOut)
    End Sub

    ''' <summary>
    ''' The five timecode bytes come right after the command, and the cue number follows them with
    ''' no delimiter. The receive side relies on this when it reads exactly five timecode bytes.
    ''' </summary>
    Public Sub showControl_Timed_Go(deviceID As Integer, commandFormat As Command_Formats, time As timecode, cueNumber As String, cueList As String, cuePath As String)
        Dim commandOut(0 To 0) As Short
        commandOut(0) = 4
        commandOut = addParameters(commandOut, timecodeToBytes(time), False)
        commandOut = addParameters(commandOut, cueNumber, False)
        commandOut = addParameters(commandOut, cueList, True)
        commandOut = addParameters(commandOut, cuePath, True)
        ' Send TIMED GO command
        sendMessage(CType(deviceID, Short), commandFormat, commandOut)
    End Sub

    Public Sub showControl_Load(deviceID As Integer, commandFormat As Command_Formats, cueNumber As String, cueList As String, cuePath As String)
        'LOAD Command 
        Dim commandOut(0 To 0) As Short
        commandOut(0) = 5
        commandOut = addParameters(commandOut, cueNumber, False)
        commandOut = addParameters(commandOut, cueList, True)
        commandOut = addParameters(commandOut, cuePath, True)
        'Send LOAD command
        sendMessage(CType(deviceID, Short), commandFormat, commandOut)
    End Sub

    ''' <summary>
    ''' Only the command, control and value are sent; control and value are each followed by 00.
    ''' Both are narrowed to Short here and to Byte in sendMessage, so only 0 to 255 pass.
    ''' </summary>
    Public Sub showControl_Set(deviceID As Integer, commandFormat As Command_Formats, control As Integer, value As Integer, Optional time As timecode = Nothing)
        Dim commandOut(0 To 0) As Short
        commandOut(0) = 6

        Dim controlBytes As Byte() = BitConverter.GetBytes(control)
        Dim valueBytes As Byte() = BitConverter.GetBytes(value)
        Dim bytes As Object() = New Object(controlBytes.Count + valueBytes.Count) {}
        bytes(0) = commandOut

        controlBytes.CopyTo(bytes, 1)
        valueBytes.CopyTo(bytes, 3)
        sendMessage(CType(deviceID, Short), commandFormat, {commandOut(0), CType(control, Short), &H0S, CType(value, Short), &H0S})
    End Sub

    '--------------------------------------------------------------------------
    ' MTC Code
    '--------------------------------------------------------------------------


    Private Sub worker_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles worker.DoWork
        ' This is the quarter-frame piece index, 0 to 7, for the frame being sent.
        Dim status As Integer = 0
        frameTimer.Start()
        While (Not worker.CancellationPending)
            Try
                If (outDevice Is Nothing) Then
                    Exit While
                ElseIf (outDevice.IsDisposed) Then
                    Exit While
                End If

                If (Not outDevice Is Nothing) Then

                    If outgoingList.Count > 0 Then

                        'send MIDI data
                        Dim fps As Double = 24

                        Select Case outgoingList(0).rate
                            Case timecodeType.TwentyFour
                                fps = 24
                            Case timecodeType.TwentyFive
                                fps = 25
                            Case timecodeType.SMPTEDropFrame
                                fps = 29.97
                            Case timecodeType.Thirty
                                fps = 30
                        End Select

                        ' Four pieces go out per frame period, so a full timecode takes two
                        ' frames. For example, at 25 fps a piece goes every 10 ms and all eight
                        ' take 80 ms.
                        If frameTimer.ElapsedMilliseconds >= 250 / fps Then
                            SyncLock syncObject
                                ' A frames value not below fps is not sent, but the piece index
                                ' still advances.
                                If (outgoingList.Item(0).frames < fps) Then
                                    outDevice.Send(New SysCommonMessage(SysCommonType.MidiTimeCode, byteFromTimecode(outgoingList.Item(0), status)))
                                End If
                            End SyncLock

                            ' Only the first queued timecode is ever sent. After its eighth piece
                            ' the whole queue is emptied, including entries added in the meantime.
                            If (status = 7) Then
                                status = 0
                                SyncLock syncObject
                                    outgoingList.Clear()
                                End SyncLock
                            Else
                                status += 1
                            End If

                            frameTimer.Restart()
                        End If
                    Else
                        ' Yields the thread while the queue is empty. Otherwise the loop polls the
                        ' stopwatch.
                        Thread.Sleep(0)
                    End If
                End If
            Catch
            End Try
        End While

    End Sub

    Private Sub worker_RunWorkerCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles worker.RunWorkerCompleted
        RaiseEvent MTCProcessEnded()
    End Sub

    Dim frameTimer As New Stopwatch()
    Dim syncObject As New Object()
    Dim outgoingList As New List(Of MidiShowControl.MSC.timecode)

    ''' <summary>
    ''' Callers may enqueue from any thread. The lock is shared with the send and clear steps in the
    ''' worker.
    ''' </summary>
    Sub SendTimecode(tc As MidiShowControl.MSC.timecode)
        SyncLock (syncObject)
            outgoingList.Add(tc)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Even pieces carry a low nibble and odd pieces a high nibble: 0-1 frames, 2-3 seconds, 4-5
    ''' minutes, 6-7 rate with hours. For example, frames 23 (&amp;H17) at piece 1 gives &amp;H11.
    ''' </summary>
    Private Function byteFromTimecode(tc As timecode, status As Integer) As Byte
        Dim bc As Byte() = timecodeToBytes(tc)
        Dim i As Byte = CType(status << 4, Byte)

        If (status = 0) Then
            i = i Or bc(3) And &HFS
        ElseIf (status = 1) Then
            i = i Or (bc(3) And &HF0S) >> 4
        ElseIf (status = 2) Then
            i = i Or bc(2) And &HFS
        ElseIf (status = 3) Then
            i = i Or (bc(2) And &HF0S) >> 4
        ElseIf (status = 4) Then
            i = i Or bc(1) And &HFS
        ElseIf (status = 5) Then
            i = i Or (bc(1) And &HF0S) >> 4
        ElseIf (status = 6) Then
            i = i Or bc(0) And &HFS
        ElseIf (status = 7) Then
            i = i Or (bc(0) And &HF0S) >> 4
        End If

        Return i
    End Function


    '-------------------------------------------------------------------------
    'FUNCTIONS FOR CONVERTING STRINGS AND STRINGS INTO MIDI EVENTS
    '-------------------------------------------------------------------------
    Private Function addParameters(command As Short(), parameter As String, Optional useDelimiter As Boolean = True) As Short()
        Dim parameterArr As Short() = stringToHex(parameter)
        If parameterArr.Length > 0 Then
            Dim oldlength As Integer = command.Length
            If useDelimiter = True Then
                'copy bytes and delimiter into the command byte array
                ReDim Preserve command(0 To command.Length + parameterArr.Length)
                Array.Copy(New Short() {delimiter}, 0, command, oldlength, 1)
                Array.Copy(parameterArr, 0, command, oldlength + 1, parameterArr.Length)
            Else
                'copy bytes without delimiter into the command byte array
                ReDim Preserve command(0 To command.Length + parameterArr.Length - 1)
                Array.Copy(parameterArr, 0, command, oldlength, parameterArr.Length)
            End If
        End If
        Return command
    End Function


    ''' <summary>
    ''' Same rules as the string overload. This one is used for the raw timecode bytes.
    ''' </summary>
    Private Function addParameters(command As Short(), parameter As Byte(), Optional useDelimiter As Boolean = True) As Short()
        Dim parameterArr As Byte() = parameter
        If parameterArr.Length > 0 Then
            Dim oldlength As Integer = command.Length
            If useDelimiter = True Then
                'copy bytes and delimiter into the command byte array
                ReDim Preserve command(0 To command.Length + parameterArr.Length)
                Array.Copy(New Short() {delimiter}, 0, command, oldlength, 1)
                Array.Copy(parameterArr, 0, command, oldlength + 1, parameterArr.Length)
            Else
                'copy bytes without delimiter into the command byte array
                ReDim Preserve command(0 To command.Length + parameterArr.Length - 1)
                Array.Copy(parameterArr, 0, command, oldlength, parameterArr.Length)
            End If
        End If
        Return command
    End Function


    Private Function stringToHex(str As String) As Short()
        'convert a string to an array of characters in integer format
        Dim outHex(0 To str.Length - 1) As Short
        For i As Integer = 0 To str.Length - 1
            ' Each character becomes one element holding its Asc code. For example, "12.5" gives
            ' 49, 50, 46, 53.
            outHex(i) = CType(Asc(str(i)), Short)
        Next
        Return outHex
    End Function

    Private Function timecodeToBytes(tc As timecode) As Byte()
        ' The first byte is the rate shifted into bits 5 and 6, ORed with hours. For example,
        ' Thirty (3) with hours 10 gives &H6A. Hours above 31 run into the rate bits.
        Return New Byte() {CType((tc.rate << 5) Or (tc.hours), Byte), CType(tc.minutes, Byte), CType(tc.seconds, Byte), CType(tc.frames, Byte), CType(tc.subframe, Byte)}
    End Function

End Class
