' Collects a registration key as five hex groups, typed into separate text boxes or pasted from
' the clipboard, and turns them into a Guid. OK joins the groups with hyphens and parses them; on
' success the Guid goes into the public value field and the dialog closes with OK, otherwise a
' message asks again. Cancel closes with Cancel and leaves value unchanged. The two text
' properties just pass through to labels.
Imports System
Public Class RegistrationDialog
    Public value As Guid
    Property NotificationText As String
        Set(value As String)
            lblNotification.Text = value
        End Set
        Get
            Return lblNotification.Text
        End Get
    End Property
    Property ExplanationText As String
        Set(value As String)
            lblExplanation.Text = value
        End Set
        Get
            Return lblExplanation.Text
        End Get
    End Property
    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click

        ' Groups of 8, 4, 4, 4 and 12 hex digits, such as "1a2b3c4d-5e6f-7a8b-9c0d-1e2f3a4b5c6d",
        ' form the hyphenated layout Guid.Parse accepts.
        Dim theGUIDString As String = keyATextBox.Text + "-" + keyBTextBox.Text + "-" + keyCTextBox.Text + "-" + keyDTextBox.Text + "-" + keyETextBox.Text

        Try
            Dim newGuid As Guid = Guid.Parse(theGUIDString)
            value = newGuid

            Me.DialogResult = DialogResult.OK
            Me.Close()
        Catch ex As Exception
            MsgBox("Invalid key, please try again.")
        End Try

    End Sub
    Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel_Button.Click
        Me.DialogResult = DialogResult.Cancel
        Me.Close()
    End Sub
    Private Function isValid(ByVal c As Char) As Boolean
        Return System.Text.RegularExpressions.Regex.Match(c.ToString(), "[0-9a-fA-F]").Success
    End Function
    Private Sub keyATextBox_KeyPress(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles keyATextBox.KeyPress
        ' Backspace passes through, and any other non-hex character is dropped by setting KeyChar
        ' to Chr(0).
        If Not {ChrW(Keys.Back)}.Contains(e.KeyChar) Then
            If Not Me.isValid(e.KeyChar) Then
                e.KeyChar = Chr(0)
            End If
        End If
    End Sub
    Private Sub PasteButton_Click(sender As System.Object, e As System.EventArgs) Handles PasteButton.Click
        Try
            Dim clipText As Guid
            clipText = Guid.Parse(Clipboard.GetText)
            ' Going through Guid.ToString turns any layout Guid.Parse accepts into five
            ' hyphen-separated groups, so indexes 0 to 4 always exist.
            Dim subbedStrings() As String = Split(clipText.ToString, "-")
            keyATextBox.Text = subbedStrings(0)
            keyBTextBox.Text = subbedStrings(1)
            keyCTextBox.Text = subbedStrings(2)
            keyDTextBox.Text = subbedStrings(3)
            keyETextBox.Text = subbedStrings(4)
        Catch ex As Exception
            MsgBox("Invalid Key")
        End Try
    End Sub
End Class
