''' <summary>
''' Lets the user pick one item of a list of names; value holds the chosen item.
''' </summary>
Public Class ListDialog
    Public value As String

    Public Sub New(ByVal items As List(Of String))
        InitializeComponent()
        For Each item As String In items
            lstItems.Items.Add(item)
        Next
    End Sub

    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click
        value = CStr(lstItems.SelectedItem)
        Me.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel_Button.Click
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    ''' <summary>
    ''' OK is enabled only while an item is selected.
    ''' </summary>
    Private Sub lstItems_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles lstItems.SelectedIndexChanged
        OK_Button.Enabled = lstItems.SelectedIndex > -1
    End Sub
End Class
