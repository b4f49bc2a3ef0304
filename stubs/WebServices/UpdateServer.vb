' Stand-in for the vendor's update server (http://www.updates.example/distribution/), which
' 001_Updater's Updater.vb and 003_Valnevo's AutoUpdater.vb ask for updates. It answers from a
' folder of releases, one folder per version:
'
'     <releases>/<version>/*.exe      the released programs (Valnevo.exe): their MD5 hashes name the release
'     <releases>/<version>/notes.txt  the release notes
'     <releases>/<version>/*.zip      the update: its files are extracted over the program folder;
'                                     an execute.cfg among them lists commands the Updater runs
'
' The hash that a call sends names the installed release (checkForUpdates may also send a
' version); the newest release above it is the update. Where there is none the answer is -1
' (False for checkForUpdates).
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports System.Xml

Public Class UpdateServer
    Private ReadOnly folder As String

    Public Sub New(ByVal releasesFolder As String)
        folder = Path.GetFullPath(releasesFolder)
        Directory.CreateDirectory(folder)
    End Sub

    ''' <summary>
    ''' The form field "method" holds &lt;method&gt;&lt;name&gt;…&lt;/name&gt;&lt;parameters&gt;…&lt;/parameters&gt;…&lt;/method&gt;.
    ''' Text answers come back as the text of a &lt;return&gt; element, the zip as it is.
    ''' </summary>
    Public Function Answer(ByVal form As Dictionary(Of String, String)) As Reply
        Dim method As New XmlDocument
        method.LoadXml(form("method"))
        Dim name As String = method.SelectSingleNode("/method/name").InnerText
        Dim parameters As List(Of String) = (From parameter As XmlNode In method.SelectNodes("/method/parameters") Select parameter.InnerText).ToList()
        Dim update As String = NewerRelease(parameters(0), If(name = "checkForUpdates" AndAlso parameters.Count > 1, parameters(1), Nothing))

        Select Case name
            Case "checkForUpdates"
                Return Value((update IsNot Nothing).ToString())
            Case "getUpdatesForHash"
                If update Is Nothing Then Return Value("-1")
                Return Value(File.ReadAllText(Path.Combine(update, "notes.txt")))
            Case "getFileInfoForHash"
                If update Is Nothing Then Return Value("-1")
                Dim zip As New FileInfo(Directory.GetFiles(update, "*.zip")(0))
                Return Value(zip.Name & ";" & zip.Length)
            Case "downloadUpdatesForHash"
                If update Is Nothing Then Return Value("-1")
                Return New Reply(200, "application/zip", File.ReadAllBytes(Directory.GetFiles(update, "*.zip")(0)))
        End Select
        Return New Reply(200, "text/plain", "ERROR: unknown method " & name)
    End Function

    ''' <summary>
    ''' The folder of the newest release, when it is newer than the release whose program has this
    ''' hash (or, failing that, than the version given); else Nothing.
    ''' </summary>
    Private Function NewerRelease(ByVal hash As String, ByVal version As String) As String
        Dim releases = (From release In Directory.GetDirectories(folder)
                        Let number = ParseVersion(Path.GetFileName(release))
                        Where number IsNot Nothing
                        Order By number
                        Select release, number).ToList()
        Dim installed As Version = Nothing
        For Each release In releases
            If Directory.GetFiles(release.release, "*.exe").Any(Function(program) String.Equals(GetMD5(program), hash, StringComparison.OrdinalIgnoreCase)) Then
                installed = release.number
            End If
        Next
        If installed Is Nothing AndAlso version IsNot Nothing Then installed = ParseVersion(version)
        If installed Is Nothing OrElse releases.Last.number <= installed Then Return Nothing
        Return releases.Last.release
    End Function

    Private Shared Function ParseVersion(ByVal text As String) As Version
        Dim number As Version = Nothing
        Version.TryParse(text, number)
        Return number
    End Function

    Private Shared Function GetMD5(ByVal file As String) As String
        Using md5 As New MD5CryptoServiceProvider, stream As New FileStream(file, FileMode.Open, FileAccess.Read)
            Return BitConverter.ToString(md5.ComputeHash(stream)).Replace("-", "")
        End Using
    End Function

    Private Shared Function Value(ByVal text As String) As Reply
        Dim settings As New XmlWriterSettings With {.Encoding = New UTF8Encoding(False), .NewLineHandling = NewLineHandling.Entitize}
        Using buffer As New MemoryStream
            Using writer As XmlWriter = XmlWriter.Create(buffer, settings)
                writer.WriteStartElement("response")
                writer.WriteElementString("return", text)
                writer.WriteEndElement()
            End Using
            Return New Reply(200, "text/xml; charset=utf-8", buffer.ToArray())
        End Using
    End Function
End Class
