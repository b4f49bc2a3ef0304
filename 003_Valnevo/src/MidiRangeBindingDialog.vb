''' <summary>
''' A dialog for choosing a MIDI device and inclusive channel and note ranges, then collecting the
''' matching registered Bindables. The constructor fills the device list from BindingRegistry,
''' keeping only devices whose binding paths have "Input" or "Output" as their second segment,
''' according to purpose. ParseBindables can preload the controls from existing Bindables. The
''' ValueChanged handlers keep each min no greater than its max, and the selection handler enables
''' OK only while a device is selected. On OK, findBindables looks up every
''' device/direction/channel/note path in the ranges and appends each match to Bindables.
''' </summary>
Public Class MidiRangeBindingDialog
    ''' <summary>
    ''' Only ever appended to by findBindables and never cleared, so callers read it after the
    ''' dialog returns OK.
    ''' </summary>
    Public Bindables As New List(Of Bindable)
    Dim purpose As MidiDeviceSelectionDialog.DevicePurpose

    Public Sub New(ByVal purpose As MidiDeviceSelectionDialog.DevicePurpose)
        Me.InitializeComponent()
        Dim devices As List(Of String) = New List(Of String)
        Me.purpose = purpose
        If purpose = MidiDeviceSelectionDialog.DevicePurpose.Input Then
            ' Lookup the midi input devices
            For Each bindingSource As BindingSource In BindingRegistry.bindingSources
                For Each bindable As Bindable In bindingSource.Bindables
                    Dim path = bindable.BindingPath.Path
                    ' Path(0) is the device name and Path(1) the direction. The Contains check
                    ' lists each device once, in the order it is first met.
                    If Not devices.Contains(path(0)) And path(1) = "Input" Then
                        devices.Add(path(0))
                    End If
                Next
            Next
        Else
            ' Lookup the midi output devices
            For Each bindingSource As BindingSource In BindingRegistry.bindingSources
                For Each bindable As Bindable In bindingSource.Bindables
                    Dim path = bindable.BindingPath.Path
                    If Not devices.Contains(path(0)) And path(1) = "Output" Then
                        devices.Add(path(0))
                    End If
                Next
            Next
        End If

        For Each device As String In devices
            Me.cmbDevices.Items.Add(device)
        Next

    End Sub

    ' Collects the Bindables in the selected range, usually this is only 1, but if
    ' necessary there may be more
    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click
        ' Runs before Close so that Bindables is already filled when the caller's ShowDialog
        ' returns OK.
        findBindables()
        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub

    Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel_Button.Click
        Me.DialogResult = DialogResult.Cancel
        Me.Close()
    End Sub

    Private Sub numChannelMin_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles numChannelMin.ValueChanged
        If Me.numChannelMin.Value > Me.numChannelMax.Value Then
            ' Raising max fires numChannelMax_ValueChanged, but its test is then false, so the two
            ' handlers do not loop. The note handlers below work the same way.
            Me.numChannelMax.Value = Me.numChannelMin.Value
        End If
    End Sub

    Private Sub numChannelMax_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles numChannelMax.ValueChanged
        If Me.numChannelMax.Value < Me.numChannelMin.Value Then
            Me.numChannelMin.Value = Me.numChannelMax.Value
        End If
    End Sub

    Private Sub numNoteMin_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles numNoteMin.ValueChanged
        If Me.numNoteMin.Value > Me.numNoteMax.Value Then
            Me.numNoteMax.Value = Me.numNoteMin.Value
        End If
    End Sub

    Private Sub numNoteMax_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles numNoteMax.ValueChanged
        If Me.numNoteMax.Value < Me.numNoteMin.Value Then
            Me.numNoteMin.Value = Me.numNoteMax.Value
        End If
    End Sub

    Public Sub ParseBindables(ByVal bindables As List(Of Bindable))
        ' Expects paths shaped like device, direction, "Channel 3", "Note 60", taking the number
        ' after the first space. The 255 and -1 starting values mean nothing has been seen yet. An
        ' empty list changes no control, and device ends as the last Bindable's device.
        Dim device As String = ""
        Dim channelMin As Integer = 255
        Dim channelMax As Integer = -1
        Dim noteMin As Integer = 255
        Dim noteMax As Integer = -1

        For Each bindable As Bindable In bindables
            device = bindable.BindingPath.Path(0)
            Dim channel As Integer = Convert.ToInt32(bindable.BindingPath.Path(2).Split(New Char() {" "c})(1))
            Dim note As Integer = Convert.ToInt32(bindable.BindingPath.Path(3).Split(New Char() {" "c})(1))

            If channel < channelMin Then
                channelMin = channel
            End If
            If channel > channelMax Then
                channelMax = channel
            End If
            If note < noteMin Then
                noteMin = note
            End If
            If note > noteMax Then
                noteMax = note
            End If
        Next

        ' Selects the item whose text equals the parsed device. If none matches, the current
        ' selection is left unchanged.
        For i As Integer = 0 To cmbDevices.Items.Count - 1
            If cmbDevices.Items(i).ToString = device Then
                cmbDevices.SelectedIndex = i
            End If
        Next

        ' set min and max values
        ' the on change method should prevent invalid values (Channel min is always <= channel max)
        If channelMax > -1 Then
            ' Each value must lie within its control's Minimum and Maximum, or the assignment
            ' throws. After each assignment the ValueChanged handlers restore min <= max, so the
            ' final pair matches the parsed range.
            numChannelMax.Value = channelMax
        End If
        If channelMin < 255 Then
            numChannelMin.Value = channelMin
        End If
        If noteMax > -1 Then
            numNoteMax.Value = noteMax
        End If
        If noteMin < 255 Then
            numNoteMin.Value = noteMin
        End If
    End Sub

    Private Sub findBindables()
        ' SelectedItem is assumed non-null, which holds because OK is only enabled while a device
        ' is selected.
        Dim bindingPath As BindingPath = New BindingPath(Me.cmbDevices.SelectedItem.ToString)
        If Me.purpose = MidiDeviceSelectionDialog.DevicePurpose.Input Then
            bindingPath = bindingPath.Append("Input")
        Else
            bindingPath = bindingPath.Append("Output")
        End If
        Dim channelMin As Decimal = Me.numChannelMin.Value
        Dim channelMax As Decimal = Me.numChannelMax.Value
        Dim noteMin As Decimal = Me.numNoteMin.Value
        Dim noteMax As Decimal = Me.numNoteMax.Value

        ' Both bounds are inclusive. For example, channels 1 to 2 and notes 60 to 61 query four
        ' ids, such as device/Input/"Channel 1"/"Note 60". Combinations with no registered
        ' Bindable return Nothing and are skipped.
        For channel As Decimal = channelMin To channelMax
            For note As Decimal = noteMin To noteMax
                Dim bindable As Bindable = BindingRegistry.FindBindableById(bindingPath.Append("Channel " & channel).Append("Note " & note))
                If Not bindable Is Nothing Then
                    Me.Bindables.Add(bindable)
                End If
            Next
        Next
    End Sub

    Private Sub cmbDevices_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbDevices.SelectedIndexChanged
        ' SelectedIndex is -1 when nothing is selected, for instance before a device is picked.
        If Me.cmbDevices.SelectedIndex > -1 Then
            Me.OK_Button.Enabled = True
        Else
            Me.OK_Button.Enabled = False
        End If
    End Sub
End Class
