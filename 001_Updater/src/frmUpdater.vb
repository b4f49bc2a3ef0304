Imports System.ComponentModel
Imports Ionic.Zip

Public Class frmUpdater
    Private exePath As String
    Private exeHash As String
    Private WithEvents updaterInstance As New Updater

    Private Sub frmUpdater_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim arguments As String() = Environment.GetCommandLineArgs

        If arguments.Length > 1 Then
            Dim filename As String
            filename = arguments(1)

            If My.Computer.FileSystem.FileExists((App_Path() & filename)) Then
                exePath = App_Path() + filename
                exeHash = Updater.GetMD5(exePath)

                Dim updateVal As String = Updater.getUpdateForHash(exeHash)
                If Not updateVal = "-1" Then
                    txtNotes.Text = Updater.getUpdateForHash(exeHash)
                    btnUpdate.Enabled = True
                Else
                    txtNotes.Text = "No update available"
                End If
                txtNotes.Select(0, 0) 'doesn't work unless I do this some reason
            Else
                MsgBox("Invalid filename", MsgBoxStyle.Critical)
                Me.Dispose()
            End If
        Else
            Me.Dispose()
        End If

    End Sub

    Function App_Path() As String
        Return System.AppDomain.CurrentDomain.BaseDirectory
    End Function

    Public Sub update()
        Dim updateinfo As String = Updater.getFileInfoForHash(exeHash)

        If Not updateinfo = "-1" Then
            Dim filename As String = updateinfo.Split(";")(0)
            Dim size As Integer = updateinfo.Split(";")(1)
            Dim updateBuffer() As Byte = Updater.downloadUpdateForHash(exeHash)

            My.Computer.FileSystem.WriteAllBytes(App_Path() + filename, updateBuffer, False)

            Using zip As ZipFile = ZipFile.Read(App_Path() + filename)
                Dim e As ZipEntry
                For Each e In zip
                    e.Extract(App_Path(), ExtractExistingFileAction.OverwriteSilently)
                Next
            End Using

            If My.Computer.FileSystem.FileExists((App_Path() + "execute.cfg")) Then
                Dim cfg As String = My.Computer.FileSystem.ReadAllText(App_Path() + "execute.cfg")
                Dim toexecute() As String = cfg.Split(New String() {vbCrLf}, StringSplitOptions.None)
                For i As Integer = 0 To toexecute.Count - 1
                    Try
                        Shell(App_Path() + toexecute(i), 2, True)
                    Catch ex As Exception
                    End Try

                Next

            End If


        End If
    End Sub

    Private Sub btnUpdate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnUpdate.Click
        Downloader.RunWorkerAsync()
        btnCancel.Enabled = False
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        Shell(App_Path() + "Valnevo.exe", 2, False)
        Me.Dispose()
    End Sub

    Private Sub frmUpdater_Shown(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Shown
        Me.BringToFront()
    End Sub

    Private Sub Downloader_DoWork(ByVal sender As System.Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles Downloader.DoWork
        update()
    End Sub
    Sub progress(ByVal current As Integer, ByVal total As Integer) Handles updaterInstance.downloadProgress
        If InvokeRequired Then
            Invoke(New Action(Of Integer, Integer)(AddressOf progress), current, total)
            Return
        End If
        DownloadProgress.Maximum = total
        DownloadProgress.Value = current
    End Sub

    Private Sub Downloader_RunWorkerCompleted(ByVal sender As System.Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles Downloader.RunWorkerCompleted
        MsgBox("Update Successful", MsgBoxStyle.Information)
        Shell(App_Path() + "Valnevo.exe", 2, False)
        Me.Dispose()
    End Sub
End Class
