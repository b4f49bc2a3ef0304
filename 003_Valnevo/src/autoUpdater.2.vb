Imports System.Net, System.IO, System.Text, System.Xml
Imports System.Security.Cryptography
''' <summary>
''' Calls the update web service with an XML method call sent as a form post, and hashes files.
''' </summary>
Public Class autoUpdater
    Public Shared Function MethodCall(ByVal MethodName As String, ByVal Parameters As String()) As String
        Dim WReq As HttpWebRequest
        Dim WResp As HttpWebResponse = Nothing
        Dim ResponseText As String
        Try
            'Create an URL from the string URL we receieve
            WReq = CType(WebRequest.Create("http://updates.example/distribution/"), HttpWebRequest)
            Dim ParmTXT As String = ""
            For Each Item As String In Parameters
                ParmTXT &= "<parameters>" & System.Security.SecurityElement.Escape(Item) & "</parameters>" & vbCrLf
            Next

            'Create POST body
            Dim PostData As String = String.Format("method={0}", Uri.EscapeDataString("<method>" & vbCrLf & "<name>" & MethodName & "</name>" & vbCrLf & ParmTXT & "</method>"))

            'This is important, else we will transfer GET type request
            WReq.Method = "POST"
            'Set the POST type
            WReq.ContentType = "application/x-www-form-urlencoded"
            'Tell how long will be the data we are going to send
            WReq.ContentLength = PostData.Length
            ' Applies to getting the request stream and the response. Exceptions reach the caller;
            ' the Finally only closes the response.
            WReq.Timeout = 10000

            'Get the stream object containing the request data and create a 
            'xml writer connected to that stream
            Using myRequestStream As Stream = WReq.GetRequestStream
            Dim myStreamWriter As New XmlTextWriter(myRequestStream, System.Text.Encoding.UTF8)

            Dim ByteArray As Byte() = Encoding.ASCII.GetBytes(PostData)

            'Shuffle the data from byte array to web
            myRequestStream.Write(ByteArray, 0, ByteArray.Length)
            'Terminate the stream
            myRequestStream.Close()
            End Using

            'Make WRESP object as response to WREQ request
            WResp = CType(WReq.GetResponse, HttpWebResponse)
            'Prepare a stream reader for the response
            Dim SR As New StreamReader(WResp.GetResponseStream)
            ResponseText = SR.ReadToEnd()
            SR.Close()
            Return ResponseText


        Finally

            If WResp IsNot Nothing Then WResp.Close()
        End Try
    End Function
    ''' <summary>
    ''' The text of the &lt;return&gt; element is converted to Boolean, so it must be True/False or
    ''' numeric. An empty value throws.
    ''' </summary>
    Public Shared Function updateAvailable(ByVal key As String) As Boolean
        Dim XMLR As String = MethodCall("checkForUpdates", {key})

        If Not ErrorCheck(XMLR) Then
            Return getValueFromXML(XMLR)
        Else
            Return False
        End If
    End Function
    Private Shared Function ErrorCheck(ByVal ReturnVal As String) As Boolean
        ' A reply that does not start with "<", including an empty one, counts as an error.
        If ReturnVal.StartsWith("ERROR:", StringComparison.Ordinal) Or Not ReturnVal.StartsWith("<", StringComparison.Ordinal) Then
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Returns the first text found directly after a &lt;return&gt; start tag, or "" if there is
    ''' none.
    ''' </summary>
    Private Shared Function getValueFromXML(ByVal xml As String) As String
        Dim reader As New XmlTextReader(New StringReader(xml))
        reader.WhitespaceHandling = WhitespaceHandling.None
        ' No external DTDs or entities are fetched while parsing.
        reader.XmlResolver = Nothing
        Dim lastTag As String = ""
        Do While reader.Read()
            If reader.IsStartElement Then
                lastTag = reader.Name
            End If
            If reader.NodeType = XmlNodeType.Text Then
                If lastTag = "return" Then Return reader.Value
            End If
        Loop
        Return ""
    End Function
    Public Shared Function GetMD5(ByVal filePath As String) As String
        Dim cryptHandler As MD5
        Dim hash As Byte()
        Dim stream As FileStream
        Dim stringBuilder As StringBuilder
        Dim b As Byte

        cryptHandler = New _
          System.Security.Cryptography.MD5CryptoServiceProvider()

        stream = New FileStream(filePath, _
                                       FileMode.Open, _
                                       FileAccess.Read, _
                                       FileShare.Read, _
                                       8192)
        cryptHandler.ComputeHash(stream)
        stream.Close()

        hash = cryptHandler.Hash

        stringBuilder = New System.Text.StringBuilder

        For Each b In hash

            ' Two uppercase hex digits per byte, giving 32 characters. For example, 0x0A becomes
            ' "0A".
            stringBuilder.Append(String.Format("{0:X2}", b))
        Next

        GetMD5 = stringBuilder.ToString()
    End Function
End Class
