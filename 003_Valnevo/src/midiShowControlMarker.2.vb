''' <summary>
''' Marker that sends a stored list of MIDI Show Control messages when processed. Initialize lets
''' the user edit the list through midiShowControlDialog, Process sends each message through
''' showManager.msc when MIDI output is enabled, and getState and setState flatten the list to
''' name/value pairs and rebuild it. setState relies on the pair order getState writes:
''' command_count first, then each message's device, format, type and parameter keys in turn.
''' </summary>
Public Class midiShowControlMarker
    Inherits commandMarker

    Private gotoTime As Double
    ''' <summary>
    ''' Starts empty so a new marker can hand a list to the dialog; setState replaces it when
    ''' command_count is read.
    ''' </summary>
    Private messages As New List(Of MidiShowControl.MSC.MSC_Message)

    Sub New(ByVal time#, ByVal sm As showData)
        MyBase.New(time, sm)
        label = "MSC"
        markerType = markerTypes.midiShowControl
    End Sub

    Public Overrides Sub Initialize()
        Dim msc As New midiShowControlDialog(messages)

        ' On cancel the existing list is kept unchanged.
        If msc.ShowDialog() = DialogResult.OK Then
            messages = msc.messages
        End If
        ' Set whatever the dialog returned, replacing the "MSC" label from the constructor.
        label = "Midi Show Control"
    End Sub

    Public Overrides Sub Process()
        ' With MIDI output disabled nothing is sent.
        If showManager.settings.midiOutEnabled Then
            ' Any exception ends the loop, so messages after a failing one are not sent, and the
            ' exception is discarded.
            Try
                For Each msg As MidiShowControl.MSC.MSC_Message In messages
                    Dim cmdParam1$ = "", cmdParam2$ = "", cmdParam3$ = ""
                    With msg
                        ' Up to three parameters are read; missing or Nothing entries become empty
                        ' strings, and entries past the third are ignored.
                        If Not IsNothing(.parameters) Then
                            If .parameters.Count > 0 Then
                                If Not IsNothing(.parameters(0)) Then
                                    cmdParam1 = .parameters(0)
                                Else
                                    cmdParam1 = ""
                                End If
                            End If
                            If .parameters.Count > 1 Then
                                If Not IsNothing(.parameters(1)) Then
                                    cmdParam2 = .parameters(1)
                                Else
                                    cmdParam2 = ""
                                End If
                            End If
                            If .parameters.Count > 2 Then
                                If Not IsNothing(.parameters(2)) Then
                                    cmdParam3 = .parameters(2)
                                Else
                                    cmdParam3 = ""
                                End If
                            End If
                        End If

                        ' Only command types 1 and 2 are sent, as Go and Stop; any other value is
                        ' skipped.
                        Select Case .commandType
                            Case 1
                                showManager.msc.showControl_Go(.deviceID, .commandFormat, cmdParam1, cmdParam2, cmdParam3)
                            Case 2
                                showManager.msc.showControl_Stop(.deviceID, .commandFormat, cmdParam1, cmdParam2, cmdParam3)
                        End Select
                    End With
                Next
            Catch

            End Try

        End If
    End Sub

    Protected Overrides Function getState() As System.Collections.Generic.List(Of container.nameValuePair)
        Dim retVal As New List(Of container.nameValuePair)
        ' If messages is Nothing, an empty list is returned and not even command_count is written.
        If Not IsNothing(messages) Then
            Dim tmpNVP As New container.nameValuePair
            tmpNVP.name = "command_count"
            tmpNVP.value = messages.Count.ToString()


            retVal.Add(tmpNVP)
            ' i starts at 0 and numbers the keys, so the second message writes device_cmd1,
            ' format_cmd1 and so on.
            Dim i As Integer
            For Each msg As MidiShowControl.MSC.MSC_Message In messages
                tmpNVP.name = "device_cmd" & i
                tmpNVP.value = msg.deviceID.ToString()
                retVal.Add(tmpNVP)

                tmpNVP.name = "format_cmd" & i
                tmpNVP.value = msg.commandFormat
                retVal.Add(tmpNVP)

                tmpNVP.name = "type_cmd" & i
                tmpNVP.value = msg.commandType
                retVal.Add(tmpNVP)

                ' Parameter keys are written only for parameters that exist, so a message with one
                ' parameter writes param1 only.
                If msg.parameters.Count > 0 Then
                    tmpNVP.name = "param1_cmd" & i
                    tmpNVP.value = msg.parameters(0)
                    retVal.Add(tmpNVP)
                End If

                If msg.parameters.Count > 1 Then
                    tmpNVP.name = "param2_cmd" & i
                    tmpNVP.value = msg.parameters(1)
                    retVal.Add(tmpNVP)
                End If

                If msg.parameters.Count > 2 Then
                    tmpNVP.name = "param3_cmd" & i
                    tmpNVP.value = msg.parameters(2)
                    retVal.Add(tmpNVP)
                End If

                i += 1
            Next
        End If
        Return retVal
    End Function


    ''' <summary>
    ''' Keys are matched against the running index i, so pairs must arrive in the order getState
    ''' writes them.
    ''' </summary>
    Public Overrides Sub setState(ByVal state As System.Collections.Generic.List(Of container.nameValuePair))
        Dim tmpMsg As New MidiShowControl.MSC.MSC_Message
        Dim i As Integer
        For Each nvp As container.nameValuePair In state
            Select Case nvp.name
                Case "command_count"
                    messages = New List(Of MidiShowControl.MSC.MSC_Message)
                    ' Builds that many blank messages and makes the first current; a count of 0
                    ' leaves tmpMsg as the blank local message.
                    For j As Integer = 0 To CInt(nvp.value) - 1
                        messages.Add(New MidiShowControl.MSC.MSC_Message())
                    Next
                    If messages.Count > 0 Then
                        tmpMsg = messages(0)
                        tmpMsg.parameters = New List(Of String)
                    End If

                Case "device_cmd" & i
                    tmpMsg.deviceID = CInt(nvp.value)
                ' Example with two messages where the first has one parameter: device_cmd0,
                ' format_cmd0, type_cmd0 and param1_cmd0 fill message 0 with i = 0; device_cmd1
                ' then matches i + 1, moves i to 1 and makes message 1 current. Had message 0
                ' three parameters, param3_cmd0 would already have moved i to 1 and device_cmd1
                ' would match the case above.
                Case "device_cmd" & (i + 1)
                    i += 1
                    tmpMsg = messages(i)
                    tmpMsg.parameters = New List(Of String)
                    tmpMsg.deviceID = CInt(nvp.value)
                Case "format_cmd" & i
                    tmpMsg.commandFormat = nvp.value
                Case "type_cmd" & i
                    tmpMsg.commandType = nvp.value
                    messages(i) = tmpMsg
                Case "param1_cmd" & i
                    tmpMsg.parameters.Add(nvp.value)
                Case "param2_cmd" & i
                    tmpMsg.parameters.Add(nvp.value)
                Case "param3_cmd" & i
                    tmpMsg.parameters.Add(nvp.value)
                    ' The message is stored back on type_cmd and param3_cmd; the index advances on
                    ' param3_cmd or on the next message's device key.
                    messages(i) = tmpMsg
                    i += 1
                    If messages.Count > i Then
                        tmpMsg = messages(i)
                        tmpMsg.parameters = New List(Of String)
                    End If
            End Select
        Next
        ' Restores the label Initialize sets, replacing "MSC" from the constructor.
        label = "Midi Show Control"
    End Sub


    ''' <summary>
    ''' Fractional seconds are floored, and hours count on past 24. For example, 90061.7 gives
    ''' "25:01:01".
    ''' </summary>
    Private Function secondsToHMS(ByVal seconds As Double) As String
        Dim ts As New TimeSpan(TimeSpan.TicksPerSecond * Math.Floor(seconds))
        Return CLng(Math.Floor(ts.TotalHours)).ToString("00") + ":" + ts.Minutes.ToString("00") + ":" + ts.Seconds.ToString("00")
    End Function

End Class
