''' <summary>
''' A modal picker lists the files in the show's cues folder by bare name and preselects the one
''' matching the passed-in text. The caller reads Value after OK; on Cancel, or with no selection,
''' Value keeps the text it was given.
''' </summary>
Public Class cuelistSelectionDialog
    Public Value As String
    Public Sub New(Text As String)
        InitializeComponent()
        Value = Text
        For Each file As String In My.Computer.FileSystem.GetFiles(App_Data() & "show\cues\")
            ' Cuts off the folder prefix and the last four characters, so a file named intro.cue
            ' in that folder becomes intro.
            Dim entryName As String = file.Substring((App_Data() & "show\cues\").Length, file.Length - ((App_Data() & "show\cues\").Length) - 4)
            lstCuelists.Items.Add(entryName)
            If entryName = Text Then
                ' The item just added is the last one, so its index is Count - 1.
                lstCuelists.SelectedIndex = lstCuelists.Items.Count - 1
            End If
        Next
    End Sub
    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click
        If lstCuelists.SelectedIndex >= 0 Then
            Value = CStr(lstCuelists.Items(lstCuelists.SelectedIndex))
        End If
        Me.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel_Button.Click
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    Private Sub textDialog_Shown(sender As Object, e As EventArgs) Handles Me.Shown
    End Sub
End Class
