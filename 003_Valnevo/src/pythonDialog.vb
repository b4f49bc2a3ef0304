''' <summary>
''' Lets the user edit a string in a modal dialog. The constructor puts the text into both Value and
''' the textbox, OK copies the edit into Value, and Cancel leaves Value at the starting text.
''' </summary>
Public Class pythonDialog
    Public Value As String
    Public Sub New(ByVal Text As String)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Value = Text
        TextBox1.Text = Text

    End Sub

    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click
        Value = TextBox1.Text
        Me.DialogResult = Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel_Button.Click
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    Private Sub textDialog_Shown(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Shown
        ' This is done in Shown because a control can take focus only once the form is visible.
        TextBox1.Focus()
    End Sub

End Class
