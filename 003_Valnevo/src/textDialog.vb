''' <summary>
''' Modal single-line text prompt whose public Value starts as the passed text. OK copies the text
''' box into Value. Cancel leaves Value at the initial text, so callers check DialogResult first.
''' </summary>
Public Class textDialog
    Public Value As String

    Public Sub New(ByVal Text As String)
        InitializeComponent()
        Value = Text
        TextBox1.Text = Text
    End Sub

    Public Sub New(ByVal text As String, ByVal prompt As String)
        InitializeComponent()
        Value = text
        TextBox1.Text = text
        Label1.Text = prompt
    End Sub

    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click
        Value = TextBox1.Text
        Me.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel_Button.Click
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    ''' <summary>
    ''' Selecting all on Shown makes the first keystroke replace the prefilled text.
    ''' </summary>
    Private Sub textDialog_Shown(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Shown
        TextBox1.Focus()
        TextBox1.SelectAll()
    End Sub
End Class
