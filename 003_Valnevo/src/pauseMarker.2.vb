''' <summary>
''' Marker that calls pause() when processed, with the label "Pause" set both on construction and in
''' Initialize. It keeps no state: getState returns an empty list and setState ignores its input.
''' </summary>
Public Class pauseMarker
    Inherits commandMarker

    Private gotoTime As Double

    Sub New(ByVal time#, ByVal sm As showData)
        MyBase.New(time, sm)
        label = "Pause"
        markerType = markerTypes.pause
    End Sub

    Public Overrides Sub Initialize()
        label = "Pause"
    End Sub

    Public Overrides Sub Process()
        pause()
    End Sub

    Protected Overrides Function getState() As System.Collections.Generic.List(Of container.nameValuePair)
        Dim retVal As New List(Of container.nameValuePair)

        Return retVal
    End Function

    Public Overrides Sub setState(ByVal state As System.Collections.Generic.List(Of container.nameValuePair))

    End Sub


    ''' <summary>
    ''' Floors the seconds and counts hours past 24; for example 3725.9 seconds gives "01:02:05".
    ''' </summary>
    Private Function secondsToHMS(ByVal seconds As Double) As String
        Dim ts As New TimeSpan(TimeSpan.TicksPerSecond * Math.Floor(seconds))
        Return CLng(Math.Floor(ts.TotalHours)).ToString("00") + ":" + ts.Minutes.ToString("00") + ":" + ts.Seconds.ToString("00")
    End Function

End Class
