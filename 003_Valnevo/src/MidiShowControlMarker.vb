' A command marker that sends a list of MIDI Show Control messages through showManager.msc when
' processed and MIDI output is enabled in settings. The list and an optional user label are edited
' in a dialog during Initialize. getState flattens the list into numbered name-value pairs, and
' setState rebuilds it from them, so setState depends on the pairs arriving in the order getState
' writes them, with command_count before any per-message entry.
Imports MidiShowControl

Public Class MidiShowControlMarker
    Inherits CommandMarker

    Dim gotoTime As Double
    Dim messages As New List(Of MSC.MSC_Message)
    Dim userLabel As String = ""

    Public Sub New(time As Double, sm As ShowData)
        MyBase.New(time, sm)
        ' userLabel is still empty here, so a new marker starts labelled "MSC".
        UpdateLabel()
        markerType = markerTypes.midiShowControl
    End Sub

    Public Overrides Sub Initialize()
        Dim dialog As New MidiShowControlDialog(messages)
        dialog.Label = userLabel
        ' On cancel the previous messages and label stay; the label is refreshed either way.
        If dialog.ShowDialog() = Windows.Forms.DialogResult.OK Then
            messages = dialog.messages
            userLabel = dialog.Label
        End If
        UpdateLabel()
    End Sub

    Private Sub UpdateLabel()
        If userLabel IsNot Nothing AndAlso userLabel.Length > 0 Then
            Me.label = "MSC: " + userLabel
        Else
            Me.label = "MSC"
        End If
    End Sub

    Public Overrides Sub Process()
        If showManager.settings.midiOutEnabled Then
            ' An exception from any message ends the loop silently, so later messages in the list
            ' are not sent.
            Try
                Dim param1 As String = ""
                Dim param2 As String = ""
                Dim param3 As String = ""
                For Each message As MSC.MSC_Message In messages
                    ' Reset for each message so a message with fewer parameters does not reuse the
                    ' previous one's values.
                    param1 = "" : param2 = "" : param3 = ""
                    ' Up to three parameters are passed; missing or Nothing ones become empty
                    ' strings and any beyond the third are ignored.
                    If Not IsNothing(message.parameters) Then
                        If message.parameters.Count > 0 Then
                            If Not IsNothing(message.parameters(0)) Then
                                param1 = message.parameters(0)
                            Else
                                param1 = ""
                            End If
                        End If
                        If message.parameters.Count > 1 Then
                            If Not IsNothing(message.parameters(1)) Then
                                param2 = message.parameters(1)
                            Else
                                param2 = ""
                            End If
                        End If
                        If message.parameters.Count > 2 Then
                            If Not IsNothing(message.parameters(2)) Then
                                param3 = message.parameters(2)
                            Else
                                param3 = ""
                            End If
                        End If
                    End If
                    ' Only Go and Stop command types are sent; other types are skipped.
                    Select Case message.commandType
                        Case MSC.Command_Types.cmd_Go
                            showManager.msc.showControl_Go(message.deviceID, message.commandFormat, param1, param2, param3)
                        Case MSC.Command_Types.cmd_Stop
                            showManager.msc.showControl_Stop(message.deviceID, message.commandFormat, param1, param2, param3)
                    End Select
                Next
            Catch
            End Try
        End If
    End Sub

    Protected Overrides Function getState() As List(Of Container.nameValuePair)
        Dim vars As New List(Of Container.nameValuePair)
        If Not IsNothing(messages) Then
            Dim var As New Container.nameValuePair
            ' Message indexes in the keys start at 0, e.g. device_cmd0, format_cmd0, type_cmd0,
            ' then device_cmd1.
            Dim cmd As Integer

            var.name = "msc_label"
            var.value = userLabel
            vars.Add(var)

            var.name = "command_count"
            var.value = messages.Count.ToString
            vars.Add(var)

            For Each message As MSC.MSC_Message In messages
                var.name = "device_cmd" & cmd
                var.value = message.deviceID.ToString
                vars.Add(var)
                var.name = "format_cmd" & cmd
                var.value = message.commandFormat
                vars.Add(var)
                var.name = "type_cmd" & cmd
                var.value = message.commandType
                vars.Add(var)
                ' Parameter keys are written only for parameters that exist, so a message with one
                ' parameter gets param1 but no param2 or param3 entry.
                If message.parameters.Count > 0 Then
                    var.name = "param1_cmd" & cmd
                    var.value = message.parameters(0)
                    vars.Add(var)
                End If
                If message.parameters.Count > 1 Then
                    var.name = "param2_cmd" & cmd
                    var.value = message.parameters(1)
                    vars.Add(var)
                End If
                If message.parameters.Count > 2 Then
                    var.name = "param3_cmd" & cmd
                    var.value = message.parameters(2)
                    vars.Add(var)
                End If
                cmd += 1
            Next
        End If
        Return vars
    End Function

    Public Overrides Sub setState(state As List(Of Container.nameValuePair))
        ' Index of the message being filled; mscMessage holds its fields until they are written
        ' back into the list.
        Dim cmd As Integer
        Dim mscMessage As New MSC.MSC_Message
        For Each var As Container.nameValuePair In state
            Select Case var.name
                ' Replaces the list with the saved count of empty messages and prepares the first
                ' one, so this pair must be read before any per-message entry.
                Case "command_count" 'Main Transport Command lines
                    messages = New List(Of MSC.MSC_Message)
                    For i As Integer = 0 To CInt(var.value) - 1
                        messages.Add(New MSC.MSC_Message)
                    Next
                    If messages.Count > 0 Then
                        mscMessage = messages(0)
                        mscMessage.parameters = New List(Of String)
                    End If
                Case "msc_label" 'user friendly label 
                    userLabel = var.value
                ' Case values are evaluated with the current cmd, and this check comes before
                ' device_cmd & cmd. A next-message device entry means the current message had
                ' fewer than three parameters: it is stored and cmd advances. E.g. with two
                ' messages, message 0 having only param1, reading device_cmd1 stores message 0 and
                ' starts message 1.
                Case "device_cmd" & (cmd + 1)
                    If messages.Count > cmd + 1 Then
                        messages(cmd) = mscMessage
                        cmd += 1
                        mscMessage = messages(cmd)
                        mscMessage.parameters = New List(Of String)
                        mscMessage.deviceID = var.value
                    End If
                ' Reached for the first message's device entry, device_cmd0, and for a repeated
                ' entry of the current index.
                Case "device_cmd" & cmd
                    mscMessage.deviceID = var.value
                Case "format_cmd" & cmd
                    mscMessage.commandFormat = var.value
                Case "type_cmd" & cmd
                    mscMessage.commandType = var.value
                Case "param1_cmd" & cmd
                    mscMessage.parameters.Add(var.value)
                Case "param2_cmd" & cmd
                    mscMessage.parameters.Add(var.value)
                ' A message is written back into the list, and cmd moves on, when its param3 entry
                ' or the next message's device entry is read. The last one is written after the loop.
                Case "param3_cmd" & cmd
                    mscMessage.parameters.Add(var.value)
                    messages(cmd) = mscMessage
                    cmd += 1
                    If messages.Count > cmd Then
                        mscMessage = messages(cmd)
                        mscMessage.parameters = New List(Of String)
                    End If
            End Select
        Next
        ' Stores the message still being filled, such as the last one when it had fewer than three
        ' parameters.
        If messages.Count > cmd Then messages(cmd) = mscMessage
        UpdateLabel()
    End Sub

    Private Function secondsToHMS(seconds As Double) As String
        ' The fraction of a second is dropped and the hours count on past a day. For example,
        ' 3725.9 gives "01:02:05" and 90000 gives "25:00:00".
        Dim t As TimeSpan = New TimeSpan(CLng(10000000 * Math.Floor(seconds)))
        Return CLng(Math.Floor(t.TotalHours)).ToString("00") + ":" + t.Minutes.ToString("00") + ":" + t.Seconds.ToString("00")
    End Function
End Class
