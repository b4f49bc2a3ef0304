''' <summary>
''' Modal dialog for editing tempo and beats per measure: the constructor seeds the public fields
''' and inputs, and callers read the fields back once the dialog closes.
''' </summary>
Public Class beatsDialog
    Public BPM As Double = 120
    Public BeatsPerMeasure As Integer = 4

    Public Sub New(ByVal bpm As Double, ByVal beatsPerMeasure As Integer)

        InitializeComponent()

        Me.BPM = bpm
        Me.BeatsPerMeasure = beatsPerMeasure

        Me.numBeats.Value = beatsPerMeasure
        Me.numBPM.Value = bpm
    End Sub

    Private Sub OK_Button_Click(sender As System.Object, e As System.EventArgs) Handles OK_Button.Click
        ' Only OK copies the inputs back, so Cancel leaves both fields at their constructor
        ' values.
        BPM = numBPM.Value
        BeatsPerMeasure = numBeats.Value
        Me.DialogResult = Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub Cancel_Button_Click(sender As System.Object, e As System.EventArgs) Handles Cancel_Button.Click
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

End Class
