' Modal dialog for editing a step's name, length and fade-out time. The constructor loads the
' passed values into the input controls, and OK copies the controls back into the public fields
' before closing with DialogResult.OK. Cancel closes without touching the fields, so callers
' should read them only after an OK result.
Imports System.Windows.Forms

Public Class stepSettingsDialog
    Public fadeOut As Double
    Public stepName As String
    Public length As Double

    Public Sub New(ByVal stepName As String, ByVal length As Double, ByVal fadeOut As Double)
        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Me.fadeOut = fadeOut
        numSec.Value = fadeOut
        txtName.Text = stepName
        Me.stepName = stepName
        numLength.Value = length

    End Sub

    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click
        fadeOut = numSec.Value
        stepName = txtName.Text
        length = numLength.Value
        Me.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel_Button.Click
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

End Class
