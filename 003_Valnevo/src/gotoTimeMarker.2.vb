' A marker that, when processed, asks its owner to move playback to a stored time. Its label shows
' the time either as beats or as hours:minutes:seconds, depending on the show's beats setting.
Imports System.Windows.Forms
Public Class gotoTimeMarker
    Inherits commandMarker
    Dim gotoTime As Double
    Public Sub New(ByVal time As Double, ByVal sm As showData)
        MyBase.New(time, sm)
        markerType = markerTypes.goToTime
    End Sub
    ''' <summary>
    ''' The dialog starts from the current target. Cancelling keeps that target, but the label is
    ''' rebuilt either way.
    ''' </summary>
    Public Overrides Sub Initialize()


        If showManager.cues.beatsEnabled Then
            Dim td As New timeBeatsDialog(gotoTime)
            If td.ShowDialog() = DialogResult.OK Then
                gotoTime = td.Value
            End If
            ' In beats mode, the label shows twice the stored value.
            label = "Go To Beat: " & gotoTime * 2
        Else
            Dim td As New timeDialog(gotoTime)
            If td.ShowDialog() = DialogResult.OK Then
                gotoTime = td.Value
            End If
            label = "Go To: " & secondsToHMS(gotoTime)
        End If

    End Sub
    Public Overrides Sub Process()
        ' changeTime raises TimeChanged with scrubbing set to True.
        changeTime(gotoTime)
    End Sub
    Protected Overrides Function getState() As System.Collections.Generic.List(Of container.nameValuePair)
        Dim l As New List(Of container.nameValuePair)
        Dim v As New container.nameValuePair
        v.name = "gotoTime"
        v.value = gotoTime.ToString
        l.Add(v)
        Return l
    End Function
    Public Overrides Sub setState(ByVal state As System.Collections.Generic.List(Of container.nameValuePair))
        For Each var As container.nameValuePair In state
            If var.name = "gotoTime" Then
                ' The stored string is converted to Double on assignment, so a non-numeric value
                ' throws.
                gotoTime = var.value
                If showManager.cues.beatsEnabled Then
                    label = "Go To Beat: " & gotoTime * 2
                Else
                    label = "Go To: " & secondsToHMS(gotoTime)
                End If
            End If
        Next
    End Sub
    ''' <summary>
    ''' Rebuilding the label on every draw makes it follow changes to beatsEnabled made after
    ''' loading.
    ''' </summary>
    Public Overrides Sub DrawUpdate()
        If showManager.cues.beatsEnabled Then
            label = "Go To Beat: " & gotoTime * 2
        Else
            label = "Go To: " & secondsToHMS(gotoTime)
        End If
        MyBase.DrawUpdate()
    End Sub
    Private Function secondsToHMS(ByVal seconds As Double) As String
        ' Fractional seconds are dropped and hours count on past 24. For example, 3725.9 gives 01:02:05.
        Dim ts As New TimeSpan(Math.Floor(seconds) * 10000000)
        Return CLng(Math.Floor(ts.TotalHours)).ToString("00") & ":" & ts.Minutes.ToString("00") & ":" & ts.Seconds.ToString("00")
    End Function
End Class
