Imports MidiShowControl

''' <summary>
''' Edits a MIDI Show Control marker: its label and its list of MSC messages. The dialog works on
''' copies, so the caller's messages change only when it takes messages after OK.
''' </summary>
Public Class MidiShowControlDialog
    Public Label As String = ""
    Public messages As New List(Of MSC.MSC_Message)

    Private formats As Array = [Enum].GetValues(GetType(MSC.Command_Formats))
    Private commands As Array = [Enum].GetValues(GetType(MSC.Command_Types))
    ''' <summary>
    ''' Set while the fields are filled from a message, so their handlers do not write back.
    ''' </summary>
    Private loading As Boolean

    Public Sub New(ByVal messages As List(Of MSC.MSC_Message))
        InitializeComponent()
        For Each format As MSC.Command_Formats In formats
            cmbFormat.Items.Add(format.ToString.Replace("_", " "))
        Next
        For Each command As MSC.Command_Types In commands
            cmbCommand.Items.Add(command.ToString.Replace("cmd_", "").Replace("_", " "))
        Next
        For Each message As MSC.MSC_Message In messages
            ' MidiShowControlMarker.setState stores a loaded message only when it reads its third
            ' parameter, so every message keeps exactly three, empty ones included.
            Dim copy As MSC.MSC_Message = message
            copy.parameters = New List(Of String)
            For i As Integer = 0 To 2
                If message.parameters IsNot Nothing AndAlso message.parameters.Count > i AndAlso message.parameters(i) IsNot Nothing Then
                    copy.parameters.Add(message.parameters(i))
                Else
                    copy.parameters.Add("")
                End If
            Next
            Me.messages.Add(copy)
            lstMessages.Items.Add(describe(copy))
        Next
        If lstMessages.Items.Count > 0 Then lstMessages.SelectedIndex = 0
    End Sub

    ''' <summary>
    ''' The caller sets Label after the constructor, so the text box is filled on Load.
    ''' </summary>
    Private Sub MidiShowControlDialog_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        txtLabel.Text = Label
    End Sub

    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click
        Label = txtLabel.Text
        Me.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel_Button.Click
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    ''' <summary>
    ''' A new message is a lighting GO to device 0 with no cue number.
    ''' </summary>
    Private Sub btnAdd_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAdd.Click
        Dim message As New MSC.MSC_Message
        message.deviceID = 0
        message.commandFormat = MSC.Command_Formats.Lighting
        message.commandType = MSC.Command_Types.cmd_Go
        message.parameters = New List(Of String) From {"", "", ""}
        messages.Add(message)
        lstMessages.Items.Add(describe(message))
        lstMessages.SelectedIndex = lstMessages.Items.Count - 1
    End Sub

    Private Sub btnRemove_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnRemove.Click
        Dim index As Integer = lstMessages.SelectedIndex
        If index > -1 Then
            messages.RemoveAt(index)
            lstMessages.Items.RemoveAt(index)
            lstMessages.SelectedIndex = Math.Min(index, lstMessages.Items.Count - 1)
        End If
        grpMessage.Enabled = lstMessages.SelectedIndex > -1
        btnRemove.Enabled = lstMessages.SelectedIndex > -1
    End Sub

    Private Sub lstMessages_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles lstMessages.SelectedIndexChanged
        If loading Then Exit Sub
        Dim index As Integer = lstMessages.SelectedIndex
        grpMessage.Enabled = index > -1
        btnRemove.Enabled = index > -1
        If index < 0 Then Exit Sub
        Dim message As MSC.MSC_Message = messages(index)
        loading = True
        numDevice.Value = Math.Max(numDevice.Minimum, Math.Min(numDevice.Maximum, message.deviceID))
        cmbFormat.SelectedIndex = Array.IndexOf(formats, message.commandFormat)
        cmbCommand.SelectedIndex = Array.IndexOf(commands, message.commandType)
        txtCueNumber.Text = message.parameters(0)
        txtCueList.Text = message.parameters(1)
        txtCuePath.Text = message.parameters(2)
        loading = False
    End Sub

    ''' <summary>
    ''' Any field change is written straight into the selected message.
    ''' </summary>
    Private Sub messageField_Changed(ByVal sender As Object, ByVal e As System.EventArgs) Handles numDevice.ValueChanged, cmbFormat.SelectedIndexChanged, cmbCommand.SelectedIndexChanged, txtCueNumber.TextChanged, txtCueList.TextChanged, txtCuePath.TextChanged
        Dim index As Integer = lstMessages.SelectedIndex
        If loading Or index < 0 Then Exit Sub
        Dim message As MSC.MSC_Message = messages(index)
        message.deviceID = CInt(numDevice.Value)
        If cmbFormat.SelectedIndex > -1 Then message.commandFormat = formats(cmbFormat.SelectedIndex)
        If cmbCommand.SelectedIndex > -1 Then message.commandType = commands(cmbCommand.SelectedIndex)
        message.parameters = New List(Of String) From {txtCueNumber.Text, txtCueList.Text, txtCuePath.Text}
        messages(index) = message
        ' Replacing the list entry can move the selection, so it is put back without reloading.
        loading = True
        lstMessages.Items(index) = describe(message)
        lstMessages.SelectedIndex = index
        loading = False
    End Sub

    ''' <summary>
    ''' One line per message, for example "Go 5 1 - Lighting, device 0".
    ''' </summary>
    Private Function describe(ByVal message As MSC.MSC_Message) As String
        Dim text As String = message.commandType.ToString.Replace("cmd_", "").Replace("_", " ")
        For Each parameter As String In message.parameters
            If parameter <> "" Then text &= " " & parameter
        Next
        Return text & " - " & message.commandFormat.ToString.Replace("_", " ") & ", device " & message.deviceID
    End Function
End Class
