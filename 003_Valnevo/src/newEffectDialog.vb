''' <summary>
''' On OK, EffectName and EffectType hold the choice. EffectName is the file name the effect is
''' saved under, without its extension.
''' </summary>
Public Class newEffectDialog

    Public Enum EffectTypes
        nodes
        steps
        python
    End Enum
    Public EffectType As EffectTypes
    Public EffectName As String

    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click
        ' Slashes are refused so the name cannot add folder levels below the chosen folder.
        If txtName.Text = "" Or txtName.Text.Contains("\") Or txtName.Text.Contains("/") Or Not common.FilenameIsOK(txtName.Text & ".xml") Then
            MsgBox("Invalid Filename")
            Exit Sub
        End If

        If radNodes.Checked Then
            EffectType = EffectTypes.nodes
        ElseIf radSteps.Checked Then
            EffectType = EffectTypes.steps
        Else
            EffectType = EffectTypes.python
        End If
        EffectName = txtName.Text

        Me.DialogResult = Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel_Button.Click
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    Private Sub newEffectDialog_Shown(sender As Object, e As EventArgs) Handles MyBase.Shown
        ' Done in Shown because focus can only be given once the form is visible.
        txtName.Focus()
    End Sub

End Class
