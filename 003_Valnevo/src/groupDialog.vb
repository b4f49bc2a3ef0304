''' <summary>
''' Dialog for editing a group's name and its column and row counts. Value, Columns and Rows are
''' filled from the controls only when OK is clicked, so after Cancel, Columns and Rows stay 0.
''' </summary>
Public Class GroupDialog
    Public Sub New(ByVal value As String, ByVal columnCount As Integer, ByVal rowCount As Integer)
        MyBase.New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Me.Value = value
        Me.txtName.Text = value
        ' NumericUpDown throws if the count is outside its Minimum and Maximum.
        numColumns.Value = columnCount
        numRows.Value = rowCount
    End Sub

    Public Value As String
    Public Columns As Integer
    Public Rows As Integer

    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click
        Me.Value = txtName.Text
        ' Convert.ToInt32 rounds the Decimal up-down value half to even, so 2.5 becomes 2.
        Columns = Convert.ToInt32(numColumns.Value)
        Rows = Convert.ToInt32(numRows.Value)
        Me.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel_Button.Click
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

End Class
