''' <summary>
''' Pairs a uiScrub with a square tap button and keeps their values in step. Scrub changes set
''' Value, while scrub applies and tap releases call ApplyValue, and each draw pushes Value back
''' into the scrub. A stopwatch times the taps, storing left clicks as positive and right clicks as
''' negative millisecond gaps; switching buttons, or a gap over two seconds, starts a fresh list.
''' The tempo is 500 divided by the mean gap, so taps 500 ms apart give 1.0, taps 1000 ms apart give
''' 0.5, and right clicks give negative results.
''' </summary>
Public Class uiTempo
    Inherits uiDoubleValueControl

    Private buttonDown As Boolean

    Private WithEvents scrub As uiScrub
    Private WithEvents tap As uiButton
    Private sw As New Stopwatch
    Private tapList As New List(Of Long)

    Public Sub New(ByVal owner As container)
        MyBase.New(owner)
        scrub = New uiScrub(Me.Parent)
        tap = New uiButton(Me.Parent)
        uiControls.Add(tap)
        uiControls.Add(scrub)
        tap.Name = "Tap"
        layout()
    End Sub

    Public Overrides Sub draw(ByVal gr As Graphics)
        MyBase.draw(gr)

        scrub.setValueSilently(Value)

        ' The tap button is outlined for two seconds after the latest tap; stopping the stopwatch
        ' afterwards makes the next tap start over.
        If sw.IsRunning And sw.Elapsed.TotalSeconds < 2 Then
            addRoundedRectangle(tap.Bounds, gr, Brushes.Transparent, New Pen(ControlSelect, 1), "")
        ElseIf sw.Elapsed.TotalSeconds >= 2 Then
            sw.Stop()
        End If
    End Sub
    Private Sub layout()
        scrub.Name = Name
        Dim gap As Integer = 3
        ' The button is a square of side Height at the right, after a 3 px gap: Width 120 and
        ' Height 20 give a 97 px scrub and a button starting 100 px in.
        scrub.Bounds = New Rectangle(X, Y, Width - Height - gap, Height)
        tap.Bounds = New Rectangle(scrub.Bounds.Right + gap, Y, Height, Height)
        Parent.Invalidate(Bounds)
    End Sub

    Private Sub uiTempo_Resized(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resized
        layout()
    End Sub
    Private Sub scrub_ValueApplied(ByVal sender As Object, ByVal newValue As Double) Handles scrub.ValueApplied
        ApplyValue()
    End Sub
    Private Sub scrub_ValueChanged(ByVal sender As Object, ByVal newValue As Double) Handles scrub.ValueChanged
        Value = newValue
    End Sub

    Private Sub tap_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles tap.MouseDown

        If sw.IsRunning Then
            If sw.Elapsed.TotalSeconds > 2 Then
                'We have re-tapped at too slow a pace.
                tapList.Clear()
                sw.Restart()
            Else
                'Standard Tap
                If e.Button = Windows.Forms.MouseButtons.Left Then
                    If tapList.Count > 0 AndAlso tapList(tapList.Count - 1) < 0 Then
                        tapList.Clear()
                    End If
                    tapList.Add(sw.ElapsedMilliseconds)
                Else
                    If tapList.Count > 0 AndAlso tapList(tapList.Count - 1) > 0 Then
                        tapList.Clear()
                    End If
                    tapList.Add(-sw.ElapsedMilliseconds)
                End If
                ' A gap has just been added, so getTempo never divides by an empty count.
                scrub.Value = getTempo()
                sw.Restart()
            End If
        Else
            ' The first tap, or one after the outline has timed out, only starts timing.
            tapList.Clear()
            sw.Restart()
        End If

    End Sub
    Private Function getTempo() As Double
        Dim lngTot As Long
        For Each l As Long In tapList
            lngTot += l
        Next
        Dim average As Double = CDbl(lngTot) / tapList.Count
        Return (500 / average)
    End Function

    Private Sub tap_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles tap.MouseUp
        ApplyValue()
    End Sub
End Class
