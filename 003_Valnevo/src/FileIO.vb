' Saves a lighting show's groups, cues, palettes and interface layout as XML text under App_Data's
' show folder, packs that folder into zip project and bundle files, and keeps a bounded undo
' history of XML snapshots. Each save method builds its section into a StringBuilder buffer,
' writes it to disk and caches the text. The matching Load method parses either the file or a
' passed snapshot with a forward-only XmlTextReader into the ShowData object graph. An undo entry
' pairs section types with snapshot strings; HandleUndo replays them through the Load methods and
' rewrites the files without recording new entries. Groups must be loaded before the cues and
' palettes that refer to them, and LoadGroups must have run before HandleUndo can reload groups.
Imports System.Collections.ObjectModel
Imports System.IO
Imports System.Xml

Public Class FileIO
    ''' <summary>
    ''' Shared show model that every build method reads from and every load method fills; set by the
    ''' constructor.
    ''' </summary>
    Public showManager As ShowData
    ''' <summary>
    ''' Captured by LoadGroups so HandleUndo can reload groups later without being passed them
    ''' again; Nothing until LoadGroups has run once.
    ''' </summary>
    Private Effects As effectContainer
    Private OutputData As Output

    ''' <summary>
    ''' Tags which XML section an undo snapshot restores. none is only returned to callers, to say
    ''' nothing was applied.
    ''' </summary>
    Enum saveType
        group = 0
        palette = 1
        cue = 2
        audio = 3
        ui = 4
        none = 5
    End Enum

    ''' <summary>
    ''' One history step. types and data are parallel lists, where data(i) is the XML to restore for
    ''' section types(i). index is the running undoCount when the entry was made, and description is
    ''' what getUndoList shows.
    ''' </summary>
    Private Structure undoData
        Public id As Guid
        Public description As String
        Public types As List(Of saveType)
        Public data As List(Of String)
        Public index As Integer
    End Structure

    ''' <summary>
    ''' Per-section buffers holding the last XML built or loaded. The single-section save methods
    ''' hand this text to updateUndo as the pre-change state, so it must match the show before the
    ''' next save.
    ''' </summary>
    Private CueSave As New Text.StringBuilder
    Private GroupSave As New Text.StringBuilder
    Private PaletteSave As New Text.StringBuilder
    Private AudioSave As New Text.StringBuilder
    Private InterfaceSave As New Text.StringBuilder

    ''' <summary>
    ''' Set by convertCues or convertPalettes after old-format data was upgraded; the loaders then
    ''' write the file back in the current format.
    ''' </summary>
    Public ShowUpdated As Boolean = False

    Private projectPath As String
    Private currentState As Guid
    ''' <summary>
    ''' undoIndex is the 1-based position of the applied entry: 0 means none, and k means undoList(k
    ''' - 1) is current. undoCount only grows (clearUndo leaves it) and stamps each new entry.
    ''' </summary>
    Private undoIndex As Integer
    Private undoCount As Integer
    ''' <summary>
    ''' History cap. When a 31st entry is added, AddUndo drops the oldest.
    ''' </summary>
    Private maxUndos As Integer = 30

    Private undoList As New List(Of undoData)

    ''' <summary>
    ''' Last written or loaded XML per section. save(...) passes these to updateUndo as the
    ''' pre-change state, rather than the buffers, because each section save overwrites its buffer.
    ''' </summary>
    Private cachedCues As String = ""
    Private cachedGroups As String = ""
    Private cachedPalettes As String = ""
    Private cachedInterface As String = ""

    Public Sub New(ByVal sm As ShowData)
        showManager = sm
    End Sub

    Public Sub SetProjectPath(ByVal path As String)
        projectPath = path
    End Sub

    Public Function GetProjectPath() As String
        Return projectPath
    End Function

    ''' <summary>
    ''' Moves back one entry and reapplies it. Each entry restores the show as it stood right after
    ''' that step, so the first entry is the oldest state reachable, hence the stop at 1. Example:
    ''' after three saves undoIndex is 3; Undo sets it to 2 and applies undoList(1).
    ''' </summary>
    Public Function Undo() As List(Of saveType)
        If undoIndex > 1 Then
            undoIndex -= 1
            Return HandleUndo()
        Else
            Return New List(Of saveType) From {saveType.none}
        End If
    End Function

    ''' <summary>
    ''' Moves forward one entry while a later one exists. Example: with four entries and undoIndex
    ''' 2, Redo sets 3 and applies undoList(2). A fourth Redo at index 4 returns {none}.
    ''' </summary>
    Public Function Redo() As List(Of saveType)
        If undoIndex < undoList.Count Then
            undoIndex += 1
            Return HandleUndo()
        Else
            Return New List(Of saveType) From {saveType.none}
        End If
    End Function

    ''' <summary>
    ''' undoCount is not reset here, so entries made afterwards keep numbering on from the old
    ''' history.
    ''' </summary>
    Public Sub clearUndo()
        undoList.Clear()
        undoIndex = 0
    End Sub

    ''' <summary>
    ''' Applies undoList(undoIndex - 1). Each section is reloaded from its snapshot and then saved
    ''' again with skipUndo, so the files on disk match the restored state without adding history.
    ''' Returns the applied types so the caller knows what to refresh.
    ''' </summary>
    Public Function HandleUndo() As List(Of saveType)
        If undoIndex > 0 Then
            Dim item As undoData = undoList(undoIndex - 1)

            For i As Integer = 0 To item.types.Count - 1
                Select Case item.types(i)
                    Case saveType.group
                        ' Uses the effect container and output stored by the last LoadGroups call.
                        LoadGroups(Effects, OutputData, item.data(i))
                        saveGroups("", True)
                    Case saveType.cue
                        ' Reloads into the current cuelist's path. Passing data keeps LoadCues
                        ' from clearing the undo history being walked.
                        LoadCues(showManager.cues.path, item.data(i))
                        saveCues("", True)
                        ' Brings the cue manager's snapshots in line with the cue tree that was
                        ' just rebuilt.
                        showManager.cueManager.updateSnapshots(showManager.cues, True, True, True, True)
                    Case saveType.audio
                        ' The audio case loads with an empty path and does not save afterwards,
                        ' unlike the cue case.
                        LoadCues("", item.data(i))
                        showManager.cueManager.updateSnapshots(showManager.cues, True, True, True, True)
                    Case saveType.palette
                        LoadPalettes(item.data(i))
                        savePalettes("", True)
                    Case saveType.ui
                        loadInterface(item.data(i))
                        saveInterface("", True)
                End Select
            Next

            item = Nothing

            Dim undoString As String = ""
            For i As Integer = 0 To undoList.Count - 1
                If i = undoIndex - 1 Then
                    undoString += "*" + undoList(i).index.ToString + " " + undoList(i).types(0).ToString + "*" + vbCrLf
                Else
                    undoString += undoList(i).index.ToString + " " + undoList(i).types(0).ToString + vbCrLf
                End If
            Next

            ' The types list of the applied entry, including sections that updateUndo patched in
            ' after the entry was made.
            Return undoList(undoIndex - 1).types
        Else
            Return New List(Of saveType) From {saveType.none}
        End If
    End Function

    ''' <summary>
    ''' Records one section's post-save XML as a new entry. Any redo entries past undoIndex are
    ''' discarded first. Example: with 5 entries and undoIndex 3, indices 4 and 3 are removed, and
    ''' the new entry becomes the fourth with undoIndex 4.
    ''' </summary>
    Private Sub AddUndo(ByVal type As saveType, ByVal data As String, ByVal description As String)
        Dim d As undoData = Nothing
        d.id = Guid.NewGuid
        d.data = New List(Of String)
        d.data.Add(data)
        d.types = New List(Of saveType)
        d.types.Add(type)
        d.index = undoCount
        d.description = description

        If undoIndex < undoList.Count Then
            ' Removes from the end downward, so the indices still to be visited are not shifted by
            ' earlier removals.
            For i As Integer = undoList.Count - 1 To undoIndex Step -1
                undoList.RemoveAt(i)
            Next
        End If

        undoIndex += 1
        undoCount += 1
        undoList.Add(d)

        ' Dropping the oldest entry shifts every position down by one, so undoIndex is decremented
        ' to keep pointing at the entry just added.
        If undoList.Count > maxUndos Then
            undoIndex -= 1
            undoList.RemoveAt(0)
        End If
    End Sub

    ''' <summary>
    ''' Same truncation and cap as the single-section overload. The caller's lists are stored as the
    ''' entry's own lists, replacing the new ones made just before, so later changes to those lists
    ''' show in the entry.
    ''' </summary>
    Private Sub AddUndo(ByVal types As List(Of saveType), ByVal data As List(Of String), ByVal description As String)
        Dim d As undoData = Nothing
        d.id = Guid.NewGuid
        d.data = New List(Of String)
        d.data = data
        d.types = New List(Of saveType)
        d.types = types
        d.index = undoCount
        d.description = description

        If undoIndex < undoList.Count Then
            For i As Integer = undoList.Count - 1 To undoIndex Step -1
                undoList.RemoveAt(i)
            Next
        End If

        undoIndex += 1
        undoCount += 1
        undoList.Add(d)

        If undoList.Count > maxUndos Then
            undoIndex -= 1
            undoList.RemoveAt(0)
        End If
    End Sub

    ''' <summary>
    ''' Descriptions from the applied entry back to the oldest, newest first. Redo entries past
    ''' undoIndex are left out.
    ''' </summary>
    Public Function getUndoList() As List(Of String)
        Dim results As New List(Of String)
        For i As Integer = undoIndex - 1 To 0 Step -1
            results.Add(undoList(i).description)
        Next

        Return results
    End Function

    ''' <summary>
    ''' Undoes i + 1 steps, so index 0 in the getUndoList order undoes once. Steps past the oldest
    ''' entry return {none} and change nothing.
    ''' </summary>
    Public Sub listUndo(ByVal i As Integer)
        Dim result As New List(Of saveType)
        For index As Integer = 0 To i
            Undo()
        Next
    End Sub

    ''' <summary>
    ''' Does nothing while no project path is set. An existing project file is first renamed by
    ''' appending "1" (show.zip becomes show.zip1), deleting any older such copy. RenameFile takes a
    ''' bare name, hence GetFileName.
    ''' </summary>
    Public Sub SaveAsZipped()
        If projectPath <> "" Then
            If My.Computer.FileSystem.FileExists(projectPath) Then
                If My.Computer.FileSystem.FileExists(projectPath & 1) Then
                    My.Computer.FileSystem.DeleteFile(projectPath & 1)
                End If

                Dim name As String = Path.GetFileName(projectPath)
                My.Computer.FileSystem.RenameFile(projectPath, name & 1)
            End If

            ' The whole show folder is zipped, so the files must already be up to date on disk
            ' before this runs.
            Using zip1 As Ionic.Zip.ZipFile = New Ionic.Zip.ZipFile
                zip1.AddDirectory(Common.App_Data() & "show")
                zip1.Save(projectPath)
            End Using
        End If
    End Sub


    ''' <summary>
    ''' Restores a project zip into App_Data's show folder, overwriting existing files, then loads
    ''' it in the fixed order below.
    ''' </summary>
    Public Sub LoadZipped(ByVal ef As effectContainer, ByVal dmxOut As Output)

        Using zip1 As Ionic.Zip.ZipFile = Ionic.Zip.ZipFile.Read(projectPath)
            Dim e As Ionic.Zip.ZipEntry
            For Each e In zip1
                ' Entries whose resolved path would leave the show folder are skipped instead of
                ' extracted.
                If EntryStaysInFolder(Common.App_Data() & "show\", e.FileName) Then
                    e.Extract(Common.App_Data() & "show\", (Ionic.Zip.ExtractExistingFileAction.OverwriteSilently))
                End If
            Next
        End Using

        ' The cues keep only the attributes of the groups already loaded. CleanEmptyGroups runs
        ' only after both groups and palettes are in memory.
        LoadGroups(ef, dmxOut)
        showManager.loadShow()
        LoadPalettes()
        showManager.palettes.CleanEmptyGroups()
    End Sub

    ''' <summary>
    ''' True only if the entry, once joined to the folder and resolved, still lies inside it. The
    ''' trailing separator stops a sibling such as "show2" from passing a prefix test against
    ''' "show". Example: "../x.xml" resolves to App_Data\x.xml, which lacks the "show\" prefix and
    ''' is rejected.
    ''' </summary>
    Private Function EntryStaysInFolder(ByVal folder As String, ByVal entryName As String) As Boolean
        Dim basePath As String = Path.GetFullPath(folder)
        If Not basePath.EndsWith(Path.DirectorySeparatorChar.ToString) Then
            basePath &= Path.DirectorySeparatorChar
        End If
        ' Zip entry names use forward slashes; these are converted before combining so GetFullPath
        ' can collapse any ".." segments.
        Dim targetPath As String = Path.GetFullPath(Path.Combine(basePath, entryName.Replace("/", Path.DirectorySeparatorChar.ToString)))
        Return targetPath.StartsWith(basePath, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Copies the effects, profiles, addons and show folders into a temporary folder, zips it into
    ''' Backups under a timestamp name, and then deletes the temporary folder.
    ''' </summary>
    Public Sub SaveBackup()
        If Not My.Computer.FileSystem.DirectoryExists(Common.App_Data() & "Backups") Then
            My.Computer.FileSystem.CreateDirectory(Common.App_Data() & "Backups")
        End If

        Using zip1 As Ionic.Zip.ZipFile = New Ionic.Zip.ZipFile
            ' Removes a temporary folder left over from an earlier run, so CopyDirectory starts
            ' from empty.
            If My.Computer.FileSystem.DirectoryExists(Common.App_Data() & "backupTEMP") Then
                My.Computer.FileSystem.DeleteDirectory(Common.App_Data() & "backupTEMP", Microsoft.VisualBasic.FileIO.DeleteDirectoryOption.DeleteAllContents)
            End If

            My.Computer.FileSystem.CreateDirectory(Common.App_Data() & "backupTEMP")
            My.Computer.FileSystem.CopyDirectory(Common.App_Data() & "effects\", Common.App_Data() & "backupTEMP\Effects\")
            My.Computer.FileSystem.CopyDirectory(Common.App_Data() & "profiles\", Common.App_Data() & "backupTEMP\Profiles\")
            My.Computer.FileSystem.CopyDirectory(Common.App_Data() & "addons\", Common.App_Data() & "backupTEMP\Addons\")
            My.Computer.FileSystem.CopyDirectory(Common.App_Data() & "show\", Common.App_Data() & "backupTEMP\Show\")

            zip1.AddDirectory(Common.App_Data() & "backupTEMP")
            ' Colons and slashes from the current-culture date text cannot appear in file names,
            ' so they are replaced. Other cultures' date separators pass through unchanged.
            Dim path As String = Common.App_Data() & "Backups\" & Now.ToString().Replace(":", "_").Replace("/", "-") & ".zip"
            zip1.Save(path)
            My.Computer.FileSystem.DeleteDirectory(Common.App_Data() & "backupTEMP", Microsoft.VisualBasic.FileIO.DeleteDirectoryOption.DeleteAllContents)
        End Using

    End Sub

    ''' <summary>
    ''' Builds a self-contained zip at bundleName: the show folder plus a bundle subfolder holding
    ''' copies of every audio, effect and profile file the show uses. The file at projectPath is
    ''' rotated to a "1" copy the same way as in SaveAsZipped.
    ''' </summary>
    Public Sub BundleShow(ByVal bundleName As String)
        If bundleName <> "" Then

            If My.Computer.FileSystem.FileExists(projectPath) Then
                If My.Computer.FileSystem.FileExists(projectPath & 1) Then
                    My.Computer.FileSystem.DeleteFile(projectPath & 1)
                End If

                Dim name As String = Path.GetFileName(projectPath)
                My.Computer.FileSystem.RenameFile(projectPath, name & 1)
            End If

            Using zip1 As Ionic.Zip.ZipFile = New Ionic.Zip.ZipFile
                ' The bundle folder lives inside show so that zipping show takes it along. It is
                ' recreated empty each time and deleted again after saving.
                If My.Computer.FileSystem.DirectoryExists(Common.App_Data() + "show\bundle") Then
                    My.Computer.FileSystem.DeleteDirectory(Common.App_Data() + "show\bundle", Microsoft.VisualBasic.FileIO.DeleteDirectoryOption.DeleteAllContents)
                End If

                My.Computer.FileSystem.CreateDirectory(Common.App_Data() + "show\bundle")
                My.Computer.FileSystem.CreateDirectory(Common.App_Data() + "show\bundle\audio")
                My.Computer.FileSystem.CreateDirectory(Common.App_Data() + "show\bundle\profiles")
                My.Computer.FileSystem.CreateDirectory(Common.App_Data() + "show\bundle\effects")

                Dim audioFiles As List(Of String) = showManager.getAllAudioFiles()
                For Each audio In audioFiles
                    If My.Computer.FileSystem.FileExists(audio) Then
                        My.Computer.FileSystem.CopyFile(audio, Common.App_Data() + "show\bundle\audio\" + Path.GetFileName(audio), True)
                    End If

                    ' The waveform file sits beside the audio file and shares its base name.
                    ' Example: C:\a\song.mp3 gives C:\a\song.wfm.
                    Dim waveFile As String = Path.GetDirectoryName(audio) + "\" + Path.GetFileNameWithoutExtension(audio) + ".wfm"

                    If My.Computer.FileSystem.FileExists(waveFile) Then
                        My.Computer.FileSystem.CopyFile(waveFile, Common.App_Data() + "show\bundle\audio\" + Path.GetFileName(waveFile), True)
                    End If
                Next

                Dim effectFiles As List(Of String) = showManager.getAllEffectFiles()
                For Each effectFile In effectFiles
                    ' Effect names are relative to App_Data\effects, whereas profile names below
                    ' are relative to App_Data itself and carry their own folder.
                    My.Computer.FileSystem.CopyFile(Common.App_Data() + "effects\" + effectFile, Common.App_Data() + "show\bundle\effects\" + effectFile, True)
                Next

                Dim profileFiles As List(Of String) = showManager.getAllProfileFiles()
                For Each profileFile In profileFiles
                    My.Computer.FileSystem.CopyFile(Common.App_Data() + profileFile, Common.App_Data() + "show\bundle\" + profileFile, True)
                Next

                zip1.AddDirectory(Common.App_Data() & "show")
                zip1.Save(bundleName)
                My.Computer.FileSystem.DeleteDirectory(Common.App_Data() + "show\bundle", Microsoft.VisualBasic.FileIO.DeleteDirectoryOption.DeleteAllContents)
            End Using
        End If
    End Sub


    ''' <summary>
    ''' Restores a bundle: extracts it into show, copies its profiles, effects and audio back to
    ''' their places under App_Data, asks before overwriting existing ones, removes the bundle
    ''' folder, and loads the show.
    ''' </summary>
    Public Sub LoadBundled(ByVal ef As effectContainer, ByVal dmxOut As Output)
        Using zip1 As Ionic.Zip.ZipFile = Ionic.Zip.ZipFile.Read(projectPath)
            ' A zip without the bundle's three folders is no bundle: it is refused here, before
            ' anything is cleared or extracted.
            For Each folder In {"bundle/profiles/", "bundle/effects/", "bundle/audio/"}
                If Not zip1.ContainsEntry(folder) Then Throw New Ionic.Zip.BadReadException(folder & " is missing")
            Next
            ' Cuelists are deleted and undo is cleared once the bundle is read, before extraction,
            ' so only the bundle's cuelists remain, and a file that is no bundle leaves them.
            clearCuelists()
            Dim e As Ionic.Zip.ZipEntry
            For Each e In zip1
                If EntryStaysInFolder(Common.App_Data() & "show\", e.FileName) Then
                    e.Extract(Common.App_Data() & "show\", (Ionic.Zip.ExtractExistingFileAction.OverwriteSilently))
                End If
            Next
        End Using

        ' Searches subfolders too, so nested profile and effect folders keep their relative layout
        ' when copied out.
        Dim profiles As ReadOnlyCollection(Of String) = My.Computer.FileSystem.GetFiles(Common.App_Data() + "show\bundle\profiles\", Microsoft.VisualBasic.FileIO.SearchOption.SearchAllSubDirectories)
        Dim effectPaths As ReadOnlyCollection(Of String) = My.Computer.FileSystem.GetFiles(Common.App_Data() + "show\bundle\effects\", Microsoft.VisualBasic.FileIO.SearchOption.SearchAllSubDirectories)
        Dim audio As ReadOnlyCollection(Of String) = My.Computer.FileSystem.GetFiles(Common.App_Data() + "show\bundle\audio\", Microsoft.VisualBasic.FileIO.SearchOption.SearchAllSubDirectories)

        Dim target As String = Common.App_Data() + "show\bundle\"

        For Each prof In profiles

            ' Strips the App_Data\show\bundle\ prefix to get a path relative to App_Data. Example:
            ' ...\show\bundle\profiles\x\a.xml becomes App_Data\profiles\x\a.xml.
            Dim destination As String = Common.App_Data() + prof.Substring(target.Length, prof.Length - target.Length)
            If My.Computer.FileSystem.FileExists(destination) Then
                If MsgBox("The profile " + Path.GetFileNameWithoutExtension(destination) + " already exists, would you like to overwrite it?", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                    My.Computer.FileSystem.CopyFile(prof, destination, True)
                End If
            Else
                My.Computer.FileSystem.CopyFile(prof, destination, True)
            End If

        Next

        For Each effectFile In effectPaths
            Dim destination As String = Common.App_Data() + effectFile.Substring(target.Length, effectFile.Length - target.Length)

            If My.Computer.FileSystem.FileExists(destination) Then
                If MsgBox("The effect " + Path.GetFileNameWithoutExtension(destination) + " already exists, would you like to overwrite it?", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                    My.Computer.FileSystem.CopyFile(effectFile, destination, True)
                End If
            Else
                My.Computer.FileSystem.CopyFile(effectFile, destination, True)
            End If
        Next

        For Each audioFile In audio
            Dim destination As String = Common.App_Data() + audioFile.Substring(target.Length, audioFile.Length - target.Length)

            If My.Computer.FileSystem.FileExists(destination) Then
                If MsgBox("The audio file " + Path.GetFileNameWithoutExtension(destination) + " already exists, would you like to overwrite it?", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                    ' A failed overwrite of an existing audio file is ignored and the existing
                    ' file stays, for instance when the file is open elsewhere.
                    Try
                        My.Computer.FileSystem.CopyFile(audioFile, destination, True)
                    Catch

                    End Try
                End If
            Else
                My.Computer.FileSystem.CopyFile(audioFile, destination, True)
            End If
        Next


        ' Deleted before loading, so the bundle copies never end up in a later save or zip of the
        ' show folder.
        My.Computer.FileSystem.DeleteDirectory(Common.App_Data() + "show\bundle", Microsoft.VisualBasic.FileIO.DeleteDirectoryOption.DeleteAllContents)

        LoadGroups(ef, dmxOut)
        showManager.loadShow()
        LoadPalettes()
        showManager.palettes.CleanEmptyGroups()
    End Sub

    ''' <summary>
    ''' Rebuilds groups.xml. updateUndo runs before the rebuild so that the current entry receives
    ''' the old GroupSave text; AddUndo runs after it with the new text. With skipUndo, only the
    ''' file and the caches change.
    ''' </summary>
    Public Sub saveGroups(ByVal description As String, Optional ByVal skipUndo As Boolean = False)
        If Not skipUndo Then
            updateUndo(saveType.group, GroupSave.ToString)
        End If
        GroupSave.Clear()

        GroupSave.AppendLine("<groupData>")
        GroupSave.AppendLine("<version>" + Common.versionNum.ToString + "</version>")
        ' Groups are written before submasters, because LoadGroups resolves submaster pairs by
        ' looking up group IDs among groups already parsed.
        buildGroupSave(showManager.groups, GroupSave)
        buildSubmasterSave(GroupSave)
        buildGroupShortcutSave(GroupSave)
        GroupSave.AppendLine("</groupData>")
        My.Computer.FileSystem.WriteAllText(Common.App_Data() & "show\groups.xml", GroupSave.ToString, False)
        cachedGroups = GroupSave.ToString

        If Not skipUndo Then
            AddUndo(saveType.group, GroupSave.ToString, description)
        End If
    End Sub

    ''' <summary>
    ''' Writes each submaster's slot, name, level and group/value pairs. Pairs whose group is
    ''' Nothing are skipped, so the file names only existing groups.
    ''' </summary>
    Private Sub buildSubmasterSave(ByVal s As Text.StringBuilder)
        'Build Submasters
        s.AppendLine("<submasters>")
        For i As Integer = 0 To showManager.getSubmasterCount() - 1
            Dim sub1 As Submaster = showManager.getSubmaster(i)
            s.AppendLine("<submaster>")
            s.AppendLine("<subSlot>" + sub1.slot.ToString + "</subSlot>")
            s.AppendLine("<subName>" + System.Security.SecurityElement.Escape(sub1.name) + "</subName>")
            s.AppendLine("<subPercent>" + sub1.value.ToString + "</subPercent>")
            s.AppendLine("<subGroupValues>")

            For Each p As groupValuePair In sub1.getGroupValues
                If p.Group IsNot Nothing Then
                    s.AppendLine("<subValuePair>")
                    s.AppendLine("<subPairGroup>" + p.Group.getID().ToString + "</subPairGroup>")
                    s.AppendLine("<subPairValue>" + p.Value.ToString + "</subPairValue>")
                    s.AppendLine("</subValuePair>")
                End If
            Next

            s.AppendLine("</subGroupValues>")
            s.AppendLine("</submaster>")
        Next
        s.AppendLine("</submasters>")
    End Sub

    ''' <summary>
    ''' Writes each shortcut's index and its group IDs. LoadGroups replaces any loaded shortcut with
    ''' the same index.
    ''' </summary>
    Private Sub buildGroupShortcutSave(ByVal s As Text.StringBuilder)
        s.AppendLine("<shortcuts>")
        For Each shortcut In showManager.groupShortcuts
            s.AppendLine("<shortcut>")
            s.AppendLine("<shortcutIndex>" & shortcut.index & "</shortcutIndex>")

            s.AppendLine("<shortcutGroups>")
            For Each groupid In shortcut.groups
                s.AppendLine("<shortcutGroup>" & groupid.ToString & "</shortcutGroup>")
            Next
            s.AppendLine("</shortcutGroups>")

            s.AppendLine("</shortcut>")
        Next
        s.AppendLine("</shortcuts>")
    End Sub

    ''' <summary>
    ''' Writes the group tree depth-first, with children nested inside their parent's element.
    ''' LoadGroups rebuilds the tree from that nesting, and the outermost element is the root group
    ''' itself.
    ''' </summary>
    Private Sub buildGroupSave(ByVal g As Group, ByVal s As Text.StringBuilder)
        s.AppendLine("<group>")
        s.AppendLine("<id>" + g.getID().ToString() + "</id>")
        s.AppendLine("<name>" + System.Security.SecurityElement.Escape(g.getName()) + "</name>")

        Dim prof As Profile = g.getProfile

        If Not IsNothing(prof) Then
            s.AppendLine("<profile>" + System.Security.SecurityElement.Escape(prof.getPath()) + "</profile>")
        Else
            s.AppendLine("<profile></profile>")
        End If

        If Not IsNothing(prof) Then
            Dim addresses As List(Of Valnevo.Output.UniverseAddress) = prof.getAddressList()

            ' Address comes before universe for each pair, because the loader adds a pair to the
            ' profile when it reads the universe text.
            For Each a As Valnevo.Output.UniverseAddress In addresses
                s.AppendLine("<address>" + a.Address.ToString + "</address>")
                s.AppendLine("<universe>" + a.Universe.ToString + "</universe>")
            Next

            s.AppendLine("<patched>" + prof.isPatched.ToString + "</patched>")
            s.AppendLine("<invertPan>" + prof.invertPan.ToString + "</invertPan>")
            s.AppendLine("<invertTilt>" + prof.invertTilt.ToString + "</invertTilt>")
        Else
            ' An empty element produces no text node, so the loader adds no address for a group
            ' without a profile.
            s.AppendLine("<address></address>")
        End If

        For i As Integer = 0 To g.getChildCount() - 1 Step 1
            buildGroupSave(g.getChild(i), s)
        Next
        s.AppendLine("</group>")
    End Sub

    ''' <summary>
    ''' Saves several sections as a single undo step. For each chosen section the cached pre-change
    ''' text is first patched into the current entry, the section is then rewritten without undo,
    ''' and its new text is collected. One entry holding all of them is added at the end.
    ''' </summary>
    Public Sub save(ByVal bCues As Boolean, ByVal bGroups As Boolean, ByVal bAudio As Boolean, ByVal bPalettes As Boolean, ByVal bInterface As Boolean, ByVal description As String)
        Dim types As New List(Of saveType)
        Dim data As New List(Of String)

        If bGroups Then
            updateUndo(saveType.group, cachedGroups.ToString)
            saveGroups(description, True)
            types.Add(saveType.group)
            data.Add(GroupSave.ToString)
            cachedGroups = GroupSave.ToString
            ' Group changes always resave the interface as well, so the ui section is recorded
            ' alongside groups.
            bInterface = True
        End If

        ' Cues and audio share the cue file, so either flag records a single cue snapshot.
        If bCues Or bAudio Then
            updateUndo(saveType.cue, cachedCues.ToString)
            saveCues(description, True)
            types.Add(saveType.cue)
            data.Add(CueSave.ToString)
            cachedCues = CueSave.ToString
        End If

        If bPalettes Then
            updateUndo(saveType.palette, cachedPalettes.ToString)
            savePalettes(description, True)
            types.Add(saveType.palette)
            data.Add(PaletteSave.ToString)
            cachedPalettes = PaletteSave.ToString
        End If

        ' Order of types is group, cue, palette, ui, and HandleUndo replays them in that order, so
        ' groups are restored before the sections that refer to them. Example: save(True, False,
        ' False, False, False, "x") records {group, ui}.
        If bInterface Then
            updateUndo(saveType.ui, cachedInterface.ToString)
            saveInterface(description, True)
            types.Add(saveType.ui)
            data.Add(InterfaceSave.ToString)
            cachedInterface = InterfaceSave.ToString
        End If

        AddUndo(types, data, description)
    End Sub

    ''' <summary>
    ''' Rebuilds the current cuelist's file in show\cues, named by the cue tree's path. Undo
    ''' handling follows the same pre/post order as saveGroups.
    ''' </summary>
    Public Sub saveCues(ByVal description As String, Optional ByVal skipUndo As Boolean = False)
        If Not skipUndo Then
            updateUndo(saveType.cue, CueSave.ToString)
        End If

        CueSave.Clear()

        buildCueSave(showManager.cues, showManager.audioTracks, CueSave)
        My.Computer.FileSystem.WriteAllText(Common.App_Data() & "show\cues\" & showManager.cues.path, CueSave.ToString, False)
        cachedCues = CueSave.ToString
        If Not skipUndo Then
            AddUndo(saveType.cue, CueSave.ToString, description)
        End If
    End Sub

    ''' <summary>
    ''' Adds a section's pre-change snapshot to the applied entry, but only if that entry has no
    ''' snapshot of the section yet. The entry can then restore every section touched later exactly
    ''' as it stood at that step. Does nothing when no entry is applied.
    ''' </summary>
    Private Sub updateUndo(ByVal type As saveType, ByVal data As String)
        If undoIndex > 0 Then
            If Not undoList(undoIndex - 1).types.Contains(type) Then
                ' Groups go to the front so that HandleUndo reloads them before the cues and
                ' palettes that reference them.
                If type = saveType.group Then
                    undoList(undoIndex - 1).types.Insert(0, type)
                    undoList(undoIndex - 1).data.Insert(0, data)
                Else
                    undoList(undoIndex - 1).types.Add(type)
                    undoList(undoIndex - 1).data.Add(data)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Writes the current cuelist to any path. CueSave is overwritten, but the caches and undo
    ''' history are not touched.
    ''' </summary>
    Public Sub exportCues(ByVal path As String)
        CueSave.Clear()
        buildCueSave(showManager.cues, showManager.audioTracks, CueSave)
        My.Computer.FileSystem.WriteAllText(path, CueSave.ToString, False)
    End Sub

    ''' <summary>
    ''' The header (version, beat settings, path) is read from showManager.cues and not from c; c
    ''' only supplies the cue tree passed to buildCueOutput.
    ''' </summary>
    Private Sub buildCueSave(ByVal c As Cue, ByVal a As List(Of AudioProvider), ByVal s As Text.StringBuilder)
        s.AppendLine("<cueData>")
        s.AppendLine("<version>" + Common.versionNum.ToString + "</version>")
        s.AppendLine("<beatsEnabled>" + CStr(CInt(showManager.cues.beatsEnabled)) + "</beatsEnabled>")
        s.AppendLine("<bpm>" + showManager.cues.BPM.ToString + "</bpm>")
        s.AppendLine("<beatsPerMeasure>" + showManager.cues.BeatsPerMeasure.ToString + "</beatsPerMeasure>")
        s.AppendLine("<cuelistPath>" + System.Security.SecurityElement.Escape(showManager.cues.path) + "</cuelistPath>")
        buildCueOutput(c, s)
        s.AppendLine("<audioList>")
        For Each audio As AudioProvider In a
            s.AppendLine("<audio>")
            s.AppendLine("<path>" + System.Security.SecurityElement.Escape(audio.filePath) + "</path>")
            s.AppendLine("<audioIn>" + audio.getIn.ToString + "</audioIn>")
            ' audioOut holds the provider's length, and LoadCues passes it back to setLength.
            s.AppendLine("<audioOut>" + audio.getLength().ToString + "</audioOut>")
            s.AppendLine("<offset>" + audio.getOffset().ToString + "</offset>")
            s.AppendLine("</audio>")
        Next
        s.AppendLine("</audioList>")

        s.AppendLine("<markerList>")
        ' Each marker appends its own XML, which LoadCues reads as markerType, markerTime,
        ' markerRelative, variable name/value pairs and a closing markerData.
        For Each m In showManager.markers
            m.getSaveData(s)
        Next
        s.AppendLine("</markerList>")

        s.AppendLine("</cueData>")
    End Sub

    ''' <summary>
    ''' Writes one cue with its timing, tracking data, effects and kill list, then recurses into its
    ''' children, so the nesting in the file mirrors the cue tree.
    ''' </summary>
    Private Sub buildCueOutput(ByVal c As Cue, ByVal s As Text.StringBuilder)
        s.AppendLine("<cue>")
        s.AppendLine("<id>" + c.getID().ToString() + "</id>")
        s.AppendLine("<name>" + System.Security.SecurityElement.Escape(c.getName()) + "</name>")

        s.AppendLine("<startTime>" + c.getStartTime(True).ToString + "</startTime>")
        s.AppendLine("<cueType>" + CType(c.getCueType, Integer).ToString + "</cueType>")
        s.AppendLine("<length>" + c.getLength.ToString + "</length>")
        s.AppendLine("<fadeIn>" + c.getFadeIn.ToString + "</fadeIn>")
        s.AppendLine("<fadeOut>" + c.getFadeOut.ToString + "</fadeOut>")


        s.AppendLine("<tracking>")
        Dim trackingData As List(Of GroupData) = c.getTrackingData()
        For Each t As GroupData In trackingData

            Dim attrList As AttributeList = t.attributes
            s.AppendLine("<trackingGroup>")
            s.AppendLine("<groupID>" + t.groupID.ToString + "</groupID>")
            s.AppendLine("<palettes>")

            For Each p As Guid In t.palettes
                s.AppendLine("<paletteID>" + p.ToString + "</paletteID>")
            Next

            s.AppendLine("</palettes>")

            For i As Integer = 0 To attrList.getAttributeCount - 1
                ' Spaces in registry names become underscores so they can serve as XML element
                ' names. LoadCues matches closing tags against the registry names with the same
                ' replacement.
                Dim type As String = AttributeRegistry.getName(attrList.getAttributeByIndex(i).type).Replace(" ", "_")
                ' Only attributes marked as tracked are written; the rest of the group's attribute
                ' list is left out of the file.
                If attrList.getAttributeByIndex(i).track = True Then
                    makeGroupString(type, attrList.getAttributeByIndex(i).values, attrList.getAttributeByIndex(i).paletteID, s)
                End If
            Next

            s.AppendLine("</trackingGroup>")
            attrList = Nothing
        Next
        s.AppendLine("</tracking>")

        s.AppendLine("<effects>")
        Dim cueEffects As List(Of EffectData) = c.getEffects()
        For Each e As EffectData In cueEffects
            s.AppendLine("<effect>")
            s.AppendLine("<effectName>" + System.Security.SecurityElement.Escape(e.name) + "</effectName>")
            s.AppendLine("<effectID>" + e.id.ToString + "</effectID>")
            s.AppendLine("<effectFadeIn>" + e.fadeIn.ToString + "</effectFadeIn>")
            s.AppendLine("<effectFadeOut>" + e.fadeOut.ToString + "</effectFadeOut>")
            s.AppendLine("<effectUseKeys>" + e.useKeyframes.ToString + "</effectUseKeys>")

            s.AppendLine("<effectPlaybackMode>" + CType(e.playbackMode, Integer).ToString + "</effectPlaybackMode>")
            s.AppendLine("<effectAggregationType>" + CType(e.aggregationType, Integer).ToString + "</effectAggregationType>")
            s.AppendLine("<effectAggregationValue>" + e.aggregationValue.ToString + "</effectAggregationValue>")



            s.AppendLine("<parentGroups>")
            For Each childGroups As Guid In e.originalGroups
                s.AppendLine("<parentGroup>" + childGroups.ToString() + "</parentGroup>")
            Next
            s.AppendLine("</parentGroups>")

            s.AppendLine("<childGroups>")
            For Each childGroups As Guid In e.subGroups
                s.AppendLine("<childGroup>" + childGroups.ToString() + "</childGroup>")
            Next
            s.AppendLine("</childGroups>")

            s.AppendLine("<controls>")
            For Each c2 In e.controls
                s.AppendLine("<control>")
                s.AppendLine("<controlName>" + System.Security.SecurityElement.Escape(c2.Name) + "</controlName>")
                s.AppendLine("<controlValue>" + c2.Value.ToString + "</controlValue>")
                s.AppendLine("<controlType>" + CType(c2.type, Integer).ToString + "</controlType>")
                s.AppendLine("</control>")
            Next
            s.AppendLine("</controls>")

            ' The keyframes element is written only when the list exists. On load, an effect
            ' without it keeps whatever keyframes the new EffectData starts with.
            If e.keyframes IsNot Nothing Then
                s.AppendLine("<keyframes>")
                For Each k As effectKeyframe In e.keyframes
                    s.AppendLine("<keyframe>")
                    s.AppendLine("<keyTime>" + k.keyTime.ToString + "</keyTime>")
                    For Each c2 In k.controls
                        s.AppendLine("<keySettings>")
                        s.AppendLine("<keySettingName>" + System.Security.SecurityElement.Escape(c2.Name) + "</keySettingName>")
                        s.AppendLine("<keySettingValue>" + c2.Value.ToString + "</keySettingValue>")
                        s.AppendLine("</keySettings>")
                    Next

                    s.AppendLine("</keyframe>")
                Next
                s.AppendLine("</keyframes>")
            End If

            s.AppendLine("</effect>")
        Next
        s.AppendLine("</effects>")

        Dim effectKillCommands As List(Of Guid) = c.getKillEffects()
        s.AppendLine("<killEffects>")
        For Each killcommand As Guid In effectKillCommands
            s.AppendLine("<killID>" + killcommand.ToString() + "</killID>")
        Next
        s.AppendLine("</killEffects>")

        ' Children follow all of this cue's own elements, so the loader has finished the parent's
        ' data before it descends.
        For i As Integer = 0 To c.getChildCount() - 1
            buildCueOutput(c.getChild(i), s)
        Next

        s.AppendLine("</cue>")
    End Sub

    ''' <summary>
    ''' Writes one attribute's keyframes (value and time) and its palette link. An empty Guid is
    ''' written as an empty element, which gives the loader no text, so the palette ID is left
    ''' unset.
    ''' </summary>
    Private Sub makeGroupString(ByVal Name As String, ByVal keys As List(Of AttributeData.keyframe), ByVal palette As Guid, ByVal s As Text.StringBuilder)
        s.AppendLine("<" + Name + ">")
        s.AppendLine("<attrKeys>")
        For i As Integer = 0 To keys.Count - 1
            s.AppendLine("<key>")
            s.AppendLine("<attrKeyValue>" + keys(i).value.ToString() + "</attrKeyValue>")
            s.AppendLine("<attrKeyTime>" + keys(i).time.ToString() + "</attrKeyTime>")
            s.AppendLine("</key>")
        Next
        s.AppendLine("</attrKeys>")
        If palette <> Guid.Empty Then
            s.AppendLine("<attrPalette>" + palette.ToString + "</attrPalette>")
        Else
            s.AppendLine("<attrPalette></attrPalette>")
        End If
        s.AppendLine("</" + Name + ">")
    End Sub

    ''' <summary>
    ''' Rebuilds palettes.xml with the same pre/post undo order as saveGroups.
    ''' </summary>
    Public Sub savePalettes(ByVal description As String, Optional ByVal skipUndo As Boolean = False)
        If Not skipUndo Then
            updateUndo(saveType.palette, PaletteSave.ToString)
        End If
        PaletteSave.Clear()

        buildPaletteSave(showManager.palettes, PaletteSave)
        My.Computer.FileSystem.WriteAllText(Common.App_Data() & "show\palettes.xml", PaletteSave.ToString, False)
        cachedPalettes = PaletteSave.ToString
        If Not skipUndo Then
            AddUndo(saveType.palette, PaletteSave.ToString, description)
        End If
    End Sub

    Private Sub buildPaletteSave(ByVal p As PaletteManager, ByVal s As Text.StringBuilder)
        s.AppendLine("<paletteList>")
        s.AppendLine("<version>" + Common.versionNum.ToString + "</version>")
        Dim tempPalette As palette

        ' Reads showManager.palettes directly; the p argument is not consulted.
        For i As Integer = 0 To showManager.palettes.getPaletteCount - 1
            tempPalette = showManager.palettes.getPalette(i)
            s.AppendLine("<palette>")
            s.AppendLine("<name>" + System.Security.SecurityElement.Escape(tempPalette.Name) + "</name>")
            s.AppendLine("<paletteID>" + tempPalette.ID.ToString + "</paletteID>")
            For Each pal As paletteItem In tempPalette.paletteItems
                s.AppendLine("<paletteItem>")
                s.AppendLine("<name>" + System.Security.SecurityElement.Escape(pal.Name) + "</name>")
                s.AppendLine("<id>" + pal.ID.ToString + "</id>")
                s.AppendLine("<groupID>" + pal.GroupID.ToString + "</groupID>")
                ' The type is stored by registry name and mapped back with
                ' AttributeRegistry.getIndex on load. Files with numeric codes are converted by
                ' convertPalettes.
                s.AppendLine("<type>" + AttributeRegistry.getName(pal.Type) + "</type>")
                s.AppendLine("<value>" + pal.value.ToString + "</value>")
                s.AppendLine("</paletteItem>")
            Next
            s.AppendLine("</palette>")
        Next
        s.AppendLine("</paletteList>")
    End Sub

    ''' <summary>
    ''' Clears all palettes first, so a missing file or an exception leaves palettes empty or partly
    ''' loaded. A passed snapshot is used only if palettes.xml exists.
    ''' </summary>
    Public Sub LoadPalettes(Optional ByVal data As String = "")
        showManager.palettes.clearPalettes()

        Try
            If My.Computer.FileSystem.FileExists(Common.App_Data() + "show\palettes.xml") Then
                Dim s As String
                If data.Length = 0 Then
                    s = My.Computer.FileSystem.ReadAllText(Common.App_Data() & "show\palettes.xml")
                Else
                    s = data
                End If
                ' Keeps PaletteSave in step with the loaded file or applied snapshot, so the next
                ' save records it as the pre-save state.
                PaletteSave.Clear()
                PaletteSave.Append(s)
                cachedPalettes = s

                ' 9 is the length of "<version>". Example: "<version>2.1</version>" makes vStart
                ' point at "2", vEnd at the next "<", and the substring is "2.1".
                Dim vStart As Integer = s.IndexOf("<version>") + 9
                Dim vEnd As Integer = s.IndexOf("<", vStart)

                Dim version As Double
                ' Without a version tag the version stays 0, which marks the data as old format
                ' for convertPalettes. The string is converted to Double using the current
                ' culture.
                If s.IndexOf("<version>") > -1 Then
                    version = s.Substring(vStart, vEnd - vStart)
                End If


                s = convertPalettes(s, version)

                Dim objXmlTextReader As XmlTextReader = New XmlTextReader(New StringReader(s))


                objXmlTextReader.WhitespaceHandling = WhitespaceHandling.None
                objXmlTextReader.XmlResolver = Nothing

                Dim Stage As String = ""
                Dim listedPalette As palette = Nothing
                Dim tempPaletteItem As paletteItem = Nothing
                Dim isSubItem As Boolean = False
                'Load readers
                While (objXmlTextReader.Read())
                    ' Stage remembers the last opened element name; each text node is routed by
                    ' it.
                    If objXmlTextReader.IsStartElement Then
                        Stage = objXmlTextReader.Name
                    End If

                    If objXmlTextReader.NodeType = XmlNodeType.Text Then
                        If Stage = "name" Then
                            ' A paletteItem's own name element is ignored, because the item takes
                            ' its name from its palette when it is created.
                            If Not isSubItem Then
                                listedPalette.Name = objXmlTextReader.Value
                            End If
                        ElseIf Stage = "paletteID" Then
                            listedPalette.ID = New Guid(objXmlTextReader.Value)
                        ElseIf Stage = "id" Then
                            tempPaletteItem.ID = New Guid(objXmlTextReader.Value)
                        ElseIf Stage = "groupID" Then
                            tempPaletteItem.GroupID = New Guid(objXmlTextReader.Value)
                        ElseIf Stage = "type" Then
                            tempPaletteItem.Type = AttributeRegistry.getIndex(objXmlTextReader.Value)
                        ElseIf Stage = "value" Then
                            tempPaletteItem.value = objXmlTextReader.Value
                        End If
                    Else
                        If objXmlTextReader.IsStartElement Then
                            If objXmlTextReader.Name = "palette" Then
                                listedPalette = New palette(showManager)
                                showManager.palettes.addPalette(listedPalette)
                                isSubItem = False
                            ElseIf objXmlTextReader.Name = "paletteItem" Then
                                ' An item is created with the palette's name and attached at its
                                ' start element, so the id, groupID, type and value texts that
                                ' follow fill it in.
                                tempPaletteItem = New paletteItem(listedPalette.Name, listedPalette)
                                listedPalette.paletteItems.Add(tempPaletteItem)
                                isSubItem = True
                            End If
                        End If
                    End If
                End While
            End If
            ' Resaves upgraded data with undo enabled, so the conversion becomes an undo entry.
            If ShowUpdated Then
                savePalettes("", False)
            End If
        Catch ex As Exception
            Log.logError(ex.Message, ex.StackTrace)
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds the group tree, submasters and shortcuts from groups.xml or from a passed snapshot.
    ''' ef and dmxOut are kept for HandleUndo. Exceptions are logged, which leaves whatever had been
    ''' parsed up to that point.
    ''' </summary>
    Public Sub LoadGroups(ByVal ef As effectContainer, ByVal dmxOut As Output, Optional ByVal data As String = "")
        Try
            Effects = ef
            OutputData = dmxOut

            ' Shortcuts are cleared even if groups.xml is missing, while groups and submasters
            ' then stay as they were.
            showManager.groupShortcuts.Clear()

            If My.Computer.FileSystem.FileExists(Common.App_Data() & "show\groups.xml") Then
                Dim s As String

                If data.Length = 0 Then
                    s = My.Computer.FileSystem.ReadAllText(Common.App_Data() & "show\groups.xml")
                Else
                    s = data
                End If
                ' Keeps GroupSave in step with the loaded file or applied snapshot, so the next
                ' save records it as the pre-save state.
                GroupSave.Clear()
                GroupSave.Append(s)
                cachedGroups = s

                Dim objXmlTextReader As XmlTextReader = New XmlTextReader(New StringReader(s))
                objXmlTextReader.WhitespaceHandling = WhitespaceHandling.None
                objXmlTextReader.XmlResolver = Nothing

                Dim Stage As String = ""
                Dim current As Group = Nothing

                Dim currentParent As Group = showManager.groups
                Dim currentAddress As Output.UniverseAddress = Nothing

                ' True until the first group element. That element is the root, which is reused
                ' after its children are cleared, so outside references to showManager.groups stay
                ' valid.
                Dim newsubmaster As Boolean = True
                Dim attributesStarted As Boolean = False
                Dim trackingStarted As Boolean = False

                Dim currentSubmaster As Submaster = showManager.getSubmaster(0)
                Dim currentShortcut As ShowData.groupShortcut = Nothing

                Dim currentPairGroup As Group = Nothing
                Dim currentPairValue As Integer
                'Load readers
                While (objXmlTextReader.Read())
                    If objXmlTextReader.IsStartElement Then
                        Stage = objXmlTextReader.Name
                    End If

                    If objXmlTextReader.NodeType = XmlNodeType.Text Then

                        ' Inside attributes or tracking elements, a text node whose stage matches
                        ' a registry name on the current group sets that attribute. Inside
                        ' tracking it is set a second time with the third argument True.
                        If attributesStarted Or trackingStarted Then
                            Dim regList As List(Of Integer) = currentParent.getTypeList()
                            For i As Integer = 0 To regList.Count - 1 Step 1

                                If Stage = AttributeRegistry.getName(regList(i)) Then
                                    Stage.Replace("_", " ")
                                    currentParent.setSingleAttribute(regList(i), objXmlTextReader.Value, False, False)
                                    If attributesStarted Then
                                        Exit For
                                    Else
                                        currentParent.setSingleAttribute(regList(i), objXmlTextReader.Value, True, False)
                                        Exit For
                                    End If
                                End If
                            Next
                        End If

                        If Stage = "name" Then
                            currentParent.setName(objXmlTextReader.Value)
                        ElseIf Stage = "id" Then
                            currentParent.setID(New Guid(objXmlTextReader.Value))
                        ElseIf Stage = "profile" Then
                            currentParent.setProfile(New Profile(dmxOut, objXmlTextReader.Value))
                        ElseIf Stage = "address" Then
                            ' Address text is held until the following universe element. The pair
                            ' is added only when universe is numeric and the group has a profile.
                            currentAddress.Address = objXmlTextReader.Value
                        ElseIf Stage = "universe" Then
                            If IsNumeric(objXmlTextReader.Value) Then
                                currentAddress.Universe = objXmlTextReader.Value
                                If Not IsNothing(currentParent.getProfile) Then
                                    currentParent.getProfile.addAddress(currentAddress)
                                End If
                            End If
                        ElseIf Stage = "patched" Then
                            Dim prof As Profile = currentParent.getProfile

                            If Not IsNothing(prof) Then
                                prof.isPatched = CBool(objXmlTextReader.Value)
                            End If
                        ElseIf Stage = "invertPan" Then
                            Dim prof As Profile = currentParent.getProfile

                            If Not IsNothing(prof) Then
                                prof.invertPan = CBool(objXmlTextReader.Value)
                            End If
                        ElseIf Stage = "invertTilt" Then
                            Dim prof As Profile = currentParent.getProfile

                            If Not IsNothing(prof) Then
                                prof.invertTilt = CBool(objXmlTextReader.Value)
                            End If
                        ElseIf Stage = "subSlot" Then
                            ' subSlot selects the submaster by slot and clears it, so the name,
                            ' level and pairs that follow replace its old contents.
                            currentSubmaster = showManager.getSubmaster(objXmlTextReader.Value)
                            currentSubmaster.clear()
                        ElseIf Stage = "subName" Then
                            currentSubmaster.name = objXmlTextReader.Value
                        ElseIf Stage = "subPercent" Then
                            currentSubmaster.value = objXmlTextReader.Value
                        ElseIf Stage = "subPairGroup" Then
                            ' The group is found by ID among the groups already loaded. An unknown
                            ' ID gives Nothing, and the pair is then dropped at its end element.
                            currentPairGroup = showManager.groups.findByID(New Guid(objXmlTextReader.Value))
                        ElseIf Stage = "subPairValue" Then
                            currentPairValue = objXmlTextReader.Value
                        ElseIf Stage = "shortcutIndex" Then
                            currentShortcut.index = objXmlTextReader.Value
                        ElseIf Stage = "shortcutGroup" Then
                            currentShortcut.groups.Add(Guid.Parse(objXmlTextReader.Value))
                        End If

                    Else
                        If objXmlTextReader.IsStartElement Then
                            If objXmlTextReader.Name = "group" Then
                                If newsubmaster = True Then
                                    currentParent.clearChildren()
                                    newsubmaster = False
                                Else
                                    ' Every group after the root creates a child and descends into
                                    ' it; the matching end element climbs back through getParent.
                                    current = New Group("", ef)
                                    currentParent.addChild(current)
                                    currentParent = current
                                End If
                            ElseIf objXmlTextReader.Name = "attributes" Then
                                attributesStarted = True
                            ElseIf objXmlTextReader.Name = "tracking" Then
                                trackingStarted = True
                            ElseIf objXmlTextReader.Name = "shortcut" Then
                                If Not IsNothing(currentShortcut) Then
                                    currentShortcut.groups = New List(Of Guid)
                                End If
                            End If
                        Else
                            If Not objXmlTextReader.IsStartElement Then
                                If objXmlTextReader.Name = "group" Then
                                    currentParent = currentParent.getParent()
                                ElseIf objXmlTextReader.Name = "attributes" Then
                                    attributesStarted = False
                                ElseIf objXmlTextReader.Name = "tracking" Then
                                    trackingStarted = False
                                ElseIf objXmlTextReader.Name = "shortcut" Then
                                    ' At a shortcut's end, an existing shortcut with the same
                                    ' index is replaced, otherwise it is appended, so duplicate
                                    ' indexes in the file keep the last one.
                                    If Not IsNothing(currentShortcut) Then
                                        Dim existing As Boolean = False
                                        For i As Integer = 0 To showManager.groupShortcuts.Count - 1
                                            If showManager.groupShortcuts(i).index = currentShortcut.index Then
                                                showManager.groupShortcuts(i) = currentShortcut
                                                existing = True
                                            End If
                                        Next

                                        If Not existing Then
                                            showManager.groupShortcuts.Add(currentShortcut)
                                        End If
                                    End If

                                    currentShortcut = Nothing
                                ElseIf objXmlTextReader.Name = "subValuePair" Then
                                    If Not IsNothing(currentPairGroup) Then
                                        currentSubmaster.addGroupValue(New groupValuePair(currentPairGroup, currentPairValue))
                                        currentPairGroup = Nothing
                                    End If
                                End If
                            End If
                        End If

                    End If
                End While
            End If
        Catch ex As Exception
            Log.logError(ex.Message, ex.StackTrace)
        End Try
    End Sub

    ''' <summary>
    ''' Loads a cuelist from show\cues\path, or from a snapshot when data is given, into the show
    ''' slot named by the cuelist's path. If the file does not exist, the current cuelist is
    ''' emptied, renamed to path and saved, which is how a new cuelist file gets created.
    ''' </summary>
    Public Sub LoadCues(ByVal path As String, Optional ByVal data As String = "")
        Try
            showManager.ClearAudioTracks(showManager.audioTracks)
            ' A load from file begins a fresh history; snapshot replays pass data and keep the
            ' history.
            If data = "" Then
                clearUndo()
            End If


            If My.Computer.FileSystem.FileExists(Common.App_Data() & "show\cues\" & path) Then
                Dim s As String

                If data.Length = 0 Then
                    s = My.Computer.FileSystem.ReadAllText(Common.App_Data() & "show\cues\" & path)
                Else
                    s = data
                End If
                ' As in LoadGroups, the next save records this as the pre-save state.
                CueSave.Clear()
                CueSave.Append(s)
                cachedCues = s

                ' Same version detection as LoadPalettes. Version 0 triggers convertCues.
                Dim vStart As Integer = s.IndexOf("<version>") + 9
                Dim vEnd As Integer = s.IndexOf("<", vStart)

                Dim version As Double
                If s.IndexOf("<version>") > -1 Then
                    version = s.Substring(vStart, vEnd - vStart)
                End If

                s = convertCues(s, version)

                Dim objXmlTextReader As XmlTextReader = New XmlTextReader(New StringReader(s))
                objXmlTextReader.WhitespaceHandling = WhitespaceHandling.None
                objXmlTextReader.XmlResolver = Nothing

                Dim Stage As String = ""
                Dim current As Cue = Nothing
                Dim attrData As New AttributeData(-1)
                Dim currentGroup As GroupData = Nothing

                Dim trackingData As List(Of GroupData) = New List(Of GroupData)

                Dim EffectDataList As List(Of EffectData) = New List(Of EffectData)
                Dim eData As EffectData
                eData = New EffectData


                Dim parent As List(Of Guid) = New List(Of Guid)
                Dim child As List(Of Guid) = New List(Of Guid)

                Dim contolsList As List(Of EffectUI.uiElement) = New List(Of EffectUI.uiElement)
                Dim uiControl As EffectUI.uiElement = New EffectUI.uiElement

                Dim killList As List(Of Guid) = New List(Of Guid)

                Dim keyList As List(Of effectKeyframe) = New List(Of effectKeyframe)
                Dim key As New effectKeyframe
                Dim keyControl As EffectUI.uiElement = New EffectUI.uiElement

                Dim attributeKey As AttributeData.keyframe = New AttributeData.keyframe


                ' All parsed cues hang under this timeline, which replaces the slot's cue tree
                ' only after the whole file has been read.
                Dim timeLine As New Cue("Timeline")
                Dim workingCue As Cue = timeLine
                Dim firstItem As Boolean = True
                Dim tempMarker As CommandMarker = Nothing
                Dim markerVariables As New List(Of Container.nameValuePair)

                Dim audioPath As String = ""
                Dim audioin As String = ""
                Dim audioout As String = ""
                Dim audioOffset As String = ""

                workingCue.path = path
                Dim missingAudio As Boolean = False

                Dim audioCache As List(Of AudioProvider) = New List(Of AudioProvider)
                Dim markerCache As List(Of CommandMarker) = New List(Of CommandMarker)

                Dim registryList As List(Of Integer) = showManager.groups.getTypeList

                'Load readers
                While (objXmlTextReader.Read())
                    If objXmlTextReader.IsStartElement Then
                        Stage = objXmlTextReader.Name
                    End If


                    If objXmlTextReader.NodeType = XmlNodeType.Text Then
                        'create Cue attributes
                        If Stage = "name" Then : workingCue.setName(objXmlTextReader.Value)
                        ElseIf Stage = "id" Then : workingCue.setID(New Guid(objXmlTextReader.Value))
                        ElseIf Stage = "cuelistPath" Then

                            ' Only snapshots take the path stored in the XML; a file load keeps
                            ' the path argument set above.
                            If data <> "" Then
                                timeLine.path = objXmlTextReader.Value
                            End If

                        ElseIf Stage = "startTime" Then : workingCue.setStartTime(objXmlTextReader.Value, False)
                        ElseIf Stage = "cueType" Then : workingCue.setCueType(objXmlTextReader.Value)
                        ElseIf Stage = "length" Then : workingCue.setLength(objXmlTextReader.Value)
                        ElseIf Stage = "fadeIn" Then : workingCue.setFadeIn(objXmlTextReader.Value)
                        ElseIf Stage = "fadeOut" Then : workingCue.setFadeOut(objXmlTextReader.Value)
                            'create tracking groupData objects
                        ElseIf Stage = "groupID" Then : currentGroup.groupID = New Guid(objXmlTextReader.Value)
                        ElseIf Stage = "attrKeyValue" Then : attributeKey.value = objXmlTextReader.Value
                        ElseIf Stage = "attrKeyTime" Then : attributeKey.time = objXmlTextReader.Value
                        ElseIf Stage = "attrPalette" Then : attrData.paletteID = New Guid(objXmlTextReader.Value)
                        ElseIf Stage = "paletteID" Then : currentGroup.palettes.Add(New Guid(objXmlTextReader.Value))
                            'create effect data objects
                        ElseIf Stage = "effectName" Then : eData.name = objXmlTextReader.Value
                        ElseIf Stage = "effectID" Then : eData.id = New Guid(objXmlTextReader.Value)
                        ElseIf Stage = "effectFadeIn" Then : eData.fadeIn = CBool(objXmlTextReader.Value)
                        ElseIf Stage = "effectFadeOut" Then : eData.fadeOut = CBool(objXmlTextReader.Value)
                        ElseIf Stage = "effectPlaybackMode" Then : eData.playbackMode = CType(objXmlTextReader.Value, Effect.PlaybackModes)
                        ElseIf Stage = "effectAggregationType" Then : eData.aggregationType = CType(objXmlTextReader.Value, Effect.AggregationTypes)
                        ElseIf Stage = "effectAggregationValue" Then : eData.aggregationValue = CType(objXmlTextReader.Value, Integer)
                        ElseIf Stage = "effectUseKeys" Then : eData.useKeyframes = CBool(objXmlTextReader.Value)

                        ElseIf Stage = "parentGroup" Then : parent.Add(New Guid(objXmlTextReader.Value))
                        ElseIf Stage = "childGroup" Then : child.Add(New Guid(objXmlTextReader.Value))
                        ElseIf Stage = "controlName" Then : uiControl.Name = objXmlTextReader.Value
                        ElseIf Stage = "controlValue" Then : uiControl.Value = objXmlTextReader.Value
                        ElseIf Stage = "controlType" Then : uiControl.type = CType(objXmlTextReader.Value, EffectUI.uiType)
                        ElseIf Stage = "killID" Then : killList.Add(New Guid(objXmlTextReader.Value))
                        ElseIf Stage = "keyTime" Then : key.keyTime = objXmlTextReader.Value
                        ElseIf Stage = "keySettingName" Then : keyControl.Name = objXmlTextReader.Value
                        ElseIf Stage = "keySettingValue" Then : keyControl.Value = objXmlTextReader.Value
                            'Audio info
                        ElseIf Stage = "path" Then : audioPath = objXmlTextReader.Value
                        ElseIf Stage = "audioIn" Then : audioin = objXmlTextReader.Value
                        ElseIf Stage = "audioOut" Then : audioout = objXmlTextReader.Value
                        ElseIf Stage = "offset" Then : audioOffset = objXmlTextReader.Value
                            'Marker info
                        ElseIf Stage = "markerType" Then
                            ' Creates a marker of the matching type at time 0; the markerTime,
                            ' markerRelative and variable elements that follow fill it in.
                            Select Case CType(objXmlTextReader.Value, CommandMarker.markerTypes)
                                Case CommandMarker.markerTypes.goToTime : markerCache.Add(New GotoTimeMarker(0, showManager))
                                Case CommandMarker.markerTypes.pause : markerCache.Add(New PauseMarker(0, showManager))
                                Case CommandMarker.markerTypes.midiShowControl : markerCache.Add(New MidiShowControlMarker(0, showManager))
                                Case CommandMarker.markerTypes.label : markerCache.Add(New LabelMarker(0, showManager))
                                Case CommandMarker.markerTypes.loadCuelist : markerCache.Add(New LoadCuelistMarker(0, showManager))
                            End Select
                            tempMarker = markerCache(markerCache.Count - 1)
                        ElseIf Stage = "markerTime" Then : tempMarker.setTime(objXmlTextReader.Value)
                        ElseIf Stage = "markerRelative" Then : tempMarker.relativePositioning = CBool(objXmlTextReader.Value)
                        ElseIf Stage = "markerVarName" Then
                            Dim m As New Container.nameValuePair
                            m.name = objXmlTextReader.Value
                            markerVariables.Add(m)
                        ElseIf Stage = "markerVarValue" Then
                            ' A variable's value is written onto the pair added last by
                            ' markerVarName. Pairs are structures, so the updated copy is stored
                            ' back.
                            Dim m As Container.nameValuePair = markerVariables(markerVariables.Count - 1)
                            m.value = objXmlTextReader.Value
                            markerVariables(markerVariables.Count - 1) = m

                            'Load Beat Info
                        ElseIf Stage = "beatsEnabled" Then : workingCue.beatsEnabled = CBool(objXmlTextReader.Value)
                        ElseIf Stage = "bpm" Then : workingCue.BPM = CDbl(objXmlTextReader.Value)
                        ElseIf Stage = "beatsPerMeasure" Then : workingCue.BeatsPerMeasure = CInt(objXmlTextReader.Value)

                        End If
                    Else
                        If objXmlTextReader.IsStartElement Then
                            If objXmlTextReader.Name = "cue" Then
                                ' The first cue element is the root, whose values go onto the
                                ' timeline itself after its children are cleared. Each later cue
                                ' element creates a child and descends into it.
                                If firstItem Then
                                    workingCue.clearChildren()
                                    firstItem = False
                                Else
                                    current = New Cue("")
                                    workingCue.addChild(current)
                                    workingCue = current
                                End If
                            ElseIf objXmlTextReader.Name = "tracking" Then
                                trackingData = New List(Of GroupData)
                            ElseIf objXmlTextReader.Name = "trackingGroup" Then
                                currentGroup = New GroupData(New List(Of Integer), True)
                            ElseIf objXmlTextReader.Name = "effects" Then
                                EffectDataList = New List(Of EffectData)
                            ElseIf objXmlTextReader.Name = "effect" Then
                                ' Defaults are set at each effect start (Cluster, 1, no fades,
                                ' keyframes on), so files lacking these elements load with these
                                ' values.
                                eData = New EffectData
                                eData.aggregationType = Effect.AggregationTypes.Cluster
                                eData.aggregationValue = 1
                                eData.fadeIn = False
                                eData.fadeOut = False
                                eData.useKeyframes = True
                                eData.parentCue = current
                            ElseIf objXmlTextReader.Name = "parentGroups" Then
                                parent = New List(Of Guid)
                            ElseIf objXmlTextReader.Name = "childGroups" Then
                                child = New List(Of Guid)
                            ElseIf objXmlTextReader.Name = "controls" Then
                                contolsList = New List(Of EffectUI.uiElement)
                            ElseIf objXmlTextReader.Name = "control" Then
                                uiControl = New EffectUI.uiElement()
                            ElseIf objXmlTextReader.Name = "killEffects" Then
                                killList = New List(Of Guid)
                            ElseIf objXmlTextReader.Name = "keyframes" Then
                                keyList = New List(Of effectKeyframe)
                            ElseIf objXmlTextReader.Name = "keyframe" Then
                                key = New effectKeyframe
                                key.controls = New List(Of EffectUI.uiElement)
                            ElseIf objXmlTextReader.Name = "keySettings" Then
                                keyControl = New EffectUI.uiElement
                            ElseIf objXmlTextReader.Name = "key" Then
                                attributeKey = New AttributeData.keyframe
                            ElseIf objXmlTextReader.Name = "attrKeyFrames" Then
                                attrData.values = New List(Of AttributeData.keyframe)
                            End If
                        Else
                            If Not objXmlTextReader.IsStartElement Then
                                ' A closing tag that matches a registry name (spaces as
                                ' underscores) ends one tracked attribute. Its data is added to
                                ' the current group through buildTracking, and a fresh
                                ' AttributeData is started.
                                For i As Integer = 0 To registryList.Count - 1
                                    If objXmlTextReader.Name = AttributeRegistry.getName(registryList(i)).Replace(" ", "_") Then
                                        attrData.type = registryList(i)
                                        currentGroup.attributes.addAttribute(registryList(i))
                                        currentGroup = buildTracking(registryList(i), attrData, currentGroup)

                                        attrData = New AttributeData(-1)
                                    End If
                                Next

                                If objXmlTextReader.Name = "cue" Then
                                    workingCue = workingCue.getParent()
                                ElseIf objXmlTextReader.Name = "tracking" Then
                                    workingCue.setTrackingData(trackingData)
                                ElseIf objXmlTextReader.Name = "trackingGroup" Then
                                    ' A clone is stored, so the list holds its own copy of the
                                    ' group's data.
                                    trackingData.Add(currentGroup.Clone)
                                ElseIf objXmlTextReader.Name = "parentGroups" Then
                                    eData.originalGroups = parent
                                ElseIf objXmlTextReader.Name = "childGroups" Then
                                    eData.subGroups = child
                                ElseIf objXmlTextReader.Name = "control" Then
                                    contolsList.Add(uiControl)
                                ElseIf objXmlTextReader.Name = "controls" Then
                                    eData.controls = contolsList
                                ElseIf objXmlTextReader.Name = "effect" Then
                                    EffectDataList.Add(eData)
                                ElseIf objXmlTextReader.Name = "effects" Then
                                    ' Effects are attached, at the end of the effects element, to
                                    ' current, the cue most recently created.
                                    For Each e As EffectData In EffectDataList
                                        current.addEffect(e)
                                    Next
                                ElseIf objXmlTextReader.Name = "killEffects" Then
                                    workingCue.setKillEffects(killList)
                                ElseIf objXmlTextReader.Name = "keyframes" Then
                                    eData.keyframes = New List(Of effectKeyframe)
                                    For i As Integer = 0 To keyList.Count - 1
                                        eData.keyframes.Add(keyList(i))
                                    Next
                                ElseIf objXmlTextReader.Name = "keyframe" Then
                                    keyList.Add(key)
                                ElseIf objXmlTextReader.Name = "keySettings" Then
                                    key.controls.Add(keyControl)
                                ElseIf objXmlTextReader.Name = "key" Then
                                    ' Each attribute key receives a new ID on every load; IDs are
                                    ' not stored in the file.
                                    attributeKey.id = Guid.NewGuid
                                    attrData.values.Add(attributeKey)
                                End If

                                If objXmlTextReader.Name = "markerData" Then
                                    tempMarker.setState(markerVariables)
                                    markerVariables.Clear()
                                End If

                                'Add audio
                                If objXmlTextReader.Name = "audio" Then
                                    ' Audio path lookup order: the stored path, then the same file
                                    ' name in App_Data\audio (where LoadBundled places bundled
                                    ' audio), then a file chosen by the user. If the user declines
                                    ' or cancels, the track is dropped.
                                    If Not My.Computer.FileSystem.FileExists(audioPath) Then
                                        Dim filename As String = System.IO.Path.GetFileName(audioPath)
                                        If My.Computer.FileSystem.FileExists(Common.App_Data() & "audio\" & filename) Then
                                            audioPath = Common.App_Data() & "audio\" & filename
                                            Dim provider As CSCoreAudioProvider = New CSCoreAudioProvider(audioPath, showManager, 0)
                                            provider.setIn(CDbl(audioin))
                                            provider.setLength(CDbl(audioout))
                                            provider.setOffset(CDbl(audioOffset))
                                            audioCache.Add(provider)
                                        Else
                                            ' The display name is the text after the last
                                            ' backslash of the stored path.
                                            Dim filename2 As String = audioPath.Split("\")(audioPath.Split("\").Count - 1)
                                            If MsgBox("Audio File: " + filename2 + " not found" + vbCrLf + path + vbCrLf + vbCrLf + "Would you like to locate this file?", MsgBoxStyle.YesNoCancel) = MsgBoxResult.Yes Then
                                                Dim ofd As OpenFileDialog = New OpenFileDialog()
                                                ofd.Filter = "Audio Files|*.mp3;*.wav;*.wma;*.flac;*.aac;*.ac3|MP3 (*.mp3)|*.mp3|" + _
                                                                    "Wave (*.wav)|*.wav|" + _
                                                                    "Windows Media Audio (*.wma)|*.wma|" + _
                                                                    "Free Lossless Audio Codec (*.flac)|*.flac|" + _
                                                                    "Advanced Audio Coding (*.aac)|*.aac|" + _
                                                                    "Dolby AC-3 (*.ac3)|*.ac3"

                                                If ofd.ShowDialog = DialogResult.OK Then

                                                    audioPath = ofd.FileName
                                                    Dim provider As CSCoreAudioProvider = New CSCoreAudioProvider(audioPath, showManager, 0)
                                                    provider.setIn(CDbl(audioin))
                                                    provider.setLength(CDbl(audioout))
                                                    provider.setOffset(CDbl(audioOffset))
                                                    audioCache.Add(provider)
                                                    ' Picking a new file marks the cuelist for resaving,
                                                    ' so the new path is stored.
                                                    missingAudio = True
                                                End If
                                            End If

                                        End If
                                    Else
                                        Dim provider As CSCoreAudioProvider = New CSCoreAudioProvider(audioPath, showManager, 0)
                                        provider.setIn(CDbl(audioin))
                                        provider.setLength(CDbl(audioout))
                                        provider.setOffset(CDbl(audioOffset))
                                        audioCache.Add(provider)
                                    End If
                                End If
                            End If
                        End If
                    End If
                End While

                ' Selects the show slot whose name matches the cuelist path and installs the
                ' parsed timeline, audio tracks and markers in it.
                showManager.setIndexByName(timeLine.path)
                showManager.data(showManager.index).cues = timeLine

                showManager.ClearAudioTracks(showManager.audioTracks)
                showManager.data(showManager.index).audio = audioCache

                showManager.markers.Clear()
                showManager.data(showManager.index).markers = markerCache

                If ShowUpdated Then
                    missingAudio = True
                End If

                ' Resaves without an undo entry when audio was relocated or the data was upgraded.
                If missingAudio Then
                    saveCues("", True)
                End If
            Else
                showManager.cues.path = path
                showManager.cues.removeChildren()

                showManager.ClearAudioTracks(showManager.audioTracks)

                saveCues("", True)
            End If
        Catch ex As Exception
            Log.logError(ex.Message, ex.StackTrace)
        End Try
    End Sub

    ''' <summary>
    ''' For version 0 data, renames old lower-case attribute tags, opening and closing alike, to the
    ''' registry names with underscores that buildCueOutput now writes, and sets ShowUpdated so that
    ''' LoadCues resaves. Other versions pass through unchanged.
    ''' </summary>
    Private Function convertCues(ByVal data As String, ByVal cueVersion As Double) As String
        If cueVersion = 0 Then
            data = data.Replace("<intensity>", "<Intensity>")
            data = data.Replace("<pan>", "<Pan>")
            data = data.Replace("<tilt>", "<Tilt>")
            data = data.Replace("<colorRed>", "<Color_Red>")
            data = data.Replace("<colorGreen>", "<Color_Green>")
            data = data.Replace("<colorBlue>", "<Color_Blue>")
            data = data.Replace("<colorWheel_Secondary>", "<Color_Wheel_Secondary>")
            data = data.Replace("<strobe>", "<Strobe>")
            data = data.Replace("<gobo>", "<Gobo>")
            data = data.Replace("<gobo_Rotate>", "<Gobo_Rotate>")
            data = data.Replace("<gobo_Secondary>", "<Gobo_Secondary>")
            data = data.Replace("<prism>", "<Prism>")
            data = data.Replace("<prism_Rotate>", "<Prism_Rotate>")
            data = data.Replace("<focus>", "<Focus>")
            data = data.Replace("<beam>", "<Beam>")
            data = data.Replace("<zoom>", "<Zoom>")
            data = data.Replace("<iris>", "<Iris>")
            data = data.Replace("<frost>", "<Frost>")
            data = data.Replace("<shutter>", "<Shutter>")
            data = data.Replace("<pan_Tilt_Speed>", "<Pan_Tilt_Speed>")
            data = data.Replace("<lamp>", "<Lamp>")
            data = data.Replace("<macro>", "<Macro>")

            data = data.Replace("</intensity>", "</Intensity>")
            data = data.Replace("</pan>", "</Pan>")
            data = data.Replace("</tilt>", "</Tilt>")
            data = data.Replace("</colorRed>", "</Color_Red>")
            data = data.Replace("</colorGreen>", "</Color_Green>")
            data = data.Replace("</colorBlue>", "</Color_Blue>")
            data = data.Replace("</colorWheel_Secondary>", "</Color_Wheel_Secondary>")
            data = data.Replace("</strobe>", "</Strobe>")
            data = data.Replace("</gobo>", "</Gobo>")
            data = data.Replace("</gobo_Rotate>", "</Gobo_Rotate>")
            data = data.Replace("</gobo_Secondary>", "</Gobo_Secondary>")
            data = data.Replace("</prism>", "</Prism>")
            data = data.Replace("</prism_Rotate>", "</Prism_Rotate>")
            data = data.Replace("</focus>", "</Focus>")
            data = data.Replace("</beam>", "</Beam>")
            data = data.Replace("</zoom>", "</Zoom>")
            data = data.Replace("</iris>", "</Iris>")
            data = data.Replace("</frost>", "</Frost>")
            data = data.Replace("</shutter>", "</Shutter>")
            data = data.Replace("</pan_Tilt_Speed>", "</Pan_Tilt_Speed>")
            data = data.Replace("</lamp>", "</Lamp>")
            data = data.Replace("</macro>", "</Macro>")

            ShowUpdated = True
        End If

        Return data
    End Function

    ''' <summary>
    ''' For version 0 data, replaces the numeric type codes in type elements with the registry names
    ''' listed here and sets ShowUpdated. Other versions pass through unchanged.
    ''' </summary>
    Private Function convertPalettes(ByVal data As String, ByVal paletteVersion As Double) As String
        If paletteVersion = 0 Then
            data = data.Replace("<type>0</type>", "<type>Intensity</type>")
            data = data.Replace("<type>1</type>", "<type>Pan</type>")
            data = data.Replace("<type>2</type>", "<type>Tilt</type>")
            data = data.Replace("<type>3</type>", "<type>Color Red</type>")
            data = data.Replace("<type>4</type>", "<type>Color Green</type>")
            data = data.Replace("<type>5</type>", "<type>Color Blue</type>")
            data = data.Replace("<type>6</type>", "<type>Color Wheel Secondary</type>")
            data = data.Replace("<type>7</type>", "<type>Strobe</type>")
            data = data.Replace("<type>8</type>", "<type>Gobo</type>")
            data = data.Replace("<type>9</type>", "<type>Gobo Rotate</type>")
            data = data.Replace("<type>10</type>", "<type>Gobo Secondary</type>")
            data = data.Replace("<type>11</type>", "<type>Prism</type>")
            data = data.Replace("<type>12</type>", "<type>Prism Rotate</type>")
            data = data.Replace("<type>13</type>", "<type>Focus</type>")
            data = data.Replace("<type>14</type>", "<type>Beam</type>")
            data = data.Replace("<type>15</type>", "<type>Zoom</type>")
            data = data.Replace("<type>16</type>", "<type>Iris</type>")
            data = data.Replace("<type>17</type>", "<type>Frost</type>")
            data = data.Replace("<type>18</type>", "<type>Shutter</type>")
            data = data.Replace("<type>19</type>", "<type>Pan Tilt Speed</type>")
            data = data.Replace("<type>20</type>", "<type>Lamp</type>")
            data = data.Replace("<type>21</type>", "<type>Macro</type>")
            data = data.Replace("<type>22</type>", "<type>Control</type>")
            ShowUpdated = True
        End If

        Return data
    End Function

    ''' <summary>
    ''' Rebuilds the main form's layout from interface.xml or from a passed snapshot. Drawing is
    ''' suspended while controls are rebuilt and resumed afterwards. There is no Try here, so a read
    ''' or parse failure reaches the caller.
    ''' </summary>
    Public Sub loadInterface(Optional ByVal data As String = "")
        Common.SuspendDrawing(MainUIForm)

        If data = "" Then
            data = My.Computer.FileSystem.ReadAllText(Common.App_Data() & "show\interface.xml")
        End If
        InterfaceSave.Clear()
        InterfaceSave.Append(data)
        cachedInterface = data
        MainUIForm.LoadInterface(data)

        Common.ResumeDrawing(MainUIForm)

        For Each ctrl As Control In MainUIForm.Controls
            invalidateChildren(ctrl)
        Next
    End Sub

    ''' <summary>
    ''' Repaints only the direct children of the given control; deeper descendants are not visited.
    ''' </summary>
    Private Sub invalidateChildren(ByVal ctrl As Control)
        For Each c As Control In ctrl.Controls
            c.Invalidate()
        Next
    End Sub

    ''' <summary>
    ''' Writes interface.xml from the main form's current layout, with the same pre/post undo order
    ''' as saveGroups.
    ''' </summary>
    Public Sub saveInterface(ByVal description As String, Optional ByVal skipUndo As Boolean = False)
        If Not skipUndo Then
            updateUndo(saveType.ui, InterfaceSave.ToString)
        End If
        InterfaceSave.Clear()

        MainUIForm.buildInterfaceSave(InterfaceSave)
        My.Computer.FileSystem.WriteAllText(Common.App_Data() & "show\interface.xml", InterfaceSave.ToString, False)
        cachedInterface = InterfaceSave.ToString

        If Not skipUndo Then
            AddUndo(saveType.ui, InterfaceSave.ToString, description)
        End If
    End Sub

    ''' <summary>
    ''' Renames show\cues\sourceName.xml to destinationName.xml. Both names omit the extension.
    ''' Returns an empty string on success or when the source is missing, and "Invalid filename."
    ''' when the rename throws, for example when the target exists or the name is invalid.
    ''' </summary>
    Public Function renameCuelist(ByVal sourceName As String, ByVal destinationName As String) As String
        Dim Results As String = ""

        If Results = "" Then
            If My.Computer.FileSystem.FileExists(Common.App_Data() & "show\cues\" & sourceName & ".xml") Then
                Try
                    My.Computer.FileSystem.RenameFile(Common.App_Data() & "show\cues\" & sourceName & ".xml", destinationName & ".xml")
                Catch
                    Results = "Invalid filename."
                End Try
            End If
        End If

        Return Results
    End Function

    ''' <summary>
    ''' Takes the file name with its extension. Undo is cleared first because history entries may
    ''' hold snapshots of the deleted cuelist.
    ''' </summary>
    Public Sub DeleteCuelist(ByVal name As String)
        clearUndo()
        If My.Computer.FileSystem.FileExists(Common.App_Data() & "show\cues\" & name) Then
            My.Computer.FileSystem.DeleteFile(Common.App_Data() & "show\cues\" & name)
        End If
    End Sub

    ''' <summary>
    ''' Deletes every file directly in show\cues and clears undo, so no snapshot of a removed
    ''' cuelist can be replayed.
    ''' </summary>
    Public Sub clearCuelists()
        clearUndo()
        Dim files = My.Computer.FileSystem.GetFiles(Common.App_Data() & "show\cues\")
        For i As Integer = 0 To files.Count - 1
            My.Computer.FileSystem.DeleteFile(files(i))
        Next
    End Sub

    ''' <summary>
    ''' Marks the parsed attribute as tracked and copies it into the group's slot for that type,
    ''' which LoadCues adds just before calling this. Returns the same GroupData.
    ''' </summary>
    Private Function buildTracking(ByVal type As Integer, ByVal data As AttributeData, ByVal c As GroupData) As GroupData
        data.track = True
        data.CopyTo(c.attributes.getAttribute(type))

        Return c
    End Function
End Class
