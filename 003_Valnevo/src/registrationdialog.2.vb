' Collects a key as five hexadecimal groups, joins them with hyphens and parses the result as a
' Guid, which is kept in the public value field when the dialog closes with OK. Pasting a Guid
' from the clipboard fills the five boxes instead. A failed parse on either path shows a message
' and leaves the dialog open.
Imports System.Text.RegularExpressions
Public Class registrationDialog
    Public value As Guid

    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click
        Dim str As String = keyATextBox.Text & "-" &
            keyBTextBox.Text & "-" &
            keyCTextBox.Text & "-" &
            keyDTextBox.Text & "-" &
            keyETextBox.Text
        Try
            ' Guid.Parse expects the hyphenated 8-4-4-4-12 form, so wrong group lengths or non-hex
            ' characters throw and DialogResult stays unset.
            Me.value = Guid.Parse(str)
            Me.DialogResult = Windows.Forms.DialogResult.OK
            Close()
        Catch ex As Exception
            MsgBox("Invalid key, please try again.")
        End Try
    End Sub

    Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel_Button.Click
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    Private Function isValid(ByVal c As Char) As Boolean
        Dim mc = Regex.Match(c.ToString, "[0-9a-fA-F]")
        Return mc.Success
    End Function


    Private Sub keyATextBox_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles keyATextBox.KeyPress
        ' Backspace passes through, while any other non-hex key is replaced with a null character,
        ' which drops the keystroke.
        If Not {ChrW(Keys.Back)}.Contains(e.KeyChar) Then
            If Not isValid(e.KeyChar) Then
                e.KeyChar = vbNullChar
            End If
        End If
    End Sub

    Private Sub PasteButton_Click(sender As System.Object, e As System.EventArgs) Handles PasteButton.Click
        Try
            Dim ext = Guid.Parse(Clipboard.GetText)
            ' ToString gives the hyphenated D format, so Split always yields exactly five groups.
            Dim parts = Split(ext.ToString, "-")
            keyATextBox.Text = parts(0)
            keyBTextBox.Text = parts(1)
            keyCTextBox.Text = parts(2)
            keyDTextBox.Text = parts(3)
            keyETextBox.Text = parts(4)
        Catch
            MsgBox("Invalid Key")
        End Try

    End Sub
End Class
