''' <summary>
''' Lets the user edit a working copy (`values`) of the `systemSettings` object handed to the
''' constructor, leaving that object untouched apart from its two MIDI enable flags. The constructor
''' fills every control from the passed settings, and the settings that have no control are copied
''' into `values` directly. From then on each control's change handler writes into `values`.
''' Universe edits follow one pattern: fetch the list, change the element at `index`, store the list
''' back, then redraw. Whether `lvUniverses` has focus separates editors being loaded for a newly
''' selected universe (ignored) from the user's own edits (written). OK and Cancel only set
''' `DialogResult` and close.
''' </summary>
Public Class settingsDialog
    ''' <summary>
    ''' The object passed to the constructor; besides being read, it has
    ''' `midiInEnabled`/`midiOutEnabled` cleared when its saved device name is not among the listed
    ''' devices.
    ''' </summary>
    Private settings As systemSettings
    ''' <summary>
    ''' Working copy that all handlers write to; it is public so the opener can read it once the
    ''' dialog closes.
    ''' </summary>
    Public values As New systemSettings(False)
    ''' <summary>
    ''' Zero-based position, in the universe list of `values`, of the highlighted universe; shared
    ''' by `updateUniverses`, the universe editors and `btnDelete_Click`.
    ''' </summary>
    Private index As Integer = 0
    Private bFromControl As Boolean

    ''' <summary>
    ''' True until the constructor ends, so `setArtnetIP` and `setESPnetIP` can tell the
    ''' constructor's own control assignments from later user edits.
    ''' </summary>
    Private bLoading As Boolean = True
    Private requireRestart As Boolean

    Public Sub New(ByVal inSettings As systemSettings)

        ' This call is required by the designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
        settings = inSettings
        ' The universe list goes into `values` first, before any control assignment below raises a
        ' handler.
        values.setUniverses(settings.getUniverses)

        ' Assigning a control raises its change handler only when the value differs from the
        ' designer's default; that handler copies the value into `values`.
        chkAudioIn.Checked = settings.AudioInput

        ' Devices are added in device-number order, so combo item i names device i.
        For x As Integer = 0 To Sanford.Multimedia.Midi.InputDevice.DeviceCount - 1
            Dim caps As Sanford.Multimedia.Midi.MidiInCaps = Sanford.Multimedia.Midi.InputDevice.GetDeviceCapabilities(x)
            Me.cmbMidiIn.Items.Add(caps.name)
        Next

        For x As Integer = 0 To Sanford.Multimedia.Midi.OutputDeviceBase.DeviceCount - 1
            Dim caps As Sanford.Multimedia.Midi.MidiOutCaps = Sanford.Multimedia.Midi.OutputDeviceBase.GetDeviceCapabilities(x)
            Me.cmbMidiOut.Items.Add(caps.name)
        Next

        Dim match As Boolean = False
        For i As Integer = 0 To Me.cmbMidiIn.Items.Count - 1
            ' Names are compared exactly and the first match wins; selecting it raises
            ' `cmbMidiIn_SelectedIndexChanged`, which stores the name in `values.midiIn`.
            If Me.cmbMidiIn.Items(i).ToString = settings.midiIn Then
                Me.cmbMidiIn.SelectedIndex = i
                match = True
                Exit For
            End If
        Next

        ' With no listed device of the saved name (including when no devices are listed), MIDI
        ' input is switched off on `settings`, so `chkMSCIn` below is shown unchecked.
        If Not match Then
            settings.midiInEnabled = False
        End If

        match = False

        For i As Integer = 0 To Me.cmbMidiOut.Items.Count - 1
            If Me.cmbMidiOut.Items(i).ToString = settings.midiOut Then
                Me.cmbMidiOut.SelectedIndex = i
                match = True
                Exit For
            End If
        Next

        If Not match Then
            settings.midiOutEnabled = False
        End If

        ' Copied before the address boxes are set, so `values` holds the right address even when
        ' none of the boxes changes and no handler runs.
        values.artnetIP = settings.artnetIP
        values.espnetIP = settings.espnetIP
        ' The same for the two checks whose default is not values' own, and for the settings that
        ' have no control here, since importValues takes every value back.
        values.midiTimeCodeOutEnabled = settings.midiTimeCodeOutEnabled
        values.cueNestConfirm = settings.cueNestConfirm
        values.allowCueNesting = settings.allowCueNesting
        values.networkInterface = settings.networkInterface
        ' New lists copy the strings, so adding or removing entries through `values` leaves the
        ' lists in `settings` as they were.
        values.midiBindingIn = New List(Of String)(settings.midiBindingIn)
        values.midiBindingOut = New List(Of String)(settings.midiBindingOut)
        values.enabledBindingMaps = New List(Of String)(settings.enabledBindingMaps)

        Dim ip() As String = settings.artnetIP.Split(".")
        numArtnetIP1.Value = ip(0)
        numArtnetIP2.Value = ip(1)
        numArtnetIP3.Value = ip(2)
        numArtnetIP4.Value = ip(3)

        Dim ip1() As String = settings.espnetIP.Split(".")
        numESPnetIP1.Value = ip1(0)
        numESPnetIP2.Value = ip1(1)
        numESPnetIP3.Value = ip1(2)
        numESPnetIP4.Value = ip1(3)

        chkMSCIn.Checked = settings.midiInEnabled
        chkMSCOut.Checked = settings.midiOutEnabled
        chkMTCOut.Checked = settings.midiTimeCodeOutEnabled
        numMSCDevice.Value = settings.MSCDeviceID
        ' The maximum is set before the value because `NumericUpDown` rejects a `Value` above
        ' `Maximum`; the saved fade must therefore not exceed the saved length.
        numCueFade.Maximum = settings.CueLength
        numCueFade.Value = settings.CueFade
        numCueLength.Value = settings.CueLength

        ' There is no `Exit For`, so if a port name appears twice the last match stays selected;
        ' each selection is copied into `values.AudioInputPort` by its handler.
        Dim ad As List(Of String) = AudioInput.GetAudioPorts
        For i As Integer = 0 To ad.Count - 1
            Me.cmbAudioIn.Items.Add(ad.Item(i))

            If ad.Item(i) = settings.AudioInputPort Then
                Me.cmbAudioIn.SelectedIndex = i
            End If
        Next

        ' Items 0, 1 and 2 map to the three flags in this order, the same mapping
        ' `chkListPreferences_ItemCheck` uses.
        Me.chkListPreferences.SetItemChecked(0, settings.cueNestConfirm)
        Me.chkListPreferences.SetItemChecked(1, settings.simplifyInterface)
        Me.chkListPreferences.SetItemChecked(2, settings.noAssetUpdateNotifications)

        ' From here on, address changes reach `setArtnetIP`/`setESPnetIP` with `bLoading` false.
        bLoading = False
    End Sub


    ''' <summary>
    ''' Rebuilds the list from `values`, numbering rows from 1 (three universes give rows "1", "2",
    ''' "3"), with underscores in the type name shown as spaces. Then it marks the row at `index`.
    ''' </summary>
    Private Sub updateUniverses()
        lvUniverses.Items.Clear()

        Dim x As Integer
        For Each u As Valnevo.systemSettings.UniverseData In values.getUniverses
            x += 1

            Dim lvi As New ListViewItem(CStr(x))

            lvi.SubItems.Add(u.UniverseType.ToString.Replace("_", " "))
            lvi.SubItems.Add(u.useArtnet.ToString)

            lvUniverses.Items.Add(lvi)
        Next

        ' Colours mark the chosen row whether or not the list has focus. With no rows the loop
        ' body never runs, so `Items(index)` is not looked up.
        For Each lvi As ListViewItem In lvUniverses.Items
            If lvi Is lvUniverses.Items(index) Then
                lvi.Selected = True
                lvi.BackColor = SystemColors.Highlight
                lvi.ForeColor = Color.White
            Else
                lvi.BackColor = Color.White
                lvi.ForeColor = Color.Black
            End If
        Next
    End Sub

    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click
        If requireRestart Then MsgBox("Some of the applied changes won't take effect until Valnevo is restarted.")
        ' `DialogResult` is set before `Close` so the caller sees OK rather than the Cancel a
        ' plain close would give.
        DialogResult = Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel_Button.Click
        DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    Private Sub lvUniverses_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lvUniverses.SelectedIndexChanged
        ' Loads the selected universe into the editors only for selection changes made with the
        ' list focused. Because the list is focused, the editor handlers, which all require `Not
        ' lvUniverses.Focused`, ignore the changes this loading raises, so nothing is written
        ' back.
        If lvUniverses.Focused Then
            ' During a selection change the list can briefly have nothing selected; that step is
            ' skipped.
            If lvUniverses.SelectedIndices.Count > 0 Then
                index = lvUniverses.SelectedIndices(0)

                For Each lvi As ListViewItem In lvUniverses.Items
                    If lvi Is lvUniverses.Items(index) Then
                        lvi.Selected = True
                        lvi.BackColor = SystemColors.Highlight
                        lvi.ForeColor = Color.White
                    Else
                        lvi.BackColor = Color.White
                        lvi.ForeColor = Color.Black
                    End If
                Next

                ' Item i is the name of the `OutputType` with value i, so the combo's
                ' `SelectedIndex` and the enum value are the same number, which
                ' `cmbDMX_SelectedIndexChanged` relies on.
                Dim optyp As Type = GetType(Valnevo.systemSettings.OutputType)
                Dim outputCount As Integer = System.Enum.GetValues(optyp).Length

                cmbDMX.Items.Clear()
                For i As Integer = 0 To outputCount - 1
                    cmbDMX.Items.Add(CType(i, systemSettings.OutputType).ToString.Replace("_", " "))
                Next

                Dim sele As systemSettings.UniverseData = values.getUniverses(lvUniverses.SelectedIndices(0))

                cmbDMX.SelectedIndex = sele.UniverseType

                chkArtnet.Checked = sele.useArtnet
                numUniverse.Enabled = sele.useArtnet
                lblArtnetUniverse.Enabled = sele.useArtnet

                Dim uni As Integer = sele.universeNum

                ' A stored number below 1 is shown as 1; for example, a stored 0 displays as 1.
                ' Since the handler ignores this load, `values` keeps 0 until the user edits the
                ' box.
                If uni < 1 Then uni = 1
                numUniverse.Value = uni

                chkESPNet.Checked = sele.useESPnet
                numESPUniverse.Enabled = sele.useESPnet
                lblESPnetUniverse.Enabled = sele.useESPnet

                Dim uniE As Integer = sele.ESPNetUniverse
                If uniE < 1 Then uniE = 1
                numESPUniverse.Value = uniE
            End If
        End If
    End Sub

    Private Sub chkArtnet_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkArtnet.CheckedChanged
        ' Writes only for user edits with at least one universe present: the selected universe's
        ' Art-Net flag is updated and the list stored back, then the number box and its label
        ' follow the check.
        If Not lvUniverses.Focused AndAlso values.getUniverseCount > 0 Then
            Dim univ As systemSettings.UniverseData

            Dim ds As List(Of systemSettings.UniverseData) = values.getUniverses()

            univ = ds(index)
            univ.useArtnet = chkArtnet.Checked
            ds(index) = univ

            values.setUniverses(ds)

            numUniverse.Enabled = chkArtnet.Checked
            lblArtnetUniverse.Enabled = chkArtnet.Checked

            updateUniverses()
        End If
    End Sub

    Private Sub cmbDMX_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbDMX.SelectedIndexChanged
        ' Clearing and refilling the combo in the list handler raises this event while the list
        ' has focus, so that change, including `SelectedIndex` -1, is ignored here. A user pick is
        ' cast to `OutputType` by position.
        If Not lvUniverses.Focused AndAlso values.getUniverseCount > 0 Then
            Dim univ As systemSettings.UniverseData

            Dim ds As List(Of systemSettings.UniverseData) = values.getUniverses()

            univ = ds(index)
            univ.UniverseType = DirectCast(cmbDMX.SelectedIndex, systemSettings.OutputType)
            ds(index) = univ

            values.setUniverses(ds)

            updateUniverses()
        End If
    End Sub

    Private Sub settingsDialog_Shown(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Shown
        ' Focusing the list first makes the selection `updateUniverses` sets count as a focused
        ' change, so `lvUniverses_SelectedIndexChanged` loads row `index` into the editors.
        lvUniverses.Focus()
        updateUniverses()
    End Sub

    Private Sub btnAdd_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAdd.Click
        ' The new universe is appended with no output type, with Art-Net off and numbered 1;
        ' `index` is unchanged, so the highlight stays on the same row.
        Dim d As New systemSettings.UniverseData
        d.UniverseType = systemSettings.OutputType.None
        d.useArtnet = False
        ' Universe numbers are one-based: the new universe is universe 1, as its controls show.
        d.universeNum = 1
        d.ESPNetUniverse = 1

        Dim ds As List(Of systemSettings.UniverseData) = values.getUniverses()
        ds.Add(d)
        values.setUniverses(ds)
        updateUniverses()
    End Sub

    Private Sub btnDelete_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDelete.Click
        Dim ds As List(Of systemSettings.UniverseData) = values.getUniverses()
        ' With no universes there is nothing to delete.
        If ds.Count = 0 Then Exit Sub
        ds.RemoveAt(index)

        values.setUniverses(ds)

        ' The highlight moves up one row unless it was on the first; for example, deleting row 3
        ' of 3 highlights row 2, while deleting row 1 leaves `index` 0 on the row that moved up.
        If index > 0 Then index -= 1

        updateUniverses()
    End Sub


    Private Sub chkAudioIn_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkAudioIn.CheckedChanged
        values.AudioInput = chkAudioIn.Checked
    End Sub


    Private Sub numUniverse_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles numUniverse.ValueChanged
        ' The same gate as the Art-Net check: only user edits, and only with a universe present.
        If Not lvUniverses.Focused Then
            If values.getUniverseCount > 0 Then
                Dim univ As systemSettings.UniverseData
                Dim ds As List(Of systemSettings.UniverseData) = values.getUniverses()

                univ = ds(index)
                univ.universeNum = numUniverse.Value
                ds(index) = univ

                values.setUniverses(ds)
                updateUniverses()
            End If
        End If
    End Sub

    Private Sub numCueLength_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles numCueLength.ValueChanged
        ' Lowering the length below the current fade makes `NumericUpDown` clamp the fade to the
        ' new maximum, which raises `numCueFade_ValueChanged` and updates `values.CueFade`. For
        ' example, with length 10 and fade 8, setting length 5 makes fade 5.
        numCueFade.Maximum = numCueLength.Value
        values.CueLength = numCueLength.Value
    End Sub
    Private Sub numCueFade_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles numCueFade.ValueChanged
        values.CueFade = numCueFade.Value
    End Sub

    Private Sub chkMSCIn_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkMSCIn.CheckedChanged
        values.midiInEnabled = chkMSCIn.Checked
    End Sub
    Private Sub chkMSCOut_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkMSCOut.CheckedChanged
        values.midiOutEnabled = chkMSCOut.Checked
    End Sub

    Private Sub cmbMidiIn_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbMidiIn.SelectedIndexChanged
        ' This runs only when an item is selected, first by the constructor's name match.
        values.midiIn = cmbMidiIn.SelectedItem.ToString
    End Sub

    Private Sub cmbMidiOut_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbMidiOut.SelectedIndexChanged
        values.midiOut = cmbMidiOut.SelectedItem.ToString
    End Sub

    Private Sub numMSCDevice_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles numMSCDevice.ValueChanged
        values.MSCDeviceID = CInt(numMSCDevice.Value)
    End Sub

    Private Sub cmbAudioIn_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbAudioIn.SelectedIndexChanged
        values.AudioInputPort = cmbAudioIn.SelectedItem.ToString
    End Sub

    ''' <summary>
    ''' `ItemCheck` fires before the item's state changes, so the new state comes from `e.NewValue`
    ''' rather than the list.
    ''' </summary>
    Private Sub chkListPreferences_ItemCheck(ByVal sender As System.Object, ByVal e As System.Windows.Forms.ItemCheckEventArgs) Handles chkListPreferences.ItemCheck
        Select Case e.Index
            Case 0
                If e.NewValue = CheckState.Checked Then
                    values.cueNestConfirm = True
                Else
                    values.cueNestConfirm = False
                End If
            Case 1
                If e.NewValue = CheckState.Checked Then
                    values.simplifyInterface = True
                Else
                    values.simplifyInterface = False
                End If
            Case 2
                If e.NewValue = CheckState.Checked Then
                    values.noAssetUpdateNotifications = True
                Else
                    values.noAssetUpdateNotifications = False
                End If
        End Select
    End Sub

    Private Sub chkESPNet_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkESPNet.CheckedChanged
        If Not lvUniverses.Focused AndAlso values.getUniverseCount > 0 Then
            Dim univ As systemSettings.UniverseData

            Dim ds As List(Of systemSettings.UniverseData) = values.getUniverses()

            univ = ds(index)
            univ.useESPnet = chkESPNet.Checked
            ds(index) = univ

            values.setUniverses(ds)

            numESPUniverse.Enabled = chkESPNet.Checked
            lblESPnetUniverse.Enabled = chkESPNet.Checked

            updateUniverses()
        End If
    End Sub

    Private Sub numESPUniverse_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles numESPUniverse.ValueChanged
        If Not lvUniverses.Focused Then
            If values.getUniverseCount > 0 Then
                Dim univ As systemSettings.UniverseData
                Dim ds As List(Of systemSettings.UniverseData) = values.getUniverses()

                univ = ds(index)
                ' `Convert.ToByte` rounds and needs a value from 0 to 255.
                univ.ESPNetUniverse = Convert.ToByte(numESPUniverse.Value)
                ds(index) = univ

                values.setUniverses(ds)
                updateUniverses()
            End If
        End If
    End Sub

    Private Sub numArtnetIP1_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles numArtnetIP1.ValueChanged
        setArtnetIP()
    End Sub

    Private Sub numArtnetIP2_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles numArtnetIP2.ValueChanged
        setArtnetIP()
    End Sub

    Private Sub numArtnetIP3_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles numArtnetIP3.ValueChanged
        setArtnetIP()
    End Sub

    Private Sub numArtnetIP4_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles numArtnetIP4.ValueChanged
        setArtnetIP()
    End Sub

    Private Sub numESPnetIP1_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles numESPnetIP1.ValueChanged
        setESPnetIP()
    End Sub

    Private Sub numESPnetIP2_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles numESPnetIP2.ValueChanged
        setESPnetIP()
    End Sub

    Private Sub numESPnetIP3_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles numESPnetIP3.ValueChanged
        setESPnetIP()
    End Sub

    Private Sub numESPnetIP4_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles numESPnetIP4.ValueChanged
        setESPnetIP()
    End Sub

    Private Sub setArtnetIP()

        Dim oldIp As String = values.artnetIP
        values.artnetIP = numArtnetIP1.Value.ToString + "." + numArtnetIP2.Value.ToString + "." + numArtnetIP3.Value.ToString + "." + numArtnetIP4.Value.ToString

        If values.artnetIP <> oldIp And Not bLoading Then
        End If
    End Sub

    ''' <summary>
    ''' Builds the ESP-net address from its four boxes the same way as `setArtnetIP`.
    ''' </summary>
    Private Sub setESPnetIP()

        Dim oldIp As String = values.espnetIP
        values.espnetIP = numESPnetIP1.Value.ToString + "." + numESPnetIP2.Value.ToString + "." + numESPnetIP3.Value.ToString + "." + numESPnetIP4.Value.ToString

        If values.espnetIP <> oldIp And Not bLoading Then
        End If
    End Sub

    ''' <summary>
    ''' The constructor copies this flag into `values` before setting the check, so `values` is
    ''' right whether or not this handler runs then.
    ''' </summary>
    Private Sub chkMTCOut_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkMTCOut.CheckedChanged
        values.midiTimeCodeOutEnabled = chkMTCOut.Checked
    End Sub
End Class
