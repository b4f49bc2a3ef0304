' Loads an audio file into a DirectShow playback graph for play, pause and short scrub previews,
' and draws a waveform bitmap of it. The constructor builds the playback graph and reads the
' file's duration in seconds. It then takes waveform bytes from a .wfm file beside the audio or,
' when none exists, runs a second, clockless graph that decodes the file to PCM through a sample
' grabber and blocks until it finishes. Positions passed in are shifted by offset before seeking,
' and getWaveform also subtracts inPoint. When either graph fails, isInvalid is set instead of an
' exception being thrown.
Imports DirectShowLib
Imports System.Windows.Forms
Imports System.Runtime.InteropServices
Public Class audio_old
    Private path As String
    Private graph As IFilterGraph2
    Private mc As IMediaControl
    Private mediaEvent As IMediaEvent
    Private src As IBaseFilter
    Private output As IBaseFilter
    Private seek As IMediaSeeking
    ''' <summary>
    ''' Whole-file duration in seconds, taken from the graph's 100-nanosecond duration; it is also
    ''' the scale that maps waveform bytes to time.
    ''' </summary>
    Private maxLength As Double
    ''' <summary>
    ''' Zero or negative, because setOffset rejects positive values. A position t maps to file time
    ''' t - offset, so an offset of -2 makes t = 10 seek to 12 s.
    ''' </summary>
    Private offset As Double
    Private inPoint As Double
    Private outPoint As Double
    Public isInvalid As Boolean
    ''' <summary>
    ''' Each scrub started by setPosition plays until this 150 ms timer ticks and stops the graph.
    ''' </summary>
    Private WithEvents timeCall As New Timer
    Private sampleGrabCB As New SampleGrabberCB
    Private waveform As Bitmap
    Private waveformBytes As Byte()
    ''' <summary>
    ''' The arguments of the last getWaveform draw, used together with the bitmap size as its cache
    ''' key.
    ''' </summary>
    Private lastWaveStart As Double
    Private lastWaveEnd As Double
    Private lastInPoint As Double
    Public Sub New(ByVal strPath As String, Optional ByVal startTime As Double = 0)
        setPath(strPath)
        buildGraph()
        Dim duration As Long
        ' A negative HRESULT from GetDuration marks the file unusable, and the rest of the setup,
        ' including the waveform, is skipped.
        If seek.GetDuration(duration) < 0 Then
            MsgBox("Invalid audio file", MsgBoxStyle.Critical)
            isInvalid = True
            Return
        End If
        ' Duration arrives in 100-nanosecond units; for example, 1,800,000,000 becomes 180 s.
        maxLength = duration / 10000000
        outPoint = maxLength
        inPoint = startTime
        timeCall.Interval = 150
        Dim split As String() = strPath.Split(".")
        Dim wfmPath As String = System.IO.Path.ChangeExtension(strPath, "wfm")
        ' A cached waveform beside the audio (song.mp3 gives song.wfm) avoids decoding the whole
        ' file again.
        If My.Computer.FileSystem.FileExists(wfmPath) Then
            waveformBytes = My.Computer.FileSystem.ReadAllBytes(wfmPath)
        Else
            GenerateWaveform()
        End If

    End Sub
    ''' <summary>
    ''' Decodes the file through file source, PCM compressor, sample grabber and null renderer, so
    ''' the callback receives every buffer. It then reads the resulting .wfm file back into
    ''' waveformBytes. The call blocks until the graph signals completion or an abort.
    ''' </summary>
    Private Sub GenerateWaveform()
        Dim hr As Integer
        Dim startPosition As Long
        Dim pGraph As IFilterGraph3 = Nothing
        Dim pControl As IMediaControl
        Dim pSampGrabber As ISampleGrabber
        Dim pNulRend As IBaseFilter = Nothing
        Dim pFileSource As IBaseFilter = Nothing
        Dim seeking As IMediaSeeking
        Dim pAVI As IBaseFilter = Nothing
        Dim pEvent As IMediaEvent
        Dim aviOuts() As IPin
        Dim fileOuts() As IPin
        Dim sgInPin() As IPin
        Dim sgOutPin() As IPin
        Dim nrInPin() As IPin
        Dim state As FilterState
        Dim devices() As DsDevice
        Dim WaveformDevice As DsDevice
        Dim evCode As EventCode
        Dim pAmpAc As IBaseFilter = Nothing

        ' Make a new filter graph
        pGraph = CType(New FilterGraph, IFilterGraph3)

        ' Get the Media Control
        pControl = CType(pGraph, IMediaControl)

        pAVI = CType(New SampleGrabber, IBaseFilter)
        pSampGrabber = CType(pAVI, ISampleGrabber)

        pNulRend = CType(New NullRenderer, IBaseFilter)
        seeking = CType(pGraph, IMediaSeeking)
        pEvent = CType(pGraph, IMediaEvent)
        ' Mode 1 makes the grabber pass each buffer to the callback's buffer method; the callback
        ' is given the audio path before the graph runs.
        pSampGrabber.SetCallback(sampleGrabCB, 1)
        sampleGrabCB.setFileName(path)



        ' Add the file-reading filter to the graph
        hr = pGraph.AddSourceFilter(path, "File Source", pFileSource)

        ' Add the Sample Grabber to the graph
        pGraph.AddFilter(pAVI, "Sample Grabber")

        ' Add the Null Renderer to the graph
        pGraph.AddFilter(pNulRend, "Null Renderer")

        ' If no compressor is named PCM, the loop below finishes with x equal to devices.Length,
        ' which is the test that follows.
        devices = DsDevice.GetDevicesOfCat(FilterCategory.AudioCompressorCategory)
        Dim x As Integer
        For x = 0 To devices.Length - 1
            If devices(x).Name = "PCM" Then
                Exit For
            End If
        Next

        If x = devices.Length Then
            isInvalid = True
            ' pAmpAc has not been created at this point, so it is left out of the release list.
            releaseGraph(pControl, pFileSource, pAVI, pNulRend, pGraph)
            Return
        End If
        WaveformDevice = devices(x)

        ' Instantiates the PCM compressor from its device moniker and adds it to the graph.
        hr = pGraph.AddSourceFilterForMoniker(WaveformDevice.Mon, Nothing, WaveformDevice.Name, pAmpAc)

        ' Connect the File Source to the PCM filter
        fileOuts = GetPin(pFileSource, PinDirection.Output)
        sgInPin = GetPin(pAmpAc, PinDirection.Input)
        hr = pGraph.Connect(fileOuts(0), sgInPin(0))

        fileOuts = GetPin(pAmpAc, PinDirection.Output)
        sgInPin = GetPin(pAVI, PinDirection.Input)
        hr = pGraph.Connect(fileOuts(0), sgInPin(0))

        ' Connect the Sample Grabber to the Null Renderer
        sgOutPin = GetPin(pAVI, PinDirection.Output)
        nrInPin = GetPin(pNulRend, PinDirection.Input)
        hr = pGraph.Connect(sgOutPin(0), nrInPin(0))



        Dim duration As Long
        seeking.GetDuration(duration)
        ' The positions span the whole file: startPosition is never assigned, so it is zero.
        hr = seeking.SetPositions(startPosition, AMSeekingSeekingFlags.AbsolutePositioning, duration, AMSeekingSeekingFlags.AbsolutePositioning)

        ' Removing the reference clock from every filter and from the graph lets samples flow
        ' without real-time pacing, so decoding takes far less time than the file's duration.
        hr = pFileSource.SetSyncSource(Nothing)
        hr = pAmpAc.SetSyncSource(Nothing)
        hr = pAVI.SetSyncSource(Nothing)
        hr = pNulRend.SetSyncSource(Nothing)
        hr = pGraph.SetSyncSourceEx(Nothing, Nothing, Nothing)

        pSampGrabber = CType(pAVI, ISampleGrabber)

        hr = pControl.Run()
        ' FilterState 0 is Stopped. Polling with a 100 ms timeout waits until the graph has left
        ' that state or GetState fails.
        state = 0
        While state = 0 And hr >= 0
            hr = pControl.GetState(100, state)
        End While
        If hr < 0 Then
            isInvalid = True
            releaseGraph(pControl, pFileSource, pAmpAc, pAVI, pNulRend, pGraph)
            Return
        End If

        Dim z As Long = -1
        hr = pSampGrabber.SetBufferSamples(True)
        ' The loop ends on EventCode.Complete or when the graph aborts, so the constructor blocks
        ' until the whole file has been processed or decoding fails.
        While True
            System.Threading.Thread.Sleep(10)
            ' Each pass waits up to 10 ms for the graph to finish before checking the event code
            ' and the HRESULT.
            hr = pEvent.WaitForCompletion(10, evCode)
            If evCode = EventCode.Complete Then
                releaseGraph(pControl, pFileSource, pAmpAc, pAVI, pNulRend, pGraph)
                sampleGrabCB.Close()
                ' The callback is closed before this read, so the .wfm file for the path it was
                ' given is read only after the callback is done with it.
                waveformBytes = My.Computer.FileSystem.ReadAllBytes(System.IO.Path.ChangeExtension(path, "wfm"))
                Exit While
            ElseIf evCode = EventCode.ErrorAbort OrElse evCode = EventCode.UserAbort OrElse (hr < 0 AndAlso hr <> &H80004004) Then
                isInvalid = True
                releaseGraph(pControl, pFileSource, pAmpAc, pAVI, pNulRend, pGraph)
                Exit While
            End If
        End While
    End Sub
    ''' <summary>
    ''' The cache key is the start, stop and in point together with the bitmap width and height.
    ''' </summary>
    Public Function getWaveform(ByVal width As Integer, ByVal height As Integer, ByVal startPoint As Double, ByVal stopPoint As Double) As Bitmap
        ' A Bitmap cannot have zero width, so a non-positive width yields Nothing instead of a
        ' drawing.
        If width < 1 Then
            Return Nothing
        End If
        ' Returns the same Bitmap instance when nothing that affects the drawing has changed, so
        ' callers share it rather than own a copy.
        If waveform IsNot Nothing AndAlso waveform.Width = width AndAlso waveform.Height = height AndAlso lastWaveStart = startPoint AndAlso lastWaveEnd = stopPoint AndAlso lastInPoint = inPoint Then Return waveform
        lastWaveStart = startPoint
        lastWaveEnd = stopPoint
        lastInPoint = inPoint


        waveform = New Bitmap(width, height)
        Dim g As Graphics = Graphics.FromImage(waveform)
        Dim lastPoint As New Point(0, height / 2)
        Dim chunkLength As Integer
        Dim printChange As Double

        ' Ratio is bytes per second of audio. Example: 1001 bytes over 100 s gives ratio 10, so
        ' startPoint 20 with inPoint 5 and offset 0 starts at byte 150, and stopPoint 80 ends at
        ' byte 750.
        Dim ratio As Double = (waveformBytes.Length - 1) / maxLength
        Dim tempStart As Integer = (startPoint - inPoint - offset) * ratio
        Dim tempEnd As Integer = (stopPoint - inPoint - offset) * ratio

        ' tempEnd is clamped to the last byte; tempStart is not, so negative indices are skipped
        ' inside the loop.
        If tempEnd > waveformBytes.Count - 1 Then tempEnd = waveformBytes.Count - 1
        chunkLength = tempEnd - tempStart
        ' The step keeps the number of drawn points to about 10,000. A 600-byte range gives 0.06,
        ' which rounds to 0 and is raised to 1; a 50,000-byte range gives a step of 5.
        Dim z As Integer = chunkLength * 0.0001
        If z < 1 Then z = 1
        ' Horizontal pixels per drawn point; with width 300 and a 600-byte range at step 1, it is
        ' 0.5.
        printChange = width / ((tempEnd - tempStart) / z)
        Dim offsetSelect As Double

        Dim i As Integer
        For i = tempStart To tempEnd Step z
            ' x advances before each point is drawn, so the first point lands at printChange
            ' rather than 0, and drawing stops once x passes width.
            offsetSelect += printChange
            If offsetSelect > width Then Exit For
            Try
                If waveformBytes.Length > i And i > -1 Then
                    ' Bytes are centred on 127 and scaled by 0.1. With height 100, byte 200 gives
                    ' y 57, seven pixels below the middle (y grows downward), and byte 50 gives
                    ' 42.
                    Dim y As Integer = (waveformBytes(i) - 127) * 0.1 + (height / 2)
                    g.DrawLine(Pens.Black, lastPoint, New Point(offsetSelect, y))
                    lastPoint = New Point(offsetSelect, y)
                End If
            Catch ex As Exception
                log.logError(ex.Message, ex.StackTrace)
            End Try
        Next
        g.Dispose()
        Return waveform
    End Function
    ''' <summary>
    ''' Stops the graph first, then drops every COM reference held by each object in objs at once;
    ''' Nothing and non-COM entries are skipped.
    ''' </summary>
    Private Sub releaseGraph(ByVal control As IMediaControl, ByVal ParamArray objs() As Object)
        control.Stop()
        For Each o As Object In objs
            If o IsNot Nothing AndAlso Marshal.IsComObject(o) Then Marshal.FinalReleaseComObject(o)
        Next
    End Sub
    Public Sub setPath(ByVal strPath As String)
        path = strPath ' Sets the path of the source audio file
    End Sub
    Public Function getPath() As String
        Return path
    End Function
    Public Function getName() As String
        ' The name is the text after the last backslash; a path without a backslash is returned
        ' whole.
        Dim split As String() = path.Split("\")
        Return split(split.Length - 1)
    End Function
    Public Sub Play()
        mc.Run()
    End Sub
    Public Sub Pause()
        mc.Pause()
    End Sub
    ''' <summary>
    ''' Builds the playback graph by connecting the file's source filter to the renderer named
    ''' Default DirectSound Device. Any exception, including one raised when no renderer has that
    ''' name, is logged and sets isInvalid.
    ''' </summary>
    Private Sub buildGraph()
        Try
            graph = New FilterGraph()

            ' MediaControl
            mediaEvent = CType(graph, IMediaEvent)
            mc = CType(graph, IMediaControl)
            seek = CType(graph, IMediaSeeking)

            graph.AddSourceFilter(path, "Audio Source", src) ' Adds the file as a source for the audio.

            Dim speakers() As DsDevice
            Dim speaker As DsDevice
            speakers = DsDevice.GetDevicesOfCat(DirectShowLib.FilterCategory.AudioRendererCategory) ' Gets a list of what speakers are available
            speaker = Nothing
            Dim i As Integer
            For i = 0 To speakers.Length - 1
                If speakers(i).Name = "Default DirectSound Device" Then speaker = speakers(i) ' Gets speaker
            Next
            Dim hr As Integer = 0
            hr = graph.AddSourceFilterForMoniker(speaker.Mon, Nothing, speaker.Name, output) ' Adds the speaker as the output filter
            ' Connect lets the graph insert whatever decoder filters it needs between the source's
            ' first output pin and the renderer's first input pin.
            graph.Connect(GetPin(src, PinDirection.Output)(0), GetPin(output, PinDirection.Input)(0)) ' Connects the audio file to a speaker

        Catch ex As Exception
            log.logError(ex.Message, ex.StackTrace)
            isInvalid = True
        End Try
    End Sub
    ''' <summary>
    ''' Enumerates the filter's pins one at a time and returns those with the requested direction,
    ''' in enumeration order, in a five-slot array whose unused slots are Nothing. Returns Nothing
    ''' if the filter is Nothing or enumeration cannot start.
    ''' </summary>
    Private Function GetPin(ByVal pFilter As IBaseFilter, ByVal pDir As PinDirection) As IPin()
        Dim pEnum As IEnumPins = Nothing
        Dim pins(0) As IPin
        Dim ppins(4) As IPin
        Dim c As Integer = 0
        If pFilter Is Nothing Then
            Return Nothing
        End If
        If pFilter.EnumPins(pEnum) <> 0 Then
            Return Nothing
        End If

        Dim pinDirThis As PinDirection
        ' Next returns 0 while it still fetches a pin, so the loop ends when the pins run out or
        ' the call fails.
        While (pEnum.Next(1, pins, IntPtr.Zero) = 0)
            pins(0).QueryDirection(pinDirThis)
            If pinDirThis = pDir Then
                ppins(c) = pins(0)
                c += 1
            End If
        End While

        Return ppins
    End Function

    Public Sub stopPlayback()
    End Sub
    Public Function getState() As FilterState
        Dim f As FilterState
        ' GetState waits at most 10 ms for a pending state change, and the state reported at that
        ' point is returned.
        mc.GetState(10, f)
        Return f
    End Function


    ''' <summary>
    ''' Scrub preview: seeks to time - offset while keeping the current stop position, and if the
    ''' graph is not already running, plays until the timer stops it. Calls made while a preview is
    ''' playing are ignored.
    ''' </summary>
    Public Sub setPosition(ByVal time As Double)
        Dim timeRefrenceLength As Long = (time - offset) * 10000000
        If timeCall.Enabled = False Then
            Dim stopTime As Long
            seek.GetStopPosition(stopTime)
            seek.SetPositions(timeRefrenceLength, AMSeekingSeekingFlags.AbsolutePositioning, stopTime, AMSeekingSeekingFlags.AbsolutePositioning)
            Dim f As FilterState
            mc.GetState(50, f)
            If f <> FilterState.Running Then
                mc.Run()
                timeCall.Enabled = True
            End If
        End If

    End Sub
    Private Sub stopScrub() Handles timeCall.Tick
        mc.Stop()
        timeCall.Enabled = False
    End Sub

    ''' <summary>
    ''' Times past the file's duration are ignored. Only the stop position moves, because
    ''' NoPositioning leaves the current position as it is. Example: time 30 with offset -2 stops
    ''' playback at 32 s into the file.
    ''' </summary>
    Public Sub setOut(ByVal time As Double)
        If time <= maxLength Then
            Dim timeRefrenceLength As Long = (time - offset) * 10000000
            outPoint = time
            seek.SetPositions(0L, AMSeekingSeekingFlags.NoPositioning, timeRefrenceLength, AMSeekingSeekingFlags.AbsolutePositioning)
        End If
    End Sub
    Public Function getOut() As Double
        Return outPoint
    End Function


    Public Sub setOffset(ByVal time As Double)
        ' Only zero or negative offsets are accepted; positive values are dropped without notice.
        If time <= 0 Then offset = time
    End Sub
    Public Function getOffset() As Double
        Return offset
    End Function

    Public Sub setIn(ByVal time As Double)
        ' Negative in points are dropped. A new in point changes the cache key, so the next
        ' getWaveform call redraws.
        If time >= 0 Then inPoint = time
    End Sub
    Public Function getIn() As Double
        Return inPoint
    End Function
End Class
