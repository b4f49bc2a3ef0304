' Captures a live audio input device through a DirectShow graph of source, sample grabber and null
' renderer, and exposes the peak levels that the grabber callback measures. CaptureAudio builds
' and runs the graph, Dispose stops and releases it, and reinitialize calls them in that order, so
' an old graph is torn down before a new one is built. The single LiveSampleGrabberCB instance
' lives as long as this object, so the level properties read from the same object across rebuilds.
' The null renderer only ends the chain; no audio is played.
Imports DirectShowLib
Public Class AudioInput

    ''' <summary>
    ''' Created once per AudioInput and handed to each new graph; its peaks are written on the
    ''' DirectShow streaming thread and read here through its locked properties.
    ''' </summary>
    Private sampleGrabCB As New LiveSampleGrabberCB

#Region " Interfaces "

    Private pGraph As IFilterGraph2 = Nothing
    Private audioSource As IBaseFilter = Nothing
    Private sampleGrab As IBaseFilter = Nothing
    Private iSampleGrab As ISampleGrabber
    Private nullRender As IBaseFilter
    Private mediaEvent As IMediaEvent
    Private mc As IMediaControl
    Private hr As Integer

#End Region

    ''' <summary>
    ''' Pin arrays reused while connecting; GetPin fills up to five pins of one direction, and only
    ''' index 0 is connected.
    ''' </summary>
    Private Pin1() As IPin
    Private Pin2() As IPin

    Private m_rot As DsROTEntry

    Public ReadOnly Property audioLevel() As Integer
        Get
            Return sampleGrabCB.AudioPeak
        End Get
    End Property

    Public ReadOnly Property audioLevelLeft() As Integer
        Get
            Return sampleGrabCB.AudioPeakL
        End Get
    End Property

    Public ReadOnly Property audioLevelRight() As Integer
        Get
            Return sampleGrabCB.AudioPeakR
        End Get
    End Property

    ''' <summary>
    ''' With enabled False nothing is built, so the level properties return the grabber's initial
    ''' zeros.
    ''' </summary>
    Public Sub New(ByVal source As String, ByVal enabled As Boolean)
        If enabled Then
            CaptureAudio(source)
        End If
    End Sub

    ''' <summary>
    ''' Dispose runs in both branches, so any existing graph is stopped and released before a new
    ''' one is built.
    ''' </summary>
    Public Sub reinitialize(ByVal source As String, ByVal enabled As Boolean)
        If enabled Then
            Dispose()
            CaptureAudio(source)
        Else
            Dispose()
        End If
    End Sub

    Private syncObject As New Object()

    ''' <summary>
    ''' Only the four filter and graph objects are released as COM objects; the other interface
    ''' fields refer to those same objects and are just cleared. Calling it again once everything is
    ''' Nothing only resets the peak.
    ''' </summary>
    Public Sub Dispose()
        If Not IsNothing(mc) Then
            mc.Stop()
        End If
        For Each o As Object In {audioSource, sampleGrab, nullRender, pGraph}
            If o IsNot Nothing AndAlso System.Runtime.InteropServices.Marshal.IsComObject(o) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(o)
        Next
        audioSource = Nothing
        sampleGrab = Nothing
        nullRender = Nothing
        iSampleGrab = Nothing
        mediaEvent = Nothing
        pGraph = Nothing
        mc = Nothing
        sampleGrabCB.AudioPeak = 0
    End Sub

    ''' <summary>
    ''' Lists capture device names in enumeration order; CaptureAudio matches its source argument
    ''' against these same names.
    ''' </summary>
    Public Shared Function GetAudioPorts() As List(Of String)
        Dim list As New List(Of String)
        Dim devices As DsDevice() = DsDevice.GetDevicesOfCat(FilterCategory.AudioInputDevice)
        For i As Integer = 0 To devices.Length - 1
            list.Add(devices(i).Name)
        Next
        Return list
    End Function

    Public Sub CaptureAudio(ByVal source As String)
        Try
            'Create the Filter Graph Manager...
            pGraph = CType(New FilterGraph(), IFilterGraph2)
            mc = CType(pGraph, IMediaControl)
            sampleGrab = DirectCast(New SampleGrabber(), IBaseFilter)
            iSampleGrab = CType(sampleGrab, ISampleGrabber)
            nullRender = CType(New NullRenderer(), IBaseFilter)
            mediaEvent = CType(pGraph, IMediaEvent)

            ' Mode 1 makes DirectShow call BufferCB with a pointer to the raw buffer, not SampleCB
            ' with the media sample.
            iSampleGrab.SetCallback(sampleGrabCB, 1)

            Dim picked As Boolean = False
            Dim deviceNo As Integer

            Dim devices As DsDevice() = DsDevice.GetDevicesOfCat(FilterCategory.AudioInputDevice)
            ' Exact name match; if several devices share a name, the first one wins.
            For deviceNo = 0 To devices.Length - 1
                If devices(deviceNo).Name = source Then
                    picked = True
                    Exit For
                End If
            Next
            ' An unknown name leaves the graph objects created but with no source and not running;
            ' Dispose still releases them.
            If picked = False Then
                Return
            End If
            Dim device As DsDevice = devices(deviceNo)

            pGraph.AddSourceFilterForMoniker(device.Mon, Nothing, device.Name, audioSource)
            pGraph.AddFilter(sampleGrab, "Sample Grabber")
            pGraph.AddFilter(nullRender, "Null Renderer")
            Pin1 = GetPin(audioSource, PinDirection.Output)
            ' The buffer hint has to be given before the output pin connects, because the
            ' allocator is negotiated during Connect. A 33 ms buffer keeps each callback small, so
            ' the levels update often.
            SetAudioLatency(Pin1(0), 33)
            Pin2 = GetPin(sampleGrab, PinDirection.Input)
            ' The source output feeds the grabber input, and the grabber output then feeds the
            ' null renderer, so every buffer passes through BufferCB.
            hr = pGraph.Connect(Pin1(0), Pin2(0))
            Pin1 = GetPin(sampleGrab, PinDirection.Output)
            Pin2 = GetPin(nullRender, PinDirection.Input)
            hr = pGraph.Connect(Pin1(0), Pin2(0))

            iSampleGrab = DirectCast(sampleGrab, ISampleGrabber)
            'Call the start method and run the graph...
            mc.Run()
            'check for the state of the graph as it could be busy like the case of the external camera when it is shut down and switched on again...
            Dim fs As FilterState = Nothing
            ' A FilterState of Nothing is Stopped. The loop waits up to 100 ms per call while the
            ' state reads Stopped and GetState reports a transition in progress, and it ends once
            ' the state changes or the transition completes.
            While fs = Nothing
                If mc.GetState(100, fs) <> DsResults.S_StateIntermediate Then Exit While
            End While

            ' The callback already receives each buffer, so the grabber does not need to keep its
            ' own copy.
            hr = iSampleGrab.SetBufferSamples(False)
        Catch ex As Exception
            ' Any failure while building tears down whatever was created, which leaves the
            ' instance as if it were disabled.
            Log.logError(ex.Message, ex.StackTrace)
            Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Turns a duration into a byte size using the pin's current wave format and suggests it to the
    ''' pin's allocator. Example: 44100 Hz stereo 16-bit gives 176400 bytes per second, so 33 ms
    ''' yields 176400*33\1000 = 5821 bytes. It returns the suggestion's HRESULT, or -1 for a null
    ''' pin, a non-positive duration, a failed GetFormat or a non-wave format, or the HRESULT of a
    ''' caught exception.
    ''' </summary>
    Protected Function SetAudioLatency(ByVal AudioCapturePin As IPin, ByVal BufferSizeMilliSeconds As Integer) As Integer
        Dim hr As Integer = 0
        Dim AMMT As New AMMediaType

        Try
            If AudioCapturePin IsNot Nothing AndAlso BufferSizeMilliSeconds > 0 Then
                'Wave format specific.
                Dim AudioStreamConfig As IAMStreamConfig = DirectCast(AudioCapturePin, IAMStreamConfig)
                Dim AudioPinBufferNegotiator As IAMBufferNegotiation = DirectCast(AudioCapturePin, IAMBufferNegotiation)

                hr = AudioStreamConfig.GetFormat(AMMT)
                If hr = 0 Then
                    If AMMT.formatType = FormatType.WaveEx Then
                        Dim WaveFormat As Object = New WaveFormatEx
                        System.Runtime.InteropServices.Marshal.PtrToStructure(AMMT.formatPtr, WaveFormat)
                        Dim audioProperties As New AllocatorProperties
                        ' Negative count, alignment and prefix leave those properties to the pin,
                        ' so only the buffer size is suggested.
                        audioProperties.cBuffers = -1
                        audioProperties.cbBuffer = (CType(WaveFormat, WaveFormatEx).nAvgBytesPerSec * BufferSizeMilliSeconds) \ 1000
                        audioProperties.cbAlign = -1
                        audioProperties.cbPrefix = -1

                        hr = AudioPinBufferNegotiator.SuggestAllocatorProperties(audioProperties)
                    Else
                        hr = -1
                    End If
                Else
                    hr = -1
                End If
            Else
                hr = -1
            End If
        Catch ex As Exception
            Log.logError(ex.Message, ex.StackTrace)
            hr = System.Runtime.InteropServices.Marshal.GetHRForException(ex)
        Finally
            ' GetFormat allocates the format block, so it is freed on every path, failures
            ' included.
            DsUtils.FreeAMMediaType(AMMT)
        End Try
        Return hr
    End Function

    ''' <summary>
    ''' Walks the filter's pins one at a time and collects those of the requested direction, in
    ''' order, into a five-slot array; unused slots stay Nothing. Returns Nothing for a null filter
    ''' or a failed enumeration.
    ''' </summary>
    Private Function GetPin(ByVal pFilter As IBaseFilter, ByVal pDir As PinDirection) As IPin()
        Dim pEnum As IEnumPins = Nothing
        Dim pPins(0) As IPin
        Dim pPinRturn(4) As IPin
        Dim pDirection As PinDirection
        Dim hr As Integer = 0
        Dim nPinNo As Integer = 0
        If pFilter Is Nothing Then
            Return Nothing
        End If
        hr = pFilter.EnumPins(pEnum)
        If Not hr = 0 Then
            Return Nothing
        End If
        While pEnum.Next(1, pPins, IntPtr.Zero) = 0
            pPins(0).QueryDirection(pDirection)
            If pDir = pDirection Then
                pPinRturn(nPinNo) = pPins(0)
                nPinNo += 1
            End If
        End While
        Return pPinRturn
    End Function

End Class
