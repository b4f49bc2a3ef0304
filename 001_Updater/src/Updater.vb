Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Xml
Imports Ionic.Zip

Public Class Updater
    Public Shared Event downloadProgress(ByVal current As Integer, ByVal total As Integer)

    Public Shared Function MethodCall(ByVal MethodName As String, ByVal Parameters As String()) As String
        Dim request As HttpWebRequest = WebRequest.Create("http://www.updates.example/distribution/")

        Dim ParameterString As String
        Dim postData As String
        For Each ParameterString In Parameters
            postData = postData & "<parameters>" & ParameterString & "</parameters>" & vbNewLine
        Next

        postData = String.Format("method={0}", "<method>" & vbNewLine & _
                    "<name>" & MethodName & "</name>" & vbNewLine & _
                    postData & _
                    "</method>")
        request.Method = "POST"
        request.ContentType = "application/x-www-form-urlencoded"
        request.ContentLength = postData.Length
        Dim response As HttpWebResponse = Nothing
        Try
            Using stream As Stream = request.GetRequestStream
                Dim xmlWriter As XmlTextWriter = New XmlTextWriter(stream, Encoding.UTF8)
                Dim data() As Byte = Encoding.ASCII.GetBytes(postData)
                stream.Write(data, 0, data.Length)
                stream.Close()
            End Using
            response = request.GetResponse
            Dim reader As StreamReader = New StreamReader(response.GetResponseStream)
            Dim result As String = reader.ReadToEnd
            reader.Close()
            Return result
        Finally
            If response IsNot Nothing Then
                response.Close()
            End If
        End Try
    End Function
    Public Shared Function MethodCallBinary(ByVal MethodName As String, ByVal Parameters As String()) As Byte()
        Dim request As HttpWebRequest = WebRequest.Create("http://www.updates.example/distribution/")

        Dim ParameterString As String
        Dim postData As String
        For Each ParameterString In Parameters
            postData = postData & "<parameters>" & ParameterString & "</parameters>" & vbNewLine
        Next

        postData = String.Format("method={0}", "<method>" & vbNewLine & _
                    "<name>" & MethodName & "</name>" & vbNewLine & _
                    postData & _
                    "</method>")
        request.Method = "POST"
        request.ContentType = "application/x-www-form-urlencoded"
        request.ContentLength = postData.Length
        Dim response As HttpWebResponse = Nothing
        Try
            Using stream As Stream = request.GetRequestStream
                Dim xmlWriter As XmlTextWriter = New XmlTextWriter(stream, Encoding.UTF8)
                Dim data() As Byte = Encoding.ASCII.GetBytes(postData)
                stream.Write(data, 0, data.Length)
                stream.Close()
            End Using

            response = request.GetResponse

            Dim iStream As System.IO.Stream = response.GetResponseStream()
            If response.ContentLength < 0 Then
                Dim ms As New MemoryStream()
                Dim chunk(8191) As Byte
                Dim c As Integer = iStream.Read(chunk, 0, chunk.Length)
                Do While c > 0
                    ms.Write(chunk, 0, c)
                    c = iStream.Read(chunk, 0, chunk.Length)
                Loop
                iStream.Close()
                Return ms.ToArray()
            End If
            Dim inBuf() As Byte = New Byte(response.ContentLength - 1) {}
            Dim bytesToRead As Integer = CInt(response.ContentLength)
            Dim bytesRead As Integer = 0
            Dim n As Integer = 0
            Do While bytesToRead > 0
                If bytesToRead > 10 Then
                    n = iStream.Read(inBuf, bytesRead, 10)
                Else
                    n = iStream.Read(inBuf, bytesRead, bytesToRead)
                End If
                If n = 0 Then
                    Throw New IOException("Connection closed before the full download was received.")
                End If

                bytesRead += n
                bytesToRead -= n

                RaiseEvent downloadProgress(bytesRead, inBuf.Length)
            Loop
            iStream.Close()
            Return inBuf
           
        Finally
            If response IsNot Nothing Then
                response.Close()
            End If
        End Try
    End Function

    Public Shared Function updateAvailable(ByVal key As String) As Boolean
        Dim MethodName As String = "checkForUpdates"
        Dim result As String

        result = MethodCall(MethodName, {key, My.Application.Info.Version.ToString()})

        If Not ErrorCheck(result) Then
            Return CBool(getValueFromXML(result))
        Else
            Return False 'something went wrong treating it as having no updates
        End If

    End Function
    Public Shared Function getUpdateForHash(ByVal hash As String) As String
        Dim MethodName As String = "getUpdatesForHash"
        Dim result As String

        result = MethodCall(MethodName, {hash})

        If Not ErrorCheck(result) Then
            Return getValueFromXML(result)
        Else
            Return False
        End If

    End Function
    Public Shared Function getFileInfoForHash(ByVal hash As String) As String
        Dim MethodName As String = "getFileInfoForHash"
        Dim result As String

        result = MethodCall(MethodName, {hash})

        If Not ErrorCheck(result) Then
            Return getValueFromXML(result)
        Else
            Return False
        End If

    End Function
    Public Shared Function downloadUpdateForHash(ByVal hash As String) As Byte()
        Dim MethodName As String = "downloadUpdatesForHash"
        Dim result As Byte()

        result = MethodCallBinary(MethodName, {hash})
        Return result

    End Function

    Public Shared Function GetMD5(ByVal filePath As String)
        Dim produceMD5 As New System.Security.Cryptography.MD5CryptoServiceProvider
        Dim fileStream As New IO.FileStream(filePath, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read, 8192)
        Using fileStream
            produceMD5.ComputeHash(fileStream)
            fileStream.Close()

            Dim bytes() As Byte = produceMD5.Hash
            Dim checksum As New System.Text.StringBuilder
            For Each b As Byte In bytes
                checksum.Append(String.Format("{0:X2}", b))
            Next

            Dim toReturn As String = checksum.ToString
            fileStream.Dispose()
            produceMD5.Dispose()

            Return toReturn
        End Using
    End Function

    Private Shared Function ErrorCheck(ByVal ReturnVal As String) As Boolean
        If ReturnVal.StartsWith("ERROR:", StringComparison.Ordinal) Or Not ReturnVal.StartsWith("<", StringComparison.Ordinal) Then
            Return True
        End If
        Return False
    End Function

    Private Shared Function getValueFromXML(ByVal xml As String) As String
        Dim reader As XmlTextReader = New XmlTextReader(New StringReader(xml))
        reader.WhitespaceHandling = WhitespaceHandling.None
        reader.XmlResolver = Nothing

        Dim key As String
        key = ""

        Do While reader.Read
            If reader.IsStartElement Then
                key = reader.Name
            End If
            If reader.NodeType = XmlNodeType.Text Then
                If key = "return" Then
                    Return reader.Value
                End If
            End If
        Loop
        Return ""

    End Function
End Class
