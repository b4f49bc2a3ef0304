' Measures audio levels for AudioInput from buffers delivered by a DirectShow sample grabber.
' BufferCB runs on the streaming thread and writes the peaks through properties that lock a shared
' object, so the UI thread can read them while capture runs. SampleCB does nothing because the
' grabber is set to buffer mode.
Imports DirectShowLib

Public Class LiveSampleGrabberCB
    Implements ISampleGrabberCB

    Private syncObject As New Object()

    Public Property AudioPeak() As Integer
        Get
            SyncLock syncObject
                Return Peak
            End SyncLock
        End Get
        Set(ByVal value As Integer)
            SyncLock syncObject
                Peak = value
            End SyncLock
        End Set
    End Property
    Public Property AudioPeakL() As Integer
        Get
            SyncLock syncObject
                Return PeakL
            End SyncLock
        End Get
        Set(ByVal value As Integer)
            SyncLock syncObject
                PeakL = value
            End SyncLock
        End Set
    End Property
    Public Property AudioPeakR() As Integer
        Get
            SyncLock syncObject
                Return PeakR
            End SyncLock
        End Get
        Set(ByVal value As Integer)
            SyncLock syncObject
                PeakR = value
            End SyncLock
        End Set
    End Property
    Private Peak As Integer = 0
    Private PeakL As Integer = 0
    Private PeakR As Integer = 0

    Private SW As New Stopwatch
    Private last As Double

    ''' <summary>
    ''' Reads the buffer as interleaved 16-bit stereo frames of four bytes each, left then right.
    ''' After the loop, AudioPeakL and AudioPeakR hold the absolute values of the buffer's last
    ''' frame, and AudioPeak holds twice the largest absolute value of either channel, so 12000
    ''' gives 24000. Returning 0 lets the grabber continue.
    ''' </summary>
    Public Function BufferCB(ByVal SampleTime As Double, ByVal pBuffer As IntPtr, ByVal BufferLen As Integer) As Integer Implements ISampleGrabberCB.BufferCB
        Try
            Dim bytes As Int64 = BufferLen
            Dim max As Integer = 0

            If bytes > 0 Then
                Dim myData(bytes) As Byte
                'Copy the samples from unmanaged memory into a managed 8-bit array
                System.Runtime.InteropServices.Marshal.Copy(pBuffer, myData, 0, bytes)

                Dim R As Short
                Dim L As Short

                For ix As Int64 = 0 To bytes - 1 Step 4
                    L = BitConverter.ToInt16(myData, ix)
                    R = BitConverter.ToInt16(myData, ix + 2)

                    ' -32768 has no positive Int16 counterpart, and Math.Abs would throw
                    ' OverflowException on it, so it is clamped first.
                    If L = -32768 Then L = -32767
                    If R = -32768 Then R = -32767

                    If Math.Abs(L) > Math.Abs(R) Then
                        If Math.Abs(L) > max Then
                            max = Math.Abs(L)
                        End If
                    Else
                        If Math.Abs(R) > max Then
                            max = Math.Abs(R)
                        End If
                    End If

                    AudioPeakL = Math.Abs(L)
                    AudioPeakR = Math.Abs(R)

                    ' Written on every frame, so a reader during a scan sees the running maximum
                    ' so far.
                    AudioPeak = max * 2
                Next
            End If
        Catch ex As Exception
            Log.logError(ex.Message, ex.StackTrace)
        End Try

        Return 0
    End Function

    Public Function SampleCB(ByVal SampleTime As Double, ByVal pSample As IMediaSample) As Integer Implements ISampleGrabberCB.SampleCB
        Return 0
    End Function

    ''' <summary>
    ''' Same mapping as AudioProvider.Int16toByte: values are centred on 127, and 0 maps straight to
    ''' 127.
    ''' </summary>
    Public Function Int16toByte(ByVal num As Int16) As Byte
        Try
            If num <> 0 Then
                Return CType(num / &H10000 * 255 + 127, Byte)
            Else
                Return 127
            End If
        Catch ex As Exception
            Log.logError(ex.Message, ex.StackTrace)
        End Try
    End Function

End Class
