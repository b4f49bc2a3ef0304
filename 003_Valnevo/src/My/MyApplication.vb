' Runs at application start, before the main form: if the executable's MD5 signals an update and
' the user agrees, it launches the external updater. It then makes sure the per-user data folder
' and its subfolders exist, copying them from folders beside the executable and unpacking the
' default.show archive through LoadZipped. Holding Ctrl+Shift or Ctrl+Alt at launch offers to
' reload the default cues or to reset all user data. Unhandled exceptions whose message mentions
' BeginInvoke are ignored; all others are shown and logged.
Imports System.Windows.Forms
Namespace My

    Partial Friend Class MyApplication

        ''' <summary>
        ''' An update check that fails (no network, no server) counts as no update: the folder
        ''' checks and key combinations after it always run.
        ''' </summary>
        Private Sub MyApplication_Startup(ByVal sender As Object, ByVal e As Microsoft.VisualBasic.ApplicationServices.StartupEventArgs) Handles Me.Startup
            Try

            'check for updates
            If AutoUpdater.updateAvailable(AutoUpdater.GetMD5(App_Path() & "Valnevo.exe")) = True Then
                SplashScreen.Hide()
                If MsgBox("Updates are available for Valnevo, would you like to update now?", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                    If My.Computer.FileSystem.FileExists(App_Path() & "updater.exe") = True Then
                        ' Leftover files with these two names are deleted before the updater is
                        ' launched, so it starts without them.
                        If My.Computer.FileSystem.FileExists(App_Path() & "Valnevo.exe.PendingOverwrite") = True Then
                            My.Computer.FileSystem.DeleteFile(App_Path() & "Valnevo.exe.PendingOverwrite")
                        End If
                        If My.Computer.FileSystem.FileExists(App_Path() & "Valnevo.exe.tmp") = True Then
                            My.Computer.FileSystem.DeleteFile(App_Path() & "Valnevo.exe.tmp")
                        End If
                        Shell(App_Path() & "updater.exe Valnevo.exe", AppWinStyle.NormalFocus)
                        ' Only a flag on MainUIForm is set here; this method keeps going and still
                        ' runs every folder check below.
                        MainUIForm.abortStartup = True
                    Else
                        MsgBox("Updater.exe could not be found. Please reinstall Valnevo to correct this error.", MsgBoxStyle.Critical)
                    End If
                End If
            End If
            Catch

            End Try

            ' Migrates old data: the whole old folder is copied only when the new location lacks a
            ' show folder and the old one has it. Because App_Data then exists, the fresh-install
            ' block below is skipped.
            If Not My.Computer.FileSystem.DirectoryExists(App_Data() & "show") And My.Computer.FileSystem.DirectoryExists(Old_App_Data() & "show") Then
                My.Computer.FileSystem.CopyDirectory(Old_App_Data(), App_Data())
            End If

            ' On a fresh install the whole tree is built and seeded, so the show and cues checks
            ' that follow find their folders and LoadZipped runs only once.
            If (Not My.Computer.FileSystem.DirectoryExists(App_Data())) Then
                My.Computer.FileSystem.CreateDirectory(App_Data())
                My.Computer.FileSystem.CreateDirectory(App_Data() & "effects")
                My.Computer.FileSystem.CreateDirectory(App_Data() & "profiles")
                My.Computer.FileSystem.CreateDirectory(App_Data() & "show")
                My.Computer.FileSystem.CreateDirectory(App_Data() & "show\cues")
                My.Computer.FileSystem.CreateDirectory(App_Data() & "Bindings")
                My.Computer.FileSystem.CopyDirectory(App_Path() & "Effects", App_Data() & "effects")
                My.Computer.FileSystem.CopyDirectory(App_Path() & "Profiles", App_Data() & "profiles")
                My.Computer.FileSystem.CopyDirectory(App_Path() & "Bindings", App_Data & "Bindings")
                LoadZipped()
            End If

            ' Repairs a missing show folder and refills it from the archive, even when the rest of
            ' the data folder is intact.
            If (Not My.Computer.FileSystem.DirectoryExists(App_Data() & "show")) Then
                My.Computer.FileSystem.CreateDirectory(App_Data() & "show")
                My.Computer.FileSystem.CreateDirectory(App_Data() & "show\cues")
                LoadZipped()
            End If

            If (Not My.Computer.FileSystem.DirectoryExists(App_Data() & "show\cues")) Then
                My.Computer.FileSystem.CreateDirectory(App_Data() & "show\cues")
                LoadZipped()
            End If

            ' Each of these three folders is copied only when it is missing; an existing folder is
            ' left as it is, and new default files are not merged into it.
            If (Not My.Computer.FileSystem.DirectoryExists(App_Data() & "effects")) Then
                My.Computer.FileSystem.CopyDirectory(App_Path() & "Effects", App_Data() & "effects")
            End If

            If (Not My.Computer.FileSystem.DirectoryExists(App_Data() & "profiles")) Then
                My.Computer.FileSystem.CopyDirectory(App_Path() & "Profiles", App_Data() & "profiles")
            End If

            If (Not My.Computer.FileSystem.DirectoryExists(App_Data() & "Bindings")) Then
                My.Computer.FileSystem.CopyDirectory(App_Path() & "Bindings", App_Data & "Bindings")
            End If

            ' The keys are read once, at startup. If Ctrl, Shift and Alt are all held, both this
            ' prompt and the reset prompt below appear, in that order.
            If My.Computer.Keyboard.CtrlKeyDown = True And My.Computer.Keyboard.ShiftKeyDown = True Then
                If MsgBox("Are you sure you want to reload the default show?", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                    ' Only files directly inside cues are deleted; subfolders stay, and archive
                    ' entries then overwrite any files with the same names.
                    Dim files As System.Collections.ObjectModel.ReadOnlyCollection(Of String) = My.Computer.FileSystem.GetFiles(App_Data() & "show\cues\")
                    For i As Integer = 0 To files.Count - 1
                        My.Computer.FileSystem.DeleteFile(files(i))
                    Next
                    LoadZipped()
                End If
            End If

            If My.Computer.Keyboard.CtrlKeyDown = True And My.Computer.Keyboard.AltKeyDown = True Then
                If MsgBox("Are you sure you want to reset to install settings? This will remove any user data, and reset Valnevo to it's original install settings.", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                    ' Everything under App_Data is removed, including the migrated and customised
                    ' data, before the defaults are rebuilt.
                    My.Computer.FileSystem.DeleteDirectory(App_Data(), Microsoft.VisualBasic.FileIO.DeleteDirectoryOption.DeleteAllContents)
                    My.Computer.FileSystem.CreateDirectory(App_Data())
                    My.Computer.FileSystem.CreateDirectory(App_Data() & "effects")
                    My.Computer.FileSystem.CreateDirectory(App_Data() & "profiles")
                    My.Computer.FileSystem.CreateDirectory(App_Data() & "show")
                    My.Computer.FileSystem.CreateDirectory(App_Data() & "show\cues")
                    My.Computer.FileSystem.CopyDirectory(App_Path() & "Effects", App_Data() & "effects")
                    My.Computer.FileSystem.CopyDirectory(App_Path() & "Profiles", App_Data() & "profiles")
                    LoadZipped()
                End If
            End If

        End Sub

        Private Sub LoadZipped()
            ' Does nothing if default.show is missing, so the show folders stay empty.
            If My.Computer.FileSystem.FileExists(App_Path() & "default.show") = True Then
                Using zipfile As Ionic.Zip.ZipFile = Ionic.Zip.ZipFile.Read(App_Path() & "default.show")
                    For Each ent In zipfile
                        ' Each entry keeps its path inside the archive relative to show\, and
                        ' existing files with the same name are replaced without asking.
                        ent.Extract(App_Data() & "show\", Ionic.Zip.ExtractExistingFileAction.OverwriteSilently)
                    Next

                End Using
            End If
        End Sub

        Protected Overrides Function OnInitialize(commandLineArgs As System.Collections.ObjectModel.ReadOnlyCollection(Of String)) As Boolean
            ' Adds nothing and only defers to the base implementation.
            Return MyBase.OnInitialize(commandLineArgs)
        End Function

        Private Sub MyApplication_UnhandledException(sender As Object, e As Microsoft.VisualBasic.ApplicationServices.UnhandledExceptionEventArgs) Handles Me.UnhandledException

            ' Matches on the message text alone: any exception mentioning BeginInvoke keeps the
            ' application running, with no message box or log entry.
            If e.Exception.Message.Contains("BeginInvoke") Then
                e.ExitApplication = False
            Else
                ' ExitApplication keeps its default here, so after the message and the log entry
                ' the application closes.
                MsgBox(e.Exception.ToString, MsgBoxStyle.Critical)
                My.Application.Log.WriteException(e.Exception, TraceEventType.Critical, "Unhandled Exception.")
            End If
        End Sub
    End Class


End Namespace
