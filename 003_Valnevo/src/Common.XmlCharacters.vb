Public Partial Module common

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
End Module
