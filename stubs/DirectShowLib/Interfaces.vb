' Stand-in for DirectShowLib's interfaces and types (DirectShowLib is not served here): only the
' members that the program calls, with the values of the Windows SDK. HRESULTs are returned as
' Integer, 0 for success and negative for failure.
Imports System.Runtime.InteropServices
Imports System.Runtime.InteropServices.ComTypes

Namespace DirectShowLib

    Public Enum FilterState
        Stopped = 0
        Paused = 1
        Running = 2
    End Enum

    Public Enum PinDirection
        Input = 0
        Output = 1
    End Enum

    Public Enum EventCode
        Complete = 1
        UserAbort = 2
        ErrorAbort = 3
    End Enum

    Public NotInheritable Class DsResults
        Public Const S_StateIntermediate As Integer = &H40237
    End Class

    <Flags()>
    Public Enum AMSeekingSeekingFlags
        NoPositioning = 0
        AbsolutePositioning = 1
    End Enum

    Public Interface IFilterGraph2
        Function AddFilter(filter As IBaseFilter, name As String) As Integer
        Function Connect(pinOut As IPin, pinIn As IPin) As Integer
        Function AddSourceFilter(fileName As String, filterName As String, ByRef filter As IBaseFilter) As Integer
        Function AddSourceFilterForMoniker(moniker As IMoniker, bindContext As IBindCtx, filterName As String, ByRef filter As IBaseFilter) As Integer
    End Interface

    Public Interface IFilterGraph3
        Inherits IFilterGraph2
        Function SetSyncSourceEx(clockForMostOfGraph As IReferenceClock, clockForFilter As IReferenceClock, filter As IBaseFilter) As Integer
    End Interface

    Public Interface IMediaControl
        Function Run() As Integer
        Function Pause() As Integer
        Function [Stop]() As Integer
        Function GetState(msTimeout As Integer, ByRef state As FilterState) As Integer
    End Interface

    Public Interface IMediaEvent
        Function WaitForCompletion(msTimeout As Integer, ByRef eventCode As EventCode) As Integer
    End Interface

    Public Interface IMediaSeeking
        Function GetDuration(ByRef duration As Long) As Integer
        Function GetStopPosition(ByRef stopPosition As Long) As Integer
        Function SetPositions(current As Long, currentFlags As AMSeekingSeekingFlags, stopPosition As Long, stopFlags As AMSeekingSeekingFlags) As Integer
    End Interface

    Public Interface IBaseFilter
        Function EnumPins(ByRef pins As IEnumPins) As Integer
        Function SetSyncSource(clock As IReferenceClock) As Integer
    End Interface

    Public Interface IEnumPins
        Function [Next](count As Integer, pins As IPin(), fetched As IntPtr) As Integer
    End Interface

    Public Interface IPin
        Function QueryDirection(ByRef direction As PinDirection) As Integer
    End Interface

    Public Interface IReferenceClock
    End Interface

    Public Interface ISampleGrabber
        Function SetCallback(callback As ISampleGrabberCB, whichMethodToCallback As Integer) As Integer
        Function SetBufferSamples(bufferThem As Boolean) As Integer
    End Interface

    Public Interface ISampleGrabberCB
        Function SampleCB(sampleTime As Double, sample As IMediaSample) As Integer
        Function BufferCB(sampleTime As Double, buffer As IntPtr, bufferLength As Integer) As Integer
    End Interface

    Public Interface IMediaSample
    End Interface

    Public Interface IAMStreamConfig
        Function GetFormat(ByRef mediaType As AMMediaType) As Integer
    End Interface

    Public Interface IAMBufferNegotiation
        Function SuggestAllocatorProperties(properties As AllocatorProperties) As Integer
    End Interface

    Public Class AMMediaType
        Public formatType As Guid
        Public formatPtr As IntPtr
    End Class

    Public NotInheritable Class FormatType
        Public Shared ReadOnly WaveEx As New Guid("05589f81-c356-11ce-bf01-00aa0055595a")
    End Class

    ''' <summary>
    ''' The start of WAVEFORMATEX, up to the member that the program reads.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, Pack:=2)>
    Public Class WaveFormatEx
        Public wFormatTag As Short
        Public nChannels As Short
        Public nSamplesPerSec As Integer
        Public nAvgBytesPerSec As Integer
    End Class

    Public Class AllocatorProperties
        Public cBuffers As Integer
        Public cbBuffer As Integer
        Public cbAlign As Integer
        Public cbPrefix As Integer
    End Class

    Public NotInheritable Class DsUtils

        ''' <summary>
        ''' Frees the format block of a media type.
        ''' </summary>
        Public Shared Sub FreeAMMediaType(mediaType As AMMediaType)
            If mediaType.formatPtr <> IntPtr.Zero Then
                Marshal.FreeCoTaskMem(mediaType.formatPtr)
                mediaType.formatPtr = IntPtr.Zero
            End If
        End Sub

    End Class

End Namespace
