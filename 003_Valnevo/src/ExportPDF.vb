' Writes a show's group tree to a PDF channel list that the user saves and then opens.
' ExportChannelList creates the document and its first page, buildChannelList walks the groups
' depth-first, and AddPDFLine draws each line. A page break happens when the shared line counter
' passes the page height.
Imports PdfSharp
Imports PdfSharp.Pdf
Imports PdfSharp.Drawing
Imports PdfSharp.Fonts

Public Class ExportPDF

    Private showManager As ShowData
    Dim channelListLine As Integer = 2
    Dim channelListPage As PdfPage
    Dim lineHeight As Integer = 16

    Dim document As New PdfDocument()
    Dim gfx As XGraphics

    Public Sub New(ByVal sm As ShowData)
        showManager = sm
    End Sub

    ' PDFsharp 6 needs a font resolver before the first XFont; the one it ships maps every family
    ' to its own Segoe WP fonts.
    Shared Sub New()
        GlobalFontSettings.FontResolver = New PdfSharp.Snippets.Font.FailsafeFontResolver()
    End Sub

    Public Sub ExportChannelList()
        Dim sfd As New SaveFileDialog
        sfd.Filter = "PDF|*.pdf"
        sfd.FileName = "Channel List"
        If sfd.ShowDialog() = Windows.Forms.DialogResult.OK Then
            ' A new document is created for each export, so earlier exports don't carry over.
            document = New PdfDocument()
            document.Info.Title = "Created with PDFsharp"

            channelListPage = document.AddPage()
            gfx = XGraphics.FromPdfPage(channelListPage)

            buildChannelList(showManager.groups)
            Try
                document.Save(sfd.FileName)
            Catch
                ' A failed save returns early, so no viewer is opened.
                MsgBox("File couldn't be saved, please verify that it is not currently in use.")
                Return
            End Try
            ' Opens the file with the associated viewer, where there is one.
            Try
                Process.Start(sfd.FileName)
            Catch
            End Try
        End If
    End Sub


    ''' <summary>
    ''' Each group is written before its children (pre-order). Groups with no profile are shown in
    ''' red with a "(Group)" suffix.
    ''' </summary>
    Private Sub buildChannelList(ByVal g As Group)

        Dim ChannelGroupFont As New XFont("Arial", 10, XFontStyleEx.Bold)
        Dim ChannelProfileFont As New XFont("Arial", 10)

        Dim p As Profile = g.getProfile()
        If IsNothing(p) Then
            AddPDFLine(g.getPath + " (Group)", ChannelGroupFont, XBrushes.Red, XStringFormats.TopLeft)
        Else
            AddPDFLine("  " + g.getPath(), ChannelGroupFont, XBrushes.Black, XStringFormats.TopLeft)
            AddPDFLine("    Profile: " + p.Name, ChannelProfileFont, XBrushes.Black, XStringFormats.TopLeft)
            For i As Integer = 0 To p.getAddressList.Count - 1
                ' Universe and address are stored 0-based and shown 1-based: universe 0 at address
                ' 0 prints as "1:1".
                AddPDFLine("    Address: " + CStr(p.getAddressList()(i).Universe + 1) + ":" + CStr(p.getAddressList()(i).Address + 1), ChannelProfileFont, XBrushes.Black, XStringFormats.TopLeft)
            Next
            AddPDFLine("    Channels: " + CStr(p.channelCount), ChannelProfileFont, XBrushes.Black, XStringFormats.TopLeft)
        End If

        For i As Integer = 0 To g.getChildCount() - 1
            buildChannelList(g.getChild(i))
        Next
    End Sub

    Private Sub AddPDFLine(ByVal text As String, ByVal font As XFont, ByVal color As XBrush, ByVal format As XStringFormat)
        If (channelListLine * (lineHeight + 1)) > CInt(channelListPage.Height) Then
            channelListPage = document.AddPage()
            gfx = XGraphics.FromPdfPage(channelListPage)
            channelListLine = 2
        End If
        ' Each line is drawn at x 50 with y equal to line × 16. The rectangle spans the full page
        ' width.
        gfx.DrawString(text, font, color, New XRect(50, channelListLine * lineHeight, channelListPage.Width.Point, lineHeight), format)
        channelListLine += 1
    End Sub
End Class
