''' <summary>
''' Modal dialog that edits a time in seconds as a count of beats, at two beats per second, and
''' hands the result back through the public Value field. The constructor keeps the incoming seconds
''' in Value and preloads the spinner with the doubled figure. OK halves the spinner back into
''' Value, while Cancel leaves Value as passed in.
''' </summary>
Public Class timeBeatsDialog
    Public Value As Double

    Public Sub New(ByVal time As Double)
        Value = time

        time = time * 2 'convert to beats

        InitializeComponent()

        ' At or above the spinner's maximum, the spinner keeps its designer value, and OK would
        ' then return that value instead of the original time.
        If time < Me.numBeats.Maximum Then Me.numBeats.Value = time

    End Sub

    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click
        ' Example: 7 beats gives 3.5 seconds.
        Value = Me.numBeats.Value / 2 'convert back to secs
        Me.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel_Button.Click
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    Private Sub numSec_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles numBeats.ValueChanged

    End Sub

    Private Sub Label3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Label3.Click

    End Sub

    Private Sub timeBeatsDialog_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load


    End Sub
End Class
