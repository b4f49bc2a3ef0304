Imports System.Security.Cryptography

Public Module common

    Public versionNum# = 0.4

    ''' <summary>
    ''' Takes the high byte of a 16-bit value, capped at 255. For example, 1000 gives 3 and 70000
    ''' gives 255.
    ''' </summary>
    Public Function toInt8(ByVal num%) As Integer
        Dim t% = Math.Floor(num / 256)
        If t > 255 Then t = 255
        Return t
    End Function

    Public Function App_Data() As String
        ' The path ends with a backslash, so a file name can be appended directly.
        Return Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) + "\BrasaVan\Valnevo\"
    End Function
    Public Function App_Path() As String
        Return AppDomain.CurrentDomain.BaseDirectory
    End Function

    ''' <summary>
    ''' Checks the name part against invalid file-name characters and the directory part against
    ''' invalid path characters.
    ''' </summary>
    Public Function FilenameIsOK(ByVal fileNameAndPath As String) As Boolean
        Dim fileName As String = System.IO.Path.GetFileName(fileNameAndPath)
        Dim path As String = System.IO.Path.GetDirectoryName(fileNameAndPath)

        For Each character As Char In System.IO.Path.GetInvalidFileNameChars()
            If fileName.Contains(character) Then
                Return False
            End If
        Next

        For Each character As Char In System.IO.Path.GetInvalidPathChars()
            If path.Contains(character) Then
                Return False
            End If
        Next

        Return True
    End Function

    'check for illegal charcters to save to the XML
    Public Function ContainsIllegalXMLCharacter(ByVal Content As String) As Boolean
        ' Slash and backslash are reported as well as the markup characters.
        Return (Content.Contains("&") OrElse Content.Contains("<") OrElse Content.Contains(">") OrElse Content.Contains("/") OrElse
                Content.Contains("\"))
    End Function
    'removes the illegal characters from a given string to be safely saved in XML
    'returns processed value. 
    Public Function RemoveIllegalXMLCharacters(ByVal Content As String) As String
        ' Keeps tab, LF, CR and the XML character ranges 0x20-0xD7FF and 0xE000-0xFFFD, and drops
        ' everything else. Surrogate code units are dropped too, so characters outside the Basic
        ' Multilingual Plane are removed.
        Dim buffer As New System.Text.StringBuilder

        ' Null or empty input returns an empty string, never Nothing.
        If (Content Is Nothing) OrElse (Content = String.Empty) Then
            Return String.Empty
        End If

        Dim ch As Char
        For i As Integer = 0 To Content.Length - 1
            ch = Content(i)
            If ((ch = ControlChars.Tab) OrElse
            (ch = ControlChars.Lf) OrElse
            (ch = ControlChars.Cr)) OrElse
            ((ch >= ChrW(32)) AndAlso (ch <= ChrW(55295))) OrElse
            ((ch >= ChrW(57344)) AndAlso (ch <= ChrW(65533))) OrElse
            ((AscW(ch) >= 65536) AndAlso (AscW(ch) <= 1114111)) Then
                buffer.Append(ch)
            End If
        Next
        Return buffer.ToString
    End Function

    ''' <summary>
    ''' Splits only on backslashes. Without keepExtension, everything from the first dot is cut, so
    ''' "C:\shows\my.show.xml" gives "my".
    ''' </summary>
    Public Function getFilenameFromPath(ByVal path As String, Optional ByVal keepExtension As Boolean = False) As String
        Dim separated() As String = path.Split("\")

        Dim retVal As String = separated(path.Split("\").Length - 1)
        If keepExtension Then
            Return retVal
        Else
            Return retVal.Split(".")(0)
        End If
    End Function

    ''' <summary>
    ''' Sine ease-in-out: 0 gives 0, 0.25 gives about 0.146, 0.5 gives 0.5 and 1 gives 1, with zero
    ''' slope at both ends. Input is not clamped and folds back, so 1.5 gives 0.5.
    ''' </summary>
    Public Function Ease(ByVal percent#) As Double
        Dim radian_convert# = Math.PI / 180

        percent = percent * 2 - 1
        percent *= 90
        percent *= radian_convert
        percent = Math.Sin(percent)
        percent = (percent + 1) * 0.5

        Return percent
    End Function

    Public Function secondsToHMS(ByVal seconds As Double) As String
        Dim ts As New TimeSpan(TimeSpan.TicksPerSecond * Math.Floor(seconds))
        Return ts.Hours.ToString("00") + ":" + ts.Minutes.ToString("00") + ":" + ts.Seconds.ToString("00")
    End Function

    Private Enum RoundingDirection
        Up
        Down
    End Enum
    Private Delegate Function RoundingFunction(ByVal value As Double) As Double
    Public Function RoundUp(ByVal value As Double, ByVal precision As Integer) As Double
        Return Round(value, precision, RoundingDirection.Up)
    End Function
    Public Function RoundDown(ByVal value As Double, ByVal precision As Integer) As Double
        Return Round(value, precision, RoundingDirection.Down)
    End Function
    ''' <summary>
    ''' Scales by 10^precision, rounds to a whole number and scales back. For example,
    ''' RoundUp(2.341, 2) goes 234.1 to 235 to 2.35. A negative precision rounds to tens:
    ''' RoundDown(1234, -2) gives 1200. The result can carry binary floating-point error.
    ''' </summary>
    Private Function Round(ByVal value As Double, ByVal precision As Integer, ByVal roundingDirection As RoundingDirection) As Double
        Dim roundingFunc As RoundingFunction

        If roundingDirection = RoundingDirection.Up Then
            roundingFunc = AddressOf Math.Ceiling
        Else
            roundingFunc = AddressOf Math.Floor
        End If

        value *= Math.Pow(10, precision)
        value = roundingFunc(value)
        Return value * Math.Pow(10, -1 * precision)
    End Function

    Public Function GetIPAddress() As System.Net.IPAddress
        Dim strHostName As String
        strHostName = System.Net.Dns.GetHostName()

        ' Returns the first address the resolver lists, with no filtering by address family.
        Return System.Net.Dns.GetHostByName(strHostName).AddressList(0)
    End Function

    ''' <summary>
    ''' Win32 WM_SETREDRAW: wParam 0 stops redrawing and 1 restarts it.
    ''' </summary>
    Const WM_SETREDRAW = 11

    ''' <summary>
    ''' Must be paired with ResumeDrawing, or the control stops repainting.
    ''' </summary>
    Public Sub SuspendDrawing(ByVal control As Control)
        Dim msgSuspendUpdate As Message = Message.Create(control.Handle, WM_SETREDRAW, IntPtr.Zero,
            IntPtr.Zero)

        Dim window As System.Windows.Forms.NativeWindow = NativeWindow.FromHandle(control.Handle)
        window.DefWndProc(msgSuspendUpdate)
    End Sub

    Public Sub ResumeDrawing(ByVal control As Control)
        Dim wparam As New IntPtr(1)
        Dim msgResumeUpdate As Message = Message.Create(control.Handle, WM_SETREDRAW, wparam,
            IntPtr.Zero)

        Dim window As System.Windows.Forms.NativeWindow = NativeWindow.FromHandle(control.Handle)
        window.DefWndProc(msgResumeUpdate)

        ' Changes made while redraw was off were never painted, so a repaint is forced.
        control.Invalidate()
    End Sub

    ''' <summary>
    ''' Calculates the md5 hash of the input string
    ''' </summary>
    Public Function GetMD5(ByVal input As String) As String
        Dim md5 As MD5CryptoServiceProvider = New MD5CryptoServiceProvider
        Dim bytes As Byte() = System.Text.Encoding.UTF8.GetBytes(input)
        md5.ComputeHash(bytes)

        Dim result As Byte() = md5.Hash

        Dim sb As New System.Text.StringBuilder
        For Each byteVal As Byte In result
            ' X2 gives two uppercase hex digits per byte, so the 16-byte hash becomes 32
            ' characters. For example, byte 10 becomes "0A".
            sb.Append(String.Format("{0:X2}", byteVal))
        Next

        Return sb.ToString()
    End Function
End Module
