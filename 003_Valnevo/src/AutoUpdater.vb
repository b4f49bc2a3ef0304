' Talks to the update server by HTTP POST with a small XML method envelope, and gives an MD5
' helper for files. MethodCall sends the envelope and returns the raw response text.
' updateAvailable uses ErrorCheck to reject error or non-XML replies, then reads the first return
' element through getValueFromXML. Network errors from MethodCall are not caught here and reach
' the caller.
Imports System.Net
Imports System.Xml
Imports System.Text
Imports System.Security.Cryptography
Imports System.IO
Public Class AutoUpdater

    ''' <summary>
    ''' Each parameter becomes its own parameters element inside method, and the whole envelope is
    ''' sent as the value of a form field named method. The request times out after 10 seconds, and
    ''' the response is closed in Finally whether reading succeeds or throws.
    ''' </summary>
    Public Shared Function MethodCall(ByVal MethodName As String, ByVal Parameters As String()) As String
        Dim Response As HttpWebResponse = Nothing
        Try
            Dim loader As HttpWebRequest = HttpWebRequest.Create("http://www.updates.example/distribution/")
            Dim postData As String
            Dim temp As String = ""
            Dim param As String
            For Each param In Parameters
                temp += "<parameters>" & param & "</parameters>" & vbCrLf
            Next
            postData = String.Format("method={0}", "<method>" & vbCrLf & "<name>" & MethodName & "</name>" & vbCrLf & temp & "</method>")

            loader.Method = WebRequestMethods.Http.Post
            loader.ContentType = "application/x-www-form-urlencoded"
            loader.ContentLength = postData.Length
            loader.Timeout = 10000

            Using post As Stream = loader.GetRequestStream()
                Dim writer As XmlTextWriter = New XmlTextWriter(post, Encoding.UTF8)
                Dim postBuffer As Byte() = System.Text.Encoding.ASCII.GetBytes(postData)

                post.Write(postBuffer, 0, postBuffer.Length)
                post.Close()
            End Using

            Response = loader.GetResponse()

            Dim reader As StreamReader = New StreamReader(Response.GetResponseStream())

            Dim Result As String = reader.ReadToEnd()
            reader.Close()

            Return Result

        Finally
            If Response IsNot Nothing Then
                Response.Close()
            End If
        End Try
    End Function

    Public Shared Function updateAvailable(ByVal key As String) As Boolean
        Dim result As String = MethodCall("checkForUpdates", {key})

        ' The returned text goes through CBool, so True, False or a number such as 1 are accepted.
        If Not ErrorCheck(result) Then
            Dim val As String = getValueFromXML(result)
            Return CBool(val)
        End If

        Return False

    End Function

    Private Shared Function ErrorCheck(ByVal ReturnVal As String) As Boolean
        ' An empty reply counts as an error, because its first character is not <.
        If Left(ReturnVal, 6) = "ERROR:" Or Left(ReturnVal, 1) <> "<" Then
            'Handle Error
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Returns the first text node whose most recent start element is named return, or an empty
    ''' string if there is none. With XmlResolver set to Nothing, the reader does not fetch external
    ''' resources.
    ''' </summary>
    Private Shared Function getValueFromXML(ByVal xml As String) As String
        Dim reader As New XmlTextReader(New IO.StringReader(xml))
        reader.WhitespaceHandling = WhitespaceHandling.None
        reader.XmlResolver = Nothing

        Dim ElementName As String = ""

        While reader.Read()
            If reader.IsStartElement() Then
                ElementName = reader.Name
            End If
            If reader.NodeType = XmlNodeType.Text Then
                If ElementName = "return" Then
                    Return reader.Value
                End If
            End If
        End While

        Return ""
    End Function

    ''' <summary>
    ''' Hashes the file with MD5 and formats the 16 bytes as 32 uppercase hex characters.
    ''' </summary>
    Public Shared Function GetMD5(ByVal filePath As String) As String
        Dim Crypto As New MD5CryptoServiceProvider
        Dim localFile As FileStream
        localFile = New FileStream(filePath, FileMode.Open, FileAccess.Read, FileShare.Read, 8192)

        Crypto.ComputeHash(localFile)
        localFile.Close()

        Dim Hash As Byte() = Crypto.Hash

        Dim sb As New StringBuilder

        For Each HashB As Byte In Hash
            sb.Append(String.Format("{0:X2}", HashB))
        Next

        Return sb.ToString()
    End Function

End Class
