''' <summary>
''' A command marker labelled "Pause" that calls pause when processed; it keeps no settings, so
''' getState returns no pairs and setState ignores its input.
''' </summary>
Public Class PauseMarker
    Inherits CommandMarker

    Dim gotoTime As Double

    Public Sub New(time As Double, sm As ShowData)
        MyBase.New(time, sm)
        Me.label = "Pause"
        markerType = markerTypes.pause
    End Sub

    Public Overrides Sub Initialize()
        ' There is nothing to ask the user, so initialising just resets the label.
        label = "Pause"
    End Sub

    Public Overrides Sub Process()
        pause()
    End Sub

    Protected Overrides Function getState() As List(Of Container.nameValuePair)
        Dim vars As New List(Of Container.nameValuePair)
        Return vars
    End Function

    Public Overrides Sub setState(state As List(Of Container.nameValuePair))

    End Sub

    Private Function secondsToHMS(seconds As Double) As String
        Dim t As TimeSpan = New TimeSpan(CLng(10000000 * Math.Floor(seconds)))
        Return CLng(Math.Floor(t.TotalHours)).ToString("00") + ":" + t.Minutes.ToString("00") + ":" + t.Seconds.ToString("00")
    End Function
End Class
