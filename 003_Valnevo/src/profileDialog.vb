''' <summary>
''' A modal dialog where the user chooses a manufacturer and a model, both read as subfolders of the
''' profiles folder under common.App_Data, picks a nodes or python profile kind, and types a profile
''' name. Load fills the manufacturer list, and each manufacturer choice refills the model list from
''' that folder's subfolders. The add buttons create new folders, then reload and select them. On
''' OK, the kind and a relative path are left in ProfileType and ProfileName for the caller to read
''' once ShowDialog returns OK.
''' </summary>
Public Class profileDialog

    Public Enum profileTypes
        nodes
        python
    End Enum
    Public ProfileType As profileTypes
    ''' <summary>
    ''' Relative path without extension, such as "profiles\MakerA\ModelB\test", with no App_Data
    ''' prefix; set only when the name passes both checks.
    ''' </summary>
    Public ProfileName As String

    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click
        ' The saved path is built from both selected items, so neither list may be empty.
        If cmbManufacturer.SelectedIndex = -1 Or cmbModel.SelectedIndex = -1 Then
            MsgBox("Select a manufacturer and model.")
            Exit Sub
        End If

        ' This runs before the name is checked, so a rejected name still leaves ProfileType
        ' changed.
        If radNodes.Checked Then
            ProfileType = profileTypes.nodes
        Else
            ProfileType = profileTypes.python
        End If

        ' Slashes would add folder levels below the model folder, so they are refused before the
        ' path is built.
        If txtProfile.Text.Contains("\") Or txtProfile.Text.Contains("/") Then
            MsgBox("Invalid Filename")
            Exit Sub
        Else
            Dim p As String = "profiles\" & cmbManufacturer.SelectedItem.ToString & "\" & cmbModel.SelectedItem.ToString & "\" & txtProfile.Text
            ' The check uses the name with ".xml" added, but ProfileName keeps it without.
            If common.FilenameIsOK(p & ".xml") Then
                ProfileName = p
            Else
                MsgBox("Invalid Filename")
                Exit Sub
            End If
        End If

        ' Setting DialogResult is what makes the caller's ShowDialog return OK.
        Me.DialogResult = Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel_Button.Click
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    Private Sub profileDialog_Shown(sender As Object, e As EventArgs) Handles MyBase.Shown
        ' Selecting all the text means typing replaces any preset name.
        txtProfile.Focus()
        txtProfile.SelectAll()
    End Sub

    Private Sub profileDialog_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        loadManufacturers()
    End Sub

    Private Sub loadManufacturers()
        cmbManufacturer.Items.Clear()
        ' "profiles" is joined with no separator, so App_Data must end with one. GetDirectories
        ' lists only immediate subfolders.
        For Each dir As String In My.Computer.FileSystem.GetDirectories(common.App_Data & "profiles")
            ' The folder name, e.g. "...\profiles\MakerA" gives "MakerA".
            cmbManufacturer.Items.Add(IO.Path.GetFileName(dir))
        Next
    End Sub
    Private Sub loadModels(path As String)
        cmbModel.Items.Clear()
        For Each dir As String In My.Computer.FileSystem.GetDirectories(path)
            cmbModel.Items.Add(IO.Path.GetFileName(dir))
        Next
    End Sub
    Private Sub cmbManufacturer_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbManufacturer.SelectedIndexChanged
        loadModels(common.App_Data & "profiles\" & cmbManufacturer.SelectedItem.ToString)
        ' With no models, the box text is cleared so a model from the previous manufacturer is not
        ' left showing.
        If cmbModel.Items.Count > 0 Then
            cmbModel.SelectedIndex = 0
        Else
            cmbModel.SelectedItem = ""
            cmbModel.SelectedText = ""
            cmbModel.Text = ""
        End If
    End Sub

    Private Sub btnAddManufacturer_Click(sender As Object, e As EventArgs) Handles btnAddManufacturer.Click
        Dim dlg As New textDialog("", "Manufacturer Name:")
        If dlg.ShowDialog = Windows.Forms.DialogResult.OK Then
            If dlg.Value.Contains("\") Or dlg.Value.Contains("/") Then
                MsgBox("Invalid Filename")
                Exit Sub
            End If

            Dim path As String = common.App_Data() & "profiles\" & dlg.Value
            If Not My.Computer.FileSystem.DirectoryExists(path) Then
                ' Besides FilenameIsOK, any dot in the full path rejects the name.
                If common.FilenameIsOK(path) And Not path.Contains(".") Then
                    My.Computer.FileSystem.CreateDirectory(path)
                    loadManufacturers()
                    ' Selecting the new entry raises SelectedIndexChanged, which loads its still
                    ' empty model list.
                    cmbManufacturer.SelectedItem = dlg.Value
                Else
                    MsgBox("This name contains invalid characters.")
                End If
            Else
                MsgBox("This manufacturer already exists")
            End If

        End If
    End Sub

    Private Sub btnAddModel_Click(sender As Object, e As EventArgs) Handles btnAddModel.Click
        ' A new model folder is created inside the selected manufacturer's folder, so a selection
        ' is required.
        If cmbManufacturer.SelectedIndex = -1 Then
            MsgBox("Select a manufacturer.")
            Exit Sub
        End If
        Dim dlg As New textDialog("", "Model Name:")
        If dlg.ShowDialog = Windows.Forms.DialogResult.OK Then
            If dlg.Value.Contains("\") Or dlg.Value.Contains("/") Then
                MsgBox("Invalid Filename")
                Exit Sub
            End If
            Dim path As String = common.App_Data() & "profiles\" & cmbManufacturer.SelectedItem.ToString & "\" & dlg.Value
            If Not My.Computer.FileSystem.DirectoryExists(path) Then
                If common.FilenameIsOK(path) And Not path.Contains(".") Then
                    My.Computer.FileSystem.CreateDirectory(path)
                    ' The list is reloaded so the new folder appears and can be selected.
                    loadModels(common.App_Data() & "profiles\" & cmbManufacturer.SelectedItem.ToString)
                    cmbModel.SelectedItem = dlg.Value
                Else
                    MsgBox("This name contains invalid characters.")
                End If
            Else
                MsgBox("This model already exists")
            End If

        End If
    End Sub
End Class
