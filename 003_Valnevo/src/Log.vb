''' <summary>
''' Errors that the loaders and other Catch blocks report. Each is appended, with the time, to
''' log.txt in App_Data, where a user can read it.
''' </summary>
Public Module Log
    Private syncObject As New Object

    ''' <summary>
    ''' Never throws: it is called from Catch blocks, so a log that cannot be written is skipped.
    ''' </summary>
    Public Sub logError(ByVal message As String, ByVal stackTrace As String)
        Try
            SyncLock syncObject
                IO.Directory.CreateDirectory(App_Data())
                IO.File.AppendAllText(App_Data() & "log.txt", DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss") & " " & message & vbCrLf & stackTrace & vbCrLf)
            End SyncLock
        Catch
        End Try
    End Sub
End Module
