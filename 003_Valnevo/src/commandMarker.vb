''' <summary>
''' Base class for a timeline marker that triggers an action at a time in the show, such as jumping,
''' pausing or loading a cue list. Subclasses supply Initialize, Process and their state as name and
''' value pairs. The base class turns requests into the TimeChanged, pausePlayback and loadCuelist
''' events for listeners, and writes the marker out as XML through getSaveData.
''' </summary>
Public MustInherit Class CommandMarker

    Protected time As Double
    Public markerType As markerTypes = markerTypes.invalid
    Protected showManager As ShowData
    Protected label As String
    Public relativePositioning As Boolean = True

    Public Sub New(ByVal time As Double, ByVal showManager As ShowData)
        setTime(time)
        Me.showManager = showManager
    End Sub

    Public Enum markerTypes
        invalid
        goToTime
        midiShowControl
        pause
        label
        loadCuelist
    End Enum

    Public Sub setTime(ByVal inTime As Double)
        time = inTime
    End Sub

    Public Function getTime() As Double
        Return time
    End Function

    Public Function getLabel() As String
        Return label
    End Function

    ''' <summary>
    ''' Always reports the jump as scrubbing.
    ''' </summary>
    Public Sub changeTime(ByVal inTime As Double)
        RaiseEvent TimeChanged(inTime, True)
    End Sub

    Public Sub pause()
        RaiseEvent pausePlayback()
    End Sub

    Public Sub changeCuelist(ByVal name As String)
        RaiseEvent loadCuelist(name)
    End Sub

    Public MustOverride Sub Initialize()

    Public MustOverride Sub Process()

    Public Event TimeChanged(ByVal t As Double, ByVal scrubbing As Boolean)

    Public Event pausePlayback()

    Public Event loadCuelist(ByVal name As String)

    Public Overridable Sub DrawUpdate()

    End Sub

    Protected MustOverride Function getState() As List(Of Container.nameValuePair)

    Public MustOverride Sub setState(ByVal state As List(Of Container.nameValuePair))

    ''' <summary>
    ''' Appends one marker element. The enum is written as its number, so goToTime becomes 1, and
    ''' relativePositioning goes through CInt, so True is stored as -1 and False as 0. Only the
    ''' variable names and values are escaped, and the label is written only if getState includes
    ''' it.
    ''' </summary>
    Public Sub getSaveData(ByVal output As System.Text.StringBuilder)
        output.AppendLine("<marker>")
        output.AppendLine("<markerType>" & markerType & "</markerType>")
        output.AppendLine("<markerTime>" & time & "</markerTime>")
        output.AppendLine("<markerRelative>" & CInt(relativePositioning) & "</markerRelative>")
        output.AppendLine("<markerData>")

        For Each data As Container.nameValuePair In getState()
            output.AppendLine("<markerVariable>")
            output.AppendLine("<markerVarName>" & System.Security.SecurityElement.Escape(data.name) & "</markerVarName>")
            output.AppendLine("<markerVarValue>" & System.Security.SecurityElement.Escape(data.value) & "</markerVarValue>")
            output.AppendLine("</markerVariable>")
        Next
        output.AppendLine("</markerData>")
        output.AppendLine("</marker>")
    End Sub

End Class
