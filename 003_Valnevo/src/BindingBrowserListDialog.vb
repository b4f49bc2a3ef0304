''' <summary>
''' Lets the user tick several of the program's own Bindables; items holds the ticked ones in list
''' order.
''' </summary>
Public Class BindingBrowserListDialog
    Public items As New List(Of Bindable)

    Public Sub New()
        InitializeComponent()
        ' Listed under their paths; Bindable.ToString gives the path.
        For Each bindable As Bindable In BindingBrowserDialog.GetBindables(False)
            clbBindables.Items.Add(bindable)
        Next
    End Sub

    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click
        items.Clear()
        For Each bindable As Bindable In clbBindables.CheckedItems
            items.Add(bindable)
        Next
        Me.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel_Button.Click
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub
End Class
