''' <summary>
''' A command marker that, when processed, moves playback to a stored time through changeTime. The
''' user sets that time in Initialize with a beat or time dialog, depending on whether beats are
''' enabled in the cues, and the label is rebuilt in the matching form on edit, on load and on every
''' draw. Its state is a single "gotoTime" pair.
''' </summary>
Public Class GotoTimeMarker
    Inherits CommandMarker

    Dim gotoTime As Double

    Public Sub New(time As Double, sm As ShowData)
        MyBase.New(time, sm)
        markerType = markerTypes.goToTime
    End Sub

    Public Overrides Sub Initialize()

        If showManager.cues.beatsEnabled Then
            ' beat based label
            Dim dialog As New TimeBeatsDialog(gotoTime)
            ' Cancelling keeps the previous gotoTime, but the label is still rebuilt from it.
            If dialog.ShowDialog() = DialogResult.OK Then
                gotoTime = dialog.Value
            End If
            ' The beat label shows twice the stored value, e.g. 4.5 gives "Go To Beat: 9".
            Me.label = "Go To Beat: " & (gotoTime * 2)
        Else
            Dim dialog As New TimeDialog(gotoTime)
            If dialog.ShowDialog() = DialogResult.OK Then
                gotoTime = dialog.Value
            End If
            label = "Go To: " & secondsToHMS(gotoTime)
        End If

    End Sub

    Public Overrides Sub Process()
        changeTime(gotoTime)
    End Sub

    Protected Overrides Function getState() As List(Of Container.nameValuePair)
        Dim vars As New List(Of Container.nameValuePair)
        Dim var As Container.nameValuePair
        var.name = "gotoTime"
        var.value = gotoTime.ToString
        vars.Add(var)
        Return vars
    End Function

    Public Overrides Sub setState(state As List(Of Container.nameValuePair))
        For Each var As Container.nameValuePair In state
            Select Case var.name
                Case "gotoTime"
                    ' Saved with ToString and read with CDbl, both using the current culture.
                    gotoTime = CDbl(var.value)
                    If showManager.cues.beatsEnabled Then
                        ' beat based label
                        Me.label = "Go To Beat: " & (gotoTime * 2)
                    Else
                        ' traditional label
                        label = "Go To: " & secondsToHMS(gotoTime)
                    End If
            End Select
        Next
    End Sub

    Public Overrides Sub DrawUpdate()
        If showManager.cues.beatsEnabled Then
            ' beat based label
            Me.label = "Go To Beat: " & (gotoTime * 2)
        Else
            ' traditional label
            label = "Go To: " & secondsToHMS(gotoTime)
        End If

        ' The label is refreshed first, so switching beats on or off changes the text in the same
        ' draw.
        MyBase.DrawUpdate()
    End Sub

    Private Function secondsToHMS(seconds As Double) As String
        Dim t As TimeSpan = New TimeSpan(CLng(10000000 * Math.Floor(seconds)))
        Return CLng(Math.Floor(t.TotalHours)).ToString("00") + ":" + t.Minutes.ToString("00") + ":" + t.Seconds.ToString("00")
    End Function
End Class
