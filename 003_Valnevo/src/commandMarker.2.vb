''' <summary>
''' Holds the state and behaviour shared by timeline command markers: a time, a display label, a
''' type code and a relative-positioning flag. Subclasses supply Initialize for interactive setup,
''' Process for the action when the marker fires, and getState and setState to exchange their data
''' as name-value pairs. Process implementations act through changeTime, pause and changeCuelist,
''' which only raise events for whatever handles them. getSaveData wraps the subclass state in a
''' marker XML element, and setState takes the same pairs back on load.
''' </summary>
Public MustInherit Class commandMarker
    Protected time As Double
    Public markerType As markerTypes = markerTypes.invalid
    Protected showManager As showData
    Protected label As String
    Public relativePositioning As Boolean = True
    Public Event TimeChanged(ByVal t As Double, ByVal scrubbing As Boolean)
    Public Event pausePlayback()
    Public Event loadCuelist(ByVal name As String)
    'Constructors
    Public Sub New(ByVal time As Double, ByVal showManager As showData)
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

    Public Sub changeTime(ByVal inTime As Double)
        RaiseEvent TimeChanged(inTime, True)
    End Sub
    Public Sub pause()
        RaiseEvent pausePlayback()
    End Sub
    Public Sub changeCuelist(ByVal name As String)
        RaiseEvent loadCuelist(name)
    End Sub
    ''' <summary>
    ''' The type is written as its enum number and relativePositioning as CInt of a Boolean, so True
    ''' saves as -1. Variable names and values are XML-escaped, while the time is written with
    ''' default number formatting.
    ''' </summary>
    Public Sub getSaveData(ByVal output As Text.StringBuilder)
        output.AppendLine("<marker>")
        output.AppendLine("<markerType>" & markerType & "</markerType>")
        output.AppendLine("<markerTime>" & time & "</markerTime>")
        output.AppendLine("<markerRelative>" & CInt(relativePositioning) & "</markerRelative>")
        output.AppendLine("<markerData>")
        For Each var As container.nameValuePair In getState()
            output.AppendLine("<markerVariable>")
            output.AppendLine("<markerVarName>" & System.Security.SecurityElement.Escape(CStr(var.name)) & "</markerVarName>")
            output.AppendLine("<markerVarValue>" & System.Security.SecurityElement.Escape(CStr(var.value)) & "</markerVarValue>")
            output.AppendLine("</markerVariable>")
        Next
        output.AppendLine("</markerData>")
        output.AppendLine("</marker>")
    End Sub
    'Functions to used by the showData class to save and load the marker to prevent the classes from requesting too much data
    Public MustOverride Sub Initialize()
    Protected MustOverride Function getState() As List(Of container.nameValuePair)
    Public MustOverride Sub Process()
    Public Overridable Sub DrawUpdate()

    End Sub
    Public MustOverride Sub setState(ByVal state As List(Of container.nameValuePair))
End Class
