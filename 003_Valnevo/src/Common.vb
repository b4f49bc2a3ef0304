' Shared helpers used across the program: scaling a 16-bit level to 8 bits, filename and character
' checks, an easing curve, HH:MM:SS formatting, decimal rounding up or down, pausing and resuming
' window redraw through WM_SETREDRAW, an uppercase MD5 hex digest and the application's data and
' install folders. The functions keep no state between calls, except that SuspendDrawing must be
' paired with ResumeDrawing on the same control so it paints again.
Imports System.Security.Cryptography
Imports System.Text
Imports System.Runtime.InteropServices
Imports System.Windows.Forms 'Control


Partial Module Common
    'Version 
    Public versionNum As Double = 0.4

    'Convert a 0-65536 percentage to a 0-255 percentage
    Public Function toInt8(num As Integer) As Integer
        ' Divides by 256 and floors, then clamps: 65535 gives 255, 65536 gives 256 and is clamped
        ' to 255; negative inputs are not clamped.
        Dim temp As Integer = Math.Floor(num / 256)
        If temp > 255 Then
            temp = 255
        End If
        Return temp
    End Function

    'check if a file name has invalid characters
    Public Function FilenameIsOK(fileNameAndPath As String) As Boolean
        Dim fileName As String = System.IO.Path.GetFileName(fileNameAndPath)
        ' GetDirectoryName can return Nothing, e.g. for a root path; the If operator substitutes
        ' an empty string so the later Contains calls have a string to search.
        Dim directoryName As String = If(System.IO.Path.GetDirectoryName(fileNameAndPath), "")

        'Check to see if filename has any invalid characters in it.
        For Each letter As Char In System.IO.Path.GetInvalidFileNameChars
            If fileName.Contains(letter) Then
                Return False
            End If
        Next

        'Check to see if directory string has any invalid characters in it.
        For Each d As Char In System.IO.Path.GetInvalidPathChars
            If directoryName.Contains(d) Then
                Return False
            End If
        Next

        'Didn't find an invalid filename character, so it's OK.
        Return True
    End Function


    ''' <summary>
    ''' Despite the name, the pattern also accepts spaces, double quotes, underscores and the
    ''' punctuation listed; an empty string does not match because of the + quantifier.
    ''' </summary>
    Public Function IsAlphaNumeric(ByVal strInputText As String) As Boolean
        Dim blnResult As Boolean = False
        'Set in RegEx format for validity
        If System.Text.RegularExpressions.Regex.IsMatch(strInputText, "^[a-zA-Z0-9"" ""_,();\-^+=#$%@!]+$") Then
            blnResult = True
        Else
            blnResult = False
        End If
        'Return the result
        Return blnResult
    End Function

    Public Function getFilenameFromPath(path As String, Optional keepExtension As Boolean = False) As String
        ' Only backslashes split the path, so a name after a forward slash is not separated.
        Dim temp() As String = path.Split("\")
        Dim filename As String = temp(temp.Length - 1)

        If keepExtension Then
            Return filename
        Else
            ' Cuts at the first dot, so "song.v2.mp3" gives "song", not "song.v2".
            Dim t() As String = filename.Split(".")
            Return t(0)
        End If

    End Function

    Public Function Ease(percent As Double) As Double
        Dim rad As Double = Math.PI / 180
        ' Maps 0..1 onto a sine S-curve: percent becomes an angle from -90 to 90 degrees, and its
        ' sine is shifted into 0..1. So 0 gives 0, 0.5 gives 0.5, 1 gives 1, and 0.25 gives
        ' (sin(-45°)+1)/2 ≈ 0.146.
        percent = (((percent) * 2) - 1)
        percent = percent * 90
        percent = percent * rad
        percent = Math.Sin(percent)
        percent = (percent + 1) / 2
        Return percent
    End Function

    Public Function secondsToHMS(seconds As Double) As String
        ' Fractional seconds are floored away and hours are not wrapped at 24, so 59.99 gives
        ' "00:00:59".
        Dim t As TimeSpan = New TimeSpan(CLng(10000000 * Math.Floor(seconds)))
        Return CLng(Math.Floor(t.TotalHours)).ToString("00") + ":" + t.Minutes.ToString("00") + ":" + t.Seconds.ToString("00")
    End Function

    Public Function RoundUp(ByVal value As Double, ByVal precision As Integer) As Double
        Return Round(value, precision, RoundingDirection.Up)
    End Function

    Public Function RoundDown(ByVal value As Double, ByVal precision As Integer) As Double
        Return Round(value, precision, RoundingDirection.Down)
    End Function

    Private Function Round(ByVal value As Double, ByVal precision As Integer, ByVal roundingDirection As RoundingDirection) As Double
        Dim RoundFunction As RoundingFunction
        If roundingDirection = RoundingDirection.Up Then
            ' AddressOf picks the Double overload of Math.Ceiling or Math.Floor because the
            ' delegate takes and returns Double.
            RoundFunction = AddressOf Math.Ceiling
        Else
            RoundFunction = AddressOf Math.Floor
        End If
        ' Scales, rounds to a whole number, then scales back: RoundUp(1.231, 2) goes 123.1, then
        ' 124, then 1.24; RoundDown gives 1.23.
        value *= (10 ^ precision)
        value = RoundFunction(value)
        Return value * 10 ^ (-1 * precision)
    End Function

    Private Delegate Function RoundingFunction(ByVal value As Double) As Double

    Private Enum RoundingDirection
        Up
        Down
    End Enum

    ''' <summary>
    ''' Win32 message that switches a window's redrawing off when wParam is 0 and on when it is 1.
    ''' </summary>
    Private Const WM_SETREDRAW = &HB

    Public Function GetIPAddress() As Net.IPAddress
        ' Returns the first address the resolver lists for the local host name.
        Return Net.Dns.GetHostByName(Net.Dns.GetHostName).AddressList(0)
    End Function

    Sub SuspendDrawing(ByVal control As Control)
        Dim msg As Message = Message.Create(control.Handle, WM_SETREDRAW, IntPtr.Zero, IntPtr.Zero)
        Dim wndProc As NativeWindow = NativeWindow.FromHandle(control.Handle)
        ' The message goes straight to the default window procedure, so the control stops painting
        ' until ResumeDrawing sends wParam 1.
        wndProc.DefWndProc(msg)

    End Sub

    Sub ResumeDrawing(ByVal control As Control)
        Dim wParam As New IntPtr(1)
        Dim msg As Message = Message.Create(control.Handle, WM_SETREDRAW, wParam, IntPtr.Zero)
        Dim wndProc As NativeWindow = NativeWindow.FromHandle(control.Handle)
        wndProc.DefWndProc(msg)
        ' Changes made while redraw was off were never painted, so the control is invalidated to
        ' repaint it once.
        control.Invalidate()
    End Sub

    Public Function GetMD5(ByVal input As String) As String
        Dim md5 As New MD5CryptoServiceProvider
        Dim Buffer() As Byte = Encoding.UTF8.GetBytes(input)
        md5.ComputeHash(Buffer)

        Dim result() As Byte = md5.Hash
        Dim sb As New StringBuilder

        ' Convert the ByteArray to a string.
        For Each outputByte As Byte In result
            ' X2 writes each byte as two uppercase hex digits, so the 16-byte hash becomes a
            ' 32-character string.
            sb.Append(String.Format("{0:X2}", outputByte))
        Next

        Return sb.ToString
    End Function

    Public Function App_Data() As String
        ' Both this and Old_App_Data return the same folder under the user's roaming application
        ' data, ending in a backslash so file names can be appended directly.
        Return(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\BrasaVan\Valnevo\")
    End Function

    Public Function Old_App_Data() As String
        Return (Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\BrasaVan\Valnevo\")
    End Function

    Public Function App_Path() As String
        ' BaseDirectory is the folder the application loaded from.
        Return(System.AppDomain.CurrentDomain.BaseDirectory())
    End Function

End Module
