' Receives audio buffers from a DirectShow sample grabber and reduces them to a coarse waveform of
' one byte per sampled frame. Each byte is kept in a list and also written to a .wfm file beside
' the source. setFileName must open the output stream before buffers arrive, and Close ends the
' file.
Imports DirectShowLib
Imports System.Runtime.InteropServices
Imports System.IO

Public Class SampleGrabberCB
    Implements ISampleGrabberCB

    Dim fileName As String
    Dim waveform As List(Of Byte)
    Dim byteStream As FileStream
    Sub New()
        waveform = New List(Of Byte)
    End Sub

    Public Sub setFileName(strFile As String)
        fileName = strFile
        ' The output name is the full path with its extension replaced by ".wfm", so "show.mp3" becomes
        ' "show.wfm". This must be called before BufferCB, because writes need the open stream.
        byteStream = System.IO.File.OpenWrite(System.IO.Path.ChangeExtension(fileName, ".wfm"))
    End Sub

    Public Function BufferCB(SampleTime As Double, pBuffer As IntPtr, BufferLen As Integer) As Integer Implements DirectShowLib.ISampleGrabberCB.BufferCB
        Try
            ' Convert COM long to .NET long
            Dim Length As Int64 = BufferLen

            If Length > 0 Then
                Dim Samples As Byte() = New Byte(Length) {}
                Marshal.Copy(pBuffer, Samples, 0, Length)


                Dim stereoSample16_L, stereoSample16_R As Int16
                ' At each 200-byte step this reads the left and right 16-bit samples in the
                ' machine's byte order and keeps whichever has the larger magnitude.
                For i As Int64 = 0 To Length - 1 Step 200
                    stereoSample16_L = BitConverter.ToInt16(Samples, i)
                    stereoSample16_R = BitConverter.ToInt16(Samples, i + 2)
                    If Math.Abs(stereoSample16_L) > Math.Abs(stereoSample16_R) Then
                        waveform.Add(Me.Int16toByte(stereoSample16_L))
                        byteStream.WriteByte(Me.Int16toByte(stereoSample16_L))
                    Else
                        waveform.Add(Int16toByte(stereoSample16_R))
                        byteStream.WriteByte(Int16toByte(stereoSample16_R))
                    End If
                Next

            End If
        Catch ex As Exception
            ' Errors are logged and swallowed, and 0 is returned in every case.
            Log.logError(ex.Message, ex.StackTrace)
        End Try

        Return 0
    End Function


    Public Function SampleCB(SampleTime As Double, pSample As IMediaSample) As Integer Implements DirectShowLib.ISampleGrabberCB.SampleCB
        Return 0
    End Function

    Public Function Int16toByte(num As Int16) As Byte
        Try
            If num <> 0 Then
                ' Maps the signed range onto bytes around a midpoint of 127: 16384 gives 0.25 *
                ' 255 + 127 = 190.75, stored as 191, and the full range spans about 0 to 254.
                Return CByte(num / (2 ^ 16) * 255 + 127)
            Else
                Return 127
            End If
        Catch ex As Exception
            Log.logError(ex.Message, ex.StackTrace)
        End Try
        Return 0
    End Function

    Public Sub Close()
        byteStream.Close()
    End Sub

End Class
