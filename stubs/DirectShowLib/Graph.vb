' Stand-in for DirectShowLib's filter graph and the sample grabber and null renderer filters
' (DirectShowLib is not served here, and there is no DirectShow): a graph that keeps its run
' state but can hold no filter, and filters with no pins. What needs DirectShow answers E_NOTIMPL.
Imports System.Runtime.InteropServices.ComTypes

Namespace DirectShowLib

    Friend Module HResult
        Public Const S_OK As Integer = 0
        Public Const E_NOTIMPL As Integer = &H80004001
    End Module

    Public Class FilterGraph
        Implements IFilterGraph3, IMediaControl, IMediaEvent, IMediaSeeking

        Private state As FilterState = FilterState.Stopped

        Public Function Run() As Integer Implements IMediaControl.Run
            state = FilterState.Running
            Return S_OK
        End Function

        Public Function Pause() As Integer Implements IMediaControl.Pause
            state = FilterState.Paused
            Return S_OK
        End Function

        Public Function [Stop]() As Integer Implements IMediaControl.Stop
            state = FilterState.Stopped
            Return S_OK
        End Function

        Public Function GetState(msTimeout As Integer, ByRef state As FilterState) As Integer Implements IMediaControl.GetState
            state = Me.state
            Return S_OK
        End Function

        Public Function AddFilter(filter As IBaseFilter, name As String) As Integer Implements IFilterGraph2.AddFilter
            Return E_NOTIMPL
        End Function

        Public Function Connect(pinOut As IPin, pinIn As IPin) As Integer Implements IFilterGraph2.Connect
            Return E_NOTIMPL
        End Function

        Public Function AddSourceFilter(fileName As String, filterName As String, ByRef filter As IBaseFilter) As Integer Implements IFilterGraph2.AddSourceFilter
            filter = Nothing
            Return E_NOTIMPL
        End Function

        Public Function AddSourceFilterForMoniker(moniker As IMoniker, bindContext As IBindCtx, filterName As String, ByRef filter As IBaseFilter) As Integer Implements IFilterGraph2.AddSourceFilterForMoniker
            filter = Nothing
            Return E_NOTIMPL
        End Function

        Public Function SetSyncSourceEx(clockForMostOfGraph As IReferenceClock, clockForFilter As IReferenceClock, filter As IBaseFilter) As Integer Implements IFilterGraph3.SetSyncSourceEx
            Return E_NOTIMPL
        End Function

        Public Function WaitForCompletion(msTimeout As Integer, ByRef eventCode As EventCode) As Integer Implements IMediaEvent.WaitForCompletion
            eventCode = Nothing
            Return E_NOTIMPL
        End Function

        Public Function GetDuration(ByRef duration As Long) As Integer Implements IMediaSeeking.GetDuration
            Return E_NOTIMPL
        End Function

        Public Function GetStopPosition(ByRef stopPosition As Long) As Integer Implements IMediaSeeking.GetStopPosition
            Return E_NOTIMPL
        End Function

        Public Function SetPositions(current As Long, currentFlags As AMSeekingSeekingFlags, stopPosition As Long, stopFlags As AMSeekingSeekingFlags) As Integer Implements IMediaSeeking.SetPositions
            Return E_NOTIMPL
        End Function

    End Class

    ''' <summary>
    ''' No samples ever pass through it here, so its callback is never called.
    ''' </summary>
    Public Class SampleGrabber
        Implements IBaseFilter, ISampleGrabber

        Public Function SetCallback(callback As ISampleGrabberCB, whichMethodToCallback As Integer) As Integer Implements ISampleGrabber.SetCallback
            Return S_OK
        End Function

        Public Function SetBufferSamples(bufferThem As Boolean) As Integer Implements ISampleGrabber.SetBufferSamples
            Return S_OK
        End Function

        Public Function EnumPins(ByRef pins As IEnumPins) As Integer Implements IBaseFilter.EnumPins
            pins = Nothing
            Return E_NOTIMPL
        End Function

        Public Function SetSyncSource(clock As IReferenceClock) As Integer Implements IBaseFilter.SetSyncSource
            Return E_NOTIMPL
        End Function

    End Class

    Public Class NullRenderer
        Implements IBaseFilter

        Public Function EnumPins(ByRef pins As IEnumPins) As Integer Implements IBaseFilter.EnumPins
            pins = Nothing
            Return E_NOTIMPL
        End Function

        Public Function SetSyncSource(clock As IReferenceClock) As Integer Implements IBaseFilter.SetSyncSource
            Return E_NOTIMPL
        End Function

    End Class

End Namespace
