' Shows a given string as a QR code above its plain text. The constructor only stores the string,
' and Shown fills both controls.
Imports Gma.QrCodeNet.Encoding

Public Class qrCodeDialog
    Dim code As String
    Public Sub New(ByVal code As String)
        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Me.code = code
    End Sub

    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click
        ' Neither button changes any state, so OK and Cancel differ only in the DialogResult the
        ' caller sees.
        Me.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel_Button.Click
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    Private Sub qrCodeDialog_Shown(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Shown
        QrControl.Text = code
        lblCode.Text = code
    End Sub
End Class
