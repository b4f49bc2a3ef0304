''' <summary>
''' Modal dialog around a colour picker: the constructor stores the start colour in value, Shown
''' pushes it into the picker, and picker changes overwrite value.
''' </summary>
Public Class colorDialog
    Public value As System.Drawing.Color = Color.White

    Public Sub New(ByVal clr As System.Drawing.Color)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Me.value = clr

    End Sub


    Private Sub OK_Button_Click(sender As System.Object, e As System.EventArgs) Handles OK_Button.Click
        Me.DialogResult = Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub Cancel_Button_Click(sender As System.Object, e As System.EventArgs) Handles Cancel_Button.Click
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    Private Sub colorDialog_Load(sender As Object, e As System.EventArgs) Handles MyBase.Load

    End Sub

    Private Sub clrPicker_colorChanged(c As System.Drawing.Color) Handles clrPicker.colorChanged
        ' Updates live, so value keeps the last picked colour even after Cancel.
        value = c
    End Sub

    Private Sub colorDialog_Shown(sender As Object, e As System.EventArgs) Handles MyBase.Shown
        ' Each 0-255 channel is scaled by 256, e.g. R = 255 is passed as 65280.
        clrPicker.setColor(value.R * 256, value.G * 256, value.B * 256)
    End Sub
End Class
