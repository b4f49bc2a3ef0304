''' <summary>
''' Modal dialog that edits a duration in seconds as separate hour, minute and second spinners, and
''' returns the total in the public Value field. The constructor splits the incoming seconds across
''' the spinners. OK recombines them, while Cancel leaves Value unchanged.
''' </summary>
Public Class timeDialog

    Public Value As Double

    Public Sub New(ByVal time As Double)
        InitializeComponent()

        Me.Value = time

        ' Zero or negative times leave all three spinners at their designer values.
        If time > 0 Then
            Dim hr As Integer = Math.Floor(time / 3600) 'hours

            Dim t As Double
            If hr > 0 Then
                ' Taking Mod by the whole hours leaves the remainder. Example: 3725 gives hr 1 and
                ' t 125, then min 2 and sec 5.
                t = time Mod (hr * 3600)
            Else
                t = time
            End If

            Dim min As Integer = Math.Floor(t / 60) 'minutes

            If min > 0 Then
                t = t Mod (min * 60)
            End If

            Dim sec As Double = t 'seconds

            numHours.Value = hr
            numMin.Value = min
            numSec.Value = sec
        End If
    End Sub

    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click
        ' Example: 1 h, 2 min, 5 s gives 3725.
        Value = numHours.Value * 3600 + numMin.Value * 60 + numSec.Value
        Me.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel_Button.Click
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

End Class
