' Base class for a timeline audio track that stores its in point, offset and length in a fixed 120
' BPM time base, and converts to and from the show's current BPM in each public getter and setter.
' Subclasses load the file, set the time values, play, pause and seek. This class handles
' scrubbing: setPosition starts a short play burst that the 150 ms timer cuts off. It also draws a
' cached waveform bitmap from a byte array, which is either read from a sidecar .wfm file or
' generated by the subclass.
Imports CSCore.CoreAudioAPI
Public MustInherit Class AudioProvider
    Private path As String
    Protected maxLength As Double
    Protected offset As Double
    Protected inPoint As Double
    Protected length As Double
    Public isInvalid As Boolean
    Private waveform As Bitmap
    Protected waveformBytes As Byte()
    Private lastWaveStart As Double
    Private lastWaveEnd As Double
    Private lastInPoint As Double

    Protected model As ShowData
    Private bpm As Double

    Protected MustOverride Function InitializeAudioFile(ByVal path As String) As Boolean
    Protected MustOverride Sub SetTimeValues(ByVal path As String, Optional ByVal startTime As Double = 0)
    Protected MustOverride Sub GenerateWaveform(ByVal path As String)

    Public MustOverride Sub Play()
    Public MustOverride Sub Pause()
    Public MustOverride Function getPosition() As Double
    Protected MustOverride Sub updatePosition(ByVal time As Double)
    Public MustOverride Sub Dispose()
    Public MustOverride Function isPlaying() As Boolean

    Public Property filePath() As String
        Get
            Return path
        End Get
        Set(ByVal value As String)
            path = value
        End Set
    End Property

    WithEvents scrubTimer As New Timer

    ''' <summary>
    ''' The overridable members run from the base constructor, before the subclass constructor body,
    ''' so overrides must not depend on fields that the subclass sets in its own constructor.
    ''' </summary>
    Public Sub New(ByVal path As String, ByVal model As ShowData, Optional ByVal startTime As Double = 0)
        filePath = path
        Me.model = model
        If InitializeAudioFile(path) Then
            SetTimeValues(path, startTime)
            scrubTimer.Interval = 150
            Dim arrSplit As String() = path.Split(".")
            ' Only the extension text at the end of the path is substituted.
            Dim waveformPath As String = path.Substring(0, path.Length - arrSplit(arrSplit.Count - 1).Length) & "wfm"

            If My.Computer.FileSystem.FileExists(waveformPath) Then
                waveformBytes = My.Computer.FileSystem.ReadAllBytes(waveformPath)
            Else
                GenerateWaveform(path)
            End If
        Else
            ' An unreadable file still gets time values so the track can sit on the timeline, but
            ' isInvalid makes getWaveform paint it solid dark red.
            MsgBox("Invalid audio file", MsgBoxStyle.Critical)
            isInvalid = True
            SetTimeValues(path, startTime)
        End If
    End Sub

    ''' <summary>
    ''' Draws the part of waveformBytes between startPoint and stopPoint, given in show-BPM time, as
    ''' a line centred vertically. The cached bitmap is returned when nothing in the key has
    ''' changed; otherwise the old bitmap is disposed before it is replaced, so callers must not
    ''' keep using a bitmap returned earlier.
    ''' </summary>
    Public Function getWaveform(ByVal width As Integer, ByVal height As Integer, ByVal startPoint As Double, ByVal stopPoint As Double) As Bitmap
        ' The cached bitmap is keyed on range, in point, BPM, width and height.
        If waveform IsNot Nothing AndAlso (lastWaveStart = startPoint And lastWaveEnd = stopPoint And lastInPoint = inPoint And bpm = model.cues.BPM And waveform.Width = width And waveform.Height = height) Then
            Return waveform
        Else
            bpm = model.cues.BPM
            lastWaveStart = startPoint
            lastWaveEnd = stopPoint
            lastInPoint = inPoint

            ' A zero or negative width returns Nothing and keeps the previous bitmap.
            If width < 1 Then
                Return Nothing
            End If

            If waveform IsNot Nothing Then waveform.Dispose()
            waveform = New Bitmap(width, height)
            Using wfm As Graphics = Graphics.FromImage(waveform)

            'Logistics
            If isInvalid Then
                wfm.Clear(Color.DarkRed)
                Return waveform
            End If

            Dim cx As Double = inPoint

            ' Converts the range to the 120 BPM base; at 240 BPM a start of 10 becomes 5.
            startPoint /= model.cues.BPM / 120
            stopPoint /= model.cues.BPM / 120

            Dim lastPoint As New Point(0, height / 2)
            ' per maps base time to array indices. For example, 1001 bytes over a maxLength of 100
            ' gives 10 indices per unit, so a start of 12 with inPoint 2 and offset 0 begins at
            ' index 100.
            Dim per As Double = (waveformBytes.Length - 1) / maxLength 'Percent of length per position
            Dim start As Integer = (startPoint - cx - offset) * per
            Dim stp As Integer = (stopPoint - cx - offset) * per

            If stp > (waveformBytes.Count - 1) Then
                stp = waveformBytes.Count - 1
            End If

            ' Limits drawing to about 10000 points: a span of 50000 indices steps by 5, and spans
            ' up to 14999 step by 1.
            Dim advance As Integer = (stp - start) * 0.0001

            If advance < 1 Then
                advance = 1
            End If

            ' Pixels per drawn point; 500 pixels over 50000/5 = 10000 points gives 0.05.
            Dim perPixel As Double = width / ((stp - start) / advance)
            Dim cPixel As Double

            For i As Integer = start To stp Step advance 'Determine the point in the array at which to start/stop drawing
                cPixel += perPixel

                If cPixel > width Then
                    Exit For
                End If
                Try
                    ' Indices outside the array are skipped while cPixel still advances, so a
                    ' range that starts before the audio is drawn as a straight line from the left
                    ' midpoint to the first real sample.
                    If waveformBytes.Length > i And -1 < i Then
                        ' Byte 127 maps to the midline at 0.1 pixel per step, so 227 lands 10
                        ' pixels below it.
                        Dim y As Integer = (waveformBytes(i) - 127) * 0.1 + height / 2
                        wfm.DrawLine(Pens.Black, lastPoint, New Point(cPixel, y))
                        lastPoint = New Point(cPixel, y)
                    End If
                Catch ex As Exception
                    Log.logError(ex.Message, ex.StackTrace)
                End Try
            Next
            End Using

            Return waveform
        End If
    End Function

    Public Function getName() As String
        Return System.IO.Path.GetFileName(path)
    End Function

    ''' <summary>
    ''' Scrub seek. Inside the track it moves the subclass position to time minus offset and, if
    ''' stopped, plays until the next 150 ms tick pauses it; force starts a burst even while the
    ''' timer is still enabled. Outside 0 to length, a stopped track is paused and the timer is
    ''' turned off.
    ''' </summary>
    Public Sub setPosition(ByVal time As Double, Optional ByVal force As Boolean = False)
        time = time / (model.cues.BPM / 120) 'Convert from one BPM to 120

        If time <= 0 Or time > length Then
            If Not isPlaying() Then
                Pause()
                scrubTimer.Enabled = False
            End If
        Else
            updatePosition(time - offset)

            If (Not scrubTimer.Enabled Or force) AndAlso Not isPlaying() Then
                Play()
                scrubTimer.Enabled = True
            End If

        End If
    End Sub

    Public Sub setLength(ByVal time As Double)
        time = time / (model.cues.BPM / 120) 'Convert from one BPM to 120

        ' Lengths beyond the file's maxLength are ignored; the stored value stays in the 120 BPM
        ' base.
        If time <= maxLength Then
            Dim timeSpan As Long = CType((time - offset) * 1E+07, Long)
            length = time
        End If
    End Sub

    ''' <summary>
    ''' Example: at 90 BPM a stored length of 8 reads back as 6, and setLength(6) stores 8.
    ''' </summary>
    Public Function getLength() As Double
        Return model.cues.BPM / 120 * length
    End Function

    Public Sub setOffset(ByVal time As Double)
        time = time / (model.cues.BPM / 120) 'Convert from one BPM to 120

        ' Only zero or negative offsets are kept; positive values are ignored.
        If time <= 0 Then
            offset = time
        End If
    End Sub

    Public Function getOffset() As Double
        Return model.cues.BPM / 120 * offset
    End Function

    Public Sub setIn(ByVal time As Double)
        time = time / (model.cues.BPM / 120) 'Convert from one BPM to 120

        ' Negative in points are ignored, but the playing check below still runs.
        If time >= 0 Then
            inPoint = time
        End If

        If isPlaying() Then
            ' While the track is playing, a new in point before the current global time causes a
            ' reseek that keeps the audio aligned to TimeHandler.time; an in point after it pauses
            ' the track.
            If time < TimeHandler.time Then
                updatePosition(TimeHandler.time - (inPoint + offset))
            Else
                Pause()
            End If
        End If
    End Sub

    Public Function getIn() As Double
        Return model.cues.BPM / 120 * inPoint
    End Function

    ''' <summary>
    ''' Maps a signed 16-bit sample onto 0 to 255 around 127: 16384 gives 16384/65536*255+127 =
    ''' 190.75, which rounds to 191.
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
            Return 127
        End Try
    End Function

    ''' <summary>
    ''' Ends a scrub burst; only setPosition enables the timer.
    ''' </summary>
    Private Sub scrubTimer_Tick(sender As Object, e As System.EventArgs) Handles scrubTimer.Tick
        Try
            Pause()
            scrubTimer.Enabled = False
        Catch

        End Try
    End Sub

    Public lockTrack As Boolean = False

End Class
