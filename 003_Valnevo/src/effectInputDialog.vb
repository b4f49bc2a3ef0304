''' <summary>
''' Modal dialog that, on OK, stores the chosen type and typed name in public fields for the caller
''' to read; Cancel leaves those fields untouched.
''' </summary>
Public Class effectInputDialog
    Public inputType As EffectUI.uiType
    Public inputName As String
    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click
        ' The combo-box order must match the uiType values, and no selection gives -1.
        Me.inputType = Me.cmbInputTypes.SelectedIndex
        Me.inputName = Me.txtInputName.Text
        Me.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel_Button.Click
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

End Class
