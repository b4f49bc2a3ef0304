''' <summary>
''' Asks how to update a cue: add to it, add as keyframes, or overwrite it. OK stores the checked
''' choice in Value, using Overwrite when neither of the first two radio buttons is checked, and
''' closes with OK. Cancel closes without changing Value.
''' </summary>
Public Class updateCueDialog

    Public Enum updateTypes
        Add
        Keyframe
        Overwrite
    End Enum

    Public Value As updateTypes

    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click

        If radAddToCue.Checked Then
            Value = updateTypes.Add
        ElseIf radAddAsKeyframes.Checked Then
            Value = updateTypes.Keyframe
        Else
            Value = updateTypes.Overwrite
        End If

        Me.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.Close()

    End Sub

    Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel_Button.Click
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

End Class
