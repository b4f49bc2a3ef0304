''' <summary>
''' Edits a step's name, length and fade-out seconds. The constructor fills the input controls, OK
''' copies their values into the public fields and closes with an OK result, and Cancel closes
''' without changing the fields.
''' </summary>
Public Class StepSettingsDialog
    Public fadeOut As Double
    Public stepName As String
    Public length As Double

    Public Sub New(ByVal stepName As String, ByVal length As Double, ByVal fadeOut As Double)
        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Me.fadeOut = fadeOut
        ' NumericUpDown throws if the value falls outside its Minimum and Maximum.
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
