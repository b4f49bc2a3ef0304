''' <summary>
''' Patches a fixture: a profile from the profiles folder (manufacturer, model, file), a name, the
''' addresses the profile's channels start at, and pan and tilt inversion. Adding raises
''' DialogReturn once per fixture and stays open with the addresses moved on past the fixture's
''' channels; closing then raises FinishedAdding. Editing raises DialogReturn on OK and closes.
''' </summary>
Public Class fixtureDialog
    Public Event DialogReturn(ByVal profile As String, ByVal addresses As List(Of Output.UniverseAddress), ByVal name As String, ByVal edit As Boolean, ByVal invertPan As Boolean, ByVal invertTilt As Boolean, ByVal patched As Boolean)
    ''' <summary>
    ''' A profile was saved here; prf is its path from the data folder, as fixtures keep it.
    ''' </summary>
    Public Event ReloadProfiles(ByVal prf As String)
    Public Event FinishedAdding()

    ''' <summary>
    ''' Set before the dialog is shown; the check boxes start from them.
    ''' </summary>
    Public invertPan As Boolean
    Public invertTilt As Boolean

    Private showManager As ShowData
    ''' <summary>
    ''' 0-based, as Output keeps them, and shown from 1. The profile writes all of its channels
    ''' from each address, so a second address patches a second copy of the fixture.
    ''' </summary>
    Private addresses As New List(Of Output.UniverseAddress)
    ''' <summary>
    ''' The profile's path below the profiles folder, e.g. "MakerA\Spot\Wash1.xml".
    ''' </summary>
    Private profilePath As String
    Private edit As Boolean
    Private channelCount As Integer
    Private added As Boolean = False
    Private bLoading As Boolean = False

    Public Sub New(ByVal addresses As List(Of Output.UniverseAddress), ByVal sm As ShowData, ByVal profilePath As String, ByVal edit As Boolean)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        showManager = sm
        ' A copy: the fixture's profile keeps the list it was given.
        Me.addresses.AddRange(addresses)
        ' Fixtures keep the path from the data folder, "profiles\MakerA\Spot\Wash1.xml".
        If profilePath.StartsWith("profiles\") Then profilePath = profilePath.Substring("profiles\".Length)
        Me.profilePath = profilePath
        Me.edit = edit

        If edit Then
            Me.Text = "Edit Fixture"
        Else
            Me.Text = "Add Fixture"
            OK_Button.Text = "Add"
            Cancel_Button.Text = "Done"
            ' A new fixture starts at universe 1, address 1.
            If Me.addresses.Count = 0 Then Me.addresses.Add(New Output.UniverseAddress)
        End If
    End Sub

    Private Sub fixtureDialog_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        chkInvertPan.Checked = invertPan
        chkInvertTilt.Checked = invertTilt
        loadManufacturers()
        selectProfile(profilePath)
        showAddresses()
    End Sub

    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click
        If cmbProfile.SelectedIndex = -1 Then
            MsgBox("Select a profile.")
            Exit Sub
        End If
        invertPan = chkInvertPan.Checked
        invertTilt = chkInvertTilt.Checked

        RaiseEvent DialogReturn(selectedProfile(), New List(Of Output.UniverseAddress)(addresses), txtName.Text, edit, invertPan, invertTilt, radPatched.Checked)

        If edit Then
            Me.DialogResult = Windows.Forms.DialogResult.OK
            Me.Close()
        Else
            added = True
            ' The next fixture is patched right after this one.
            For i As Integer = 0 To addresses.Count - 1
                addresses(i) = nextAddress(addresses(i))
            Next
            showAddresses()
        End If
    End Sub

    Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel_Button.Click
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    Private Sub fixtureDialog_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        ' The fixtures added are saved once, when adding is done.
        If added Then RaiseEvent FinishedAdding()
    End Sub

#Region "Profiles"
    Private Sub loadManufacturers()
        cmbManufacturer.Items.Clear()
        For Each dir As String In My.Computer.FileSystem.GetDirectories(App_Data() & "profiles")
            cmbManufacturer.Items.Add(IO.Path.GetFileName(dir))
        Next
    End Sub

    Private Sub cmbManufacturer_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbManufacturer.SelectedIndexChanged
        cmbModel.Items.Clear()
        If cmbManufacturer.SelectedIndex > -1 Then
            For Each dir As String In My.Computer.FileSystem.GetDirectories(App_Data() & "profiles\" & cmbManufacturer.SelectedItem.ToString)
                cmbModel.Items.Add(IO.Path.GetFileName(dir))
            Next
        End If
        If cmbModel.Items.Count > 0 Then cmbModel.SelectedIndex = 0 Else cmbProfile.Items.Clear()
    End Sub

    Private Sub cmbModel_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbModel.SelectedIndexChanged
        cmbProfile.Items.Clear()
        If cmbModel.SelectedIndex > -1 Then
            ' Node profiles are .xml files and Python profiles .prf files.
            For Each file As String In My.Computer.FileSystem.GetFiles(App_Data() & "profiles\" & cmbManufacturer.SelectedItem.ToString & "\" & cmbModel.SelectedItem.ToString, Microsoft.VisualBasic.FileIO.SearchOption.SearchTopLevelOnly, "*.xml", "*.prf")
                cmbProfile.Items.Add(IO.Path.GetFileName(file))
            Next
        End If
        If cmbProfile.Items.Count > 0 Then cmbProfile.SelectedIndex = 0
    End Sub

    Private Sub cmbProfile_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbProfile.SelectedIndexChanged
        channelCount = 0
        btnEditProfile.Enabled = cmbProfile.SelectedIndex > -1
        If cmbProfile.SelectedIndex > -1 Then
            Dim prf As New Profile(showManager.outputData, "profiles\" & selectedProfile())
            ' A Python profile adds its channels itself; a node profile has one per input of its
            ' output node.
            If prf.isPython Then
                channelCount = prf.channelList.getValues.Length
            Else
                channelCount = prf.channelCount
            End If
        End If
        lblChannels.Text = "Channels: " & channelCount
    End Sub

    Private Function selectedProfile() As String
        Return cmbManufacturer.SelectedItem.ToString & "\" & cmbModel.SelectedItem.ToString & "\" & cmbProfile.SelectedItem.ToString
    End Function

    ''' <summary>
    ''' Selects "MakerA\Spot\Wash1.xml" in the three lists. A part that is not there leaves the
    ''' first entry of its list selected.
    ''' </summary>
    Private Sub selectProfile(ByVal prf As String)
        Dim parts() As String = prf.Split("\"c)
        If parts.Length = 3 Then
            cmbManufacturer.SelectedItem = parts(0)
            cmbModel.SelectedItem = parts(1)
            cmbProfile.SelectedItem = parts(2)
        End If
    End Sub

    Private Sub btnNewProfile_Click(sender As Object, e As EventArgs) Handles btnNewProfile.Click
        Dim dlg As New profileDialog
        If dlg.ShowDialog(Me) = Windows.Forms.DialogResult.OK Then
            If dlg.ProfileType = profileDialog.profileTypes.nodes Then
                editNodes(dlg.ProfileName & ".xml")
            Else
                editPython(dlg.ProfileName & ".prf")
            End If
        End If
    End Sub

    Private Sub btnEditProfile_Click(sender As Object, e As EventArgs) Handles btnEditProfile.Click
        Dim prf As String = "profiles\" & selectedProfile()
        If prf.EndsWith(".prf") Then
            editPython(prf)
        Else
            editNodes(prf)
        End If
    End Sub

    ''' <summary>
    ''' The node editor saves the graph when it is closed with Yes, and then reports the path.
    ''' </summary>
    Private Sub editNodes(ByVal prf As String)
        Dim editor As New ProfileNodesForm
        editor.initialize(prf, showManager)
        AddHandler editor.saveFinished, AddressOf profileSaved
        editor.Show()
    End Sub

    Private Sub editPython(ByVal prf As String)
        Dim code As String = ""
        If My.Computer.FileSystem.FileExists(App_Data() & prf) Then code = My.Computer.FileSystem.ReadAllText(App_Data() & prf)
        Dim pyDiag As New pythonDialog(code)
        If pyDiag.ShowDialog(Me) = Windows.Forms.DialogResult.OK Then
            My.Computer.FileSystem.WriteAllText(App_Data() & prf, pyDiag.Value, False)
            profileSaved(prf)
        End If
    End Sub

    ''' <summary>
    ''' The saved profile is selected here, and the fixtures that use it take its new version.
    ''' </summary>
    Private Sub profileSaved(ByVal prf As String)
        loadManufacturers()
        selectProfile(prf.Substring("profiles\".Length))
        RaiseEvent ReloadProfiles(prf)
    End Sub
#End Region

#Region "Addresses"
    Private Sub showAddresses()
        bLoading = True
        lstAddresses.Items.Clear()
        For Each a As Output.UniverseAddress In addresses
            lstAddresses.Items.Add(addressText(a))
        Next
        bLoading = False
        If addresses.Count > 0 Then lstAddresses.SelectedIndex = 0
    End Sub

    Private Function addressText(ByVal a As Output.UniverseAddress) As String
        Return "Universe " & (a.Universe + 1) & ", Address " & (a.Address + 1)
    End Function

    ''' <summary>
    ''' The address after a fixture at a: past its channels, or the start of the next universe
    ''' when the channels would run past 512.
    ''' </summary>
    Private Function nextAddress(ByVal a As Output.UniverseAddress) As Output.UniverseAddress
        a.Address += channelCount
        If a.Address + channelCount > 512 Then
            a.Universe += 1
            a.Address = 0
        End If
        Return a
    End Function

    Private Sub lstAddresses_SelectedIndexChanged(sender As Object, e As EventArgs) Handles lstAddresses.SelectedIndexChanged
        If Not bLoading And lstAddresses.SelectedIndex > -1 Then
            Dim a As Output.UniverseAddress = addresses(lstAddresses.SelectedIndex)
            bLoading = True
            numUniverse.Value = a.Universe + 1
            numAddress.Value = a.Address + 1
            bLoading = False
        End If
    End Sub

    Private Sub numAddress_ValueChanged(sender As Object, e As EventArgs) Handles numUniverse.ValueChanged, numAddress.ValueChanged
        Dim i As Integer = lstAddresses.SelectedIndex
        If Not bLoading And i > -1 Then
            Dim a As Output.UniverseAddress = addresses(i)
            a.Universe = numUniverse.Value - 1
            a.Address = numAddress.Value - 1
            addresses(i) = a
            bLoading = True
            lstAddresses.Items(i) = addressText(a)
            bLoading = False
        End If
    End Sub

    Private Sub btnAddAddress_Click(sender As Object, e As EventArgs) Handles btnAddAddress.Click
        Dim a As New Output.UniverseAddress
        If addresses.Count > 0 Then a = nextAddress(addresses(addresses.Count - 1))
        addresses.Add(a)
        lstAddresses.Items.Add(addressText(a))
        lstAddresses.SelectedIndex = addresses.Count - 1
    End Sub

    Private Sub btnRemoveAddress_Click(sender As Object, e As EventArgs) Handles btnRemoveAddress.Click
        Dim i As Integer = lstAddresses.SelectedIndex
        If i > -1 Then
            addresses.RemoveAt(i)
            lstAddresses.Items.RemoveAt(i)
            If addresses.Count > 0 Then lstAddresses.SelectedIndex = Math.Min(i, addresses.Count - 1)
        End If
    End Sub
#End Region

End Class
