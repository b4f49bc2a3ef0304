Imports System.Xml
Imports Ionic.Zip
Imports System.IO
Imports System.Collections.ObjectModel

Partial Public Class fileIO
    ''' <summary>
    ''' Areas of the show that an undo entry can restore. Undo, Redo and HandleUndo return a list
    ''' holding only none when there was nothing to step to, so callers can tell that no area
    ''' changed.
    ''' </summary>
    Public Enum saveType
        group = 0
        palette = 1
        cue = 2
        audio = 3
        ui = 4
        none = 5
    End Enum
    ''' <summary>
    ''' One undo step. The types and data lists are parallel: data(i) is the saved XML text for area
    ''' types(i). The struct is a value type, but its lists are references, so updateUndo can add to
    ''' an entry that is already stored in undoList.
    ''' </summary>
    Private Structure undoData
        Public id As Guid
        Public description As String
        Public types As List(Of saveType)
        Public data As List(Of String)
        ''' <summary>
        ''' Display number taken from undoCount when the entry is created. clearUndo does not reset
        ''' undoCount, so these numbers keep rising across clears and are not positions in undoList.
        ''' </summary>
        Public index As Integer
    End Structure
    ''' <summary>
    ''' The showData passed in is the source for every save builder and the target for every load
    ''' routine in this class.
    ''' </summary>
    Sub New(ByVal sm As showData)
        showManager = sm
    End Sub
    Public Sub SetProjectPath(ByVal path As String)
        projectPath = path
    End Sub
    Public Function GetProjectPath() As String
        Return projectPath
    End Function
#Region "undo"
    ''' <summary>
    ''' Last XML text written for each area by save. The combined save hands these to updateUndo, so
    ''' the current undo entry also keeps the state an area had before this save.
    ''' </summary>
    Private cachedCues As String = "", cachedGroups As String = "", cachedPalettes As String = "", cachedInterface As String = ""
    ''' <summary>
    ''' undoIndex is the 1-based position of the current entry in undoList. Stepping back requires
    ''' at least two entries below it, so the oldest entry is never undone past. Example: with three
    ''' entries and undoIndex 3, Undo sets undoIndex to 2 and HandleUndo reloads the snapshots in
    ''' undoList(1).
    ''' </summary>
    Public Function Undo() As List(Of saveType)
        If undoIndex > 1 Then
            undoIndex -= 1
            Return HandleUndo()
        End If
        Dim type As New List(Of saveType)
        type.Add(saveType.none)
        Return type
    End Function
    Public Function Redo() As List(Of saveType)
        ' Redo only moves forward while entries remain past undoIndex. AddUndo drops those
        ' entries, so a new save after an undo ends any redo.
        If undoIndex < undoList.Count Then
            undoIndex += 1
            Return HandleUndo()
        End If
        Dim type As New List(Of saveType)
        type.Add(saveType.none)
        Return type
    End Function
    Public Sub clearUndo()
        ' Clearing the list and setting undoIndex to zero makes Undo, Redo and HandleUndo all
        ' return none until AddUndo records a new entry.
        undoList.Clear()
        undoIndex = 0
    End Sub
    ''' <summary>
    ''' Reloads every area stored in the entry at undoIndex, in the order of its types list.
    ''' updateUndo puts group data at the front, so groups are restored before the other areas. Each
    ''' reload is followed by the matching save with skipUndo True. That writes the restored state
    ''' back to disk and into the shared builders without adding a new undo entry.
    ''' </summary>
    Public Function HandleUndo() As List(Of saveType)
        If undoIndex > 0 Then
            Dim undoEv As undoData = undoList(undoIndex - 1)
            For i As Integer = 0 To undoEv.types.Count - 1
                Select Case undoEv.types(i)
                    Case saveType.group
                        LoadGroups(Effects, OutputData, undoEv.data(i))
                        saveGroups("", True)
                    Case saveType.cue
                        ' Cue snapshots are loaded into the cuelist at its current path. The audio
                        ' case below passes an empty path instead. Both cases then refresh the cue
                        ' manager snapshots.
                        LoadCues(showManager.cues.path, undoEv.data(i))
                        showManager.cueManager.updateSnapshots(showManager.cues, True, True, True, True)
                    Case saveType.audio
                        LoadCues("", undoEv.data(i))
                        showManager.cueManager.updateSnapshots(showManager.cues, True, True, True, True)
                    Case saveType.palette
                        LoadPalettes(undoEv.data(i))
                        savePalettes("", True)
                    Case saveType.ui
                        loadInterface(undoEv.data(i))
                        saveInterface("", True)
                End Select
            Next
            ' Builds a text listing of all entries, with the current one wrapped in asterisks and
            ' labelled by its number and first type.
            Dim undoText As String = ""
            For i As Integer = 0 To undoList.Count - 1
                If i = undoIndex - 1 Then
                    undoText &= "*" & CStr(undoList(i).index) & " " & undoList(i).types(0).ToString & "*" & vbCrLf
                Else
                    undoText &= CStr(undoList(i).index) & " " & undoList(i).types(0).ToString & vbCrLf
                End If
            Next
            ' The caller receives the restored types so it can refresh only the affected parts of
            ' the show.
            Return undoList(undoIndex - 1).types
        End If
        Dim type As New List(Of saveType)
        type.Add(saveType.none)
        Return type
    End Function
    ''' <summary>
    ''' Records a single-area snapshot. Any redo tail is removed first: entries at positions
    ''' undoIndex and above are deleted from the end backwards, so RemoveAt never shifts an index
    ''' still to be visited. Example: five entries with undoIndex 3 lose entries 4 and 5 before the
    ''' new one becomes entry 4.
    ''' </summary>
    Private Sub AddUndo(ByVal type As saveType, ByVal data As String, ByVal description As String)
        Dim undo As New undoData
        undo.id = Guid.NewGuid
        undo.data = New List(Of String)
        undo.data.Add(data)
        undo.types = New List(Of saveType)
        undo.types.Add(type)
        undo.index = undoCount
        undo.description = description
        If undoIndex < undoList.Count Then
            For i As Integer = undoList.Count - 1 To undoIndex Step -1
                undoList.RemoveAt(i)
            Next
        End If
        undoIndex += 1
        undoCount += 1
        undoList.Add(undo)
        ' Once the list is one entry over maxUndos, the oldest entry is removed and undoIndex is
        ' lowered by one so it still points at the entry just added.
        If undoList.Count > maxUndos Then
            undoIndex -= 1
            undoList.RemoveAt(0)
        End If
    End Sub
    ''' <summary>
    ''' Multi-area version used by save. The caller's types and data lists become the entry's own
    ''' lists; the new lists created just before are replaced at once. The trimming and cap rules
    ''' match the single-area version.
    ''' </summary>
    Private Sub AddUndo(ByVal types As List(Of saveType), ByVal data As List(Of String), ByVal description As String)
        Dim undo As New undoData
        undo.id = Guid.NewGuid
        undo.data = New List(Of String)
        undo.data = data
        undo.types = New List(Of saveType)
        undo.types = types
        undo.index = undoCount
        undo.description = description
        If undoIndex < undoList.Count Then
            For i As Integer = undoList.Count - 1 To undoIndex Step -1
                undoList.RemoveAt(i)
            Next
        End If
        undoIndex += 1
        undoCount += 1
        undoList.Add(undo)
        If undoList.Count > maxUndos Then
            undoIndex -= 1
            undoList.RemoveAt(0)
        End If
    End Sub
    ''' <summary>
    ''' Returns descriptions from the current entry back to the oldest, so index 0 is the step the
    ''' next Undo would leave. Entries past undoIndex, the redo tail, are not listed.
    ''' </summary>
    Public Function getUndoList() As List(Of String)
        Dim list As New List(Of String)
        For i As Integer = undoIndex - 1 To 0 Step -1
            list.Add(undoList(i).description)
        Next
        Return list
    End Function
    ''' <summary>
    ''' Undoes i + 1 steps, which matches the newest-first order of getUndoList. Picking index 0
    ''' undoes one step and index 2 undoes three. Each Undo stops on its own once the oldest entry
    ''' is reached.
    ''' </summary>
    Public Sub listUndo(ByVal i As Integer)
        Dim types As New List(Of fileIO.saveType)
        For j As Integer = 0 To i
            Undo()
        Next
    End Sub
#End Region
#Region "general project handling"
    Public Sub SaveAsZipped()
        ' With no project path set, nothing is zipped.
        If projectPath = "" Then Exit Sub
        ' The existing project is kept as a copy whose name ends in 1, and any earlier copy of
        ' that kind is deleted first. RenameFile takes only a new file name, so the last path
        ' segment plus 1 is passed. The whole show folder is then zipped to projectPath.
        If My.Computer.FileSystem.FileExists(projectPath) Then
            If My.Computer.FileSystem.FileExists(projectPath & 1) Then My.Computer.FileSystem.DeleteFile(projectPath & 1)
            My.Computer.FileSystem.RenameFile(projectPath, projectPath.Split("\"c)(projectPath.Split("\"c).Length - 1) & 1)
        End If
        Using zip1 As ZipFile = New ZipFile()
            zip1.AddDirectory(common.App_Data & "show")
            zip1.Save(projectPath)
        End Using
    End Sub

    ''' <summary>
    ''' Every zip entry is extracted into the show folder, overwriting existing files. Then the
    ''' show, groups and palettes are reloaded from disk in that order. CleanEmptyGroups runs last,
    ''' after palettes have been read.
    ''' </summary>
    Public Sub LoadZipped(ByVal ef As effectContainer, ByVal dmxOut As output)
        Using zip As ZipFile = ZipFile.Read(projectPath)
            Dim e As ZipEntry
            For Each e In zip
                e.Extract(common.App_Data & "show\", ExtractExistingFileAction.OverwriteSilently)
            Next
        End Using
        showManager.loadShow()
        LoadGroups(ef, dmxOut, "")
        LoadPalettes("")
        showManager.palettes.CleanEmptyGroups()
    End Sub
    Public Sub SaveBackup()
        ' Backups are zipped from a fresh backupTEMP folder that holds copies of the effects,
        ' profiles, addons and show folders. Any leftover temp folder from an earlier run is
        ' deleted first so that only current copies are zipped.
        If My.Computer.FileSystem.DirectoryExists(common.App_Data & "Backups") = False Then My.Computer.FileSystem.CreateDirectory(common.App_Data & "Backups")
        Dim bakPath As String
        Using zip As New ZipFile
            If My.Computer.FileSystem.DirectoryExists(common.App_Data & "backupTEMP") Then My.Computer.FileSystem.DeleteDirectory(common.App_Data & "backupTEMP", Microsoft.VisualBasic.FileIO.DeleteDirectoryOption.DeleteAllContents)
            My.Computer.FileSystem.CreateDirectory(common.App_Data & "backupTEMP")
            My.Computer.FileSystem.CopyDirectory(common.App_Data & "effects\", common.App_Data & "backupTEMP\Effects\")
            My.Computer.FileSystem.CopyDirectory(common.App_Data & "profiles\", common.App_Data & "backupTEMP\Profiles\")
            My.Computer.FileSystem.CopyDirectory(common.App_Data & "addons\", common.App_Data & "backupTEMP\Addons\")
            My.Computer.FileSystem.CopyDirectory(common.App_Data & "show\", common.App_Data & "backupTEMP\Show\")
            zip.AddDirectory(common.App_Data & "backupTEMP")
            ' The zip is named after the current date and time. Colons and slashes are replaced
            ' because Windows file names cannot contain them.
            bakPath = common.App_Data & "backups\" & Date.Now.ToString.Replace(":", "_").Replace("/", "-") & ".zip"
            zip.Save(bakPath)
            My.Computer.FileSystem.DeleteDirectory(common.App_Data & "backupTEMP", Microsoft.VisualBasic.FileIO.DeleteDirectoryOption.DeleteAllContents)
        End Using
    End Sub

    ''' <summary>
    ''' Packs the show together with the external files it uses. Audio files and their matching .wfm
    ''' files are copied into show\bundle\Audio, effect files into show\bundle\Effects, and profile
    ''' files under show\bundle. The whole show folder, bundle included, is then zipped, and the
    ''' bundle folder is removed afterwards. An existing project file is renamed aside only when the
    ''' bundle is written over the project path.
    ''' </summary>
    Public Sub BundleShow(ByVal bundleName As String)
        If bundleName = "" Then Exit Sub
        If bundleName = projectPath AndAlso My.Computer.FileSystem.FileExists(projectPath) Then
            If My.Computer.FileSystem.FileExists(projectPath & 1) Then My.Computer.FileSystem.DeleteFile(projectPath & 1)
            My.Computer.FileSystem.RenameFile(projectPath, projectPath.Split("\"c)(projectPath.Split("\"c).Length - 1) & 1)
        End If
        Using zip1 As ZipFile = New ZipFile()
            ' The bundle folder is recreated empty each time, so files from an earlier bundle are
            ' never packed again.
            If My.Computer.FileSystem.DirectoryExists(common.App_Data & "show\bundle") Then My.Computer.FileSystem.DeleteDirectory(common.App_Data & "show\bundle", Microsoft.VisualBasic.FileIO.DeleteDirectoryOption.DeleteAllContents)
            My.Computer.FileSystem.CreateDirectory(common.App_Data & "show\bundle")
            My.Computer.FileSystem.CreateDirectory(common.App_Data & "show\bundle\audio")
            My.Computer.FileSystem.CreateDirectory(common.App_Data & "show\bundle\profiles")
            My.Computer.FileSystem.CreateDirectory(common.App_Data & "show\bundle\effects")
            For Each f As String In showManager.getAllAudioFiles()
                If My.Computer.FileSystem.FileExists(f) Then My.Computer.FileSystem.CopyFile(f, common.App_Data & "show\bundle\Audio\" & Path.GetFileName(f))
                ' The .wfm file is looked for next to each audio file under the same base name.
                ' Example: a track at D:\music\song.mp3 also brings D:\music\song.wfm when that
                ' file exists.
                Dim ff As String = Path.GetDirectoryName(f) & "\" & Path.GetFileNameWithoutExtension(f) & ".wfm"
                If My.Computer.FileSystem.FileExists(ff) Then My.Computer.FileSystem.CopyFile(ff, common.App_Data & "show\bundle\Audio\" & Path.GetFileName(ff))
            Next
            For Each f As String In showManager.getAllEffectFiles()
                My.Computer.FileSystem.CopyFile(common.App_Data & "effects\" & f, common.App_Data & "show\bundle\Effects\" & f)
            Next
            ' Each profile entry is joined directly to App_Data, both for the source and under
            ' show\bundle, so the entry is treated as a path relative to App_Data.
            For Each f As String In showManager.getAllProfileFiles()
                My.Computer.FileSystem.CopyFile(common.App_Data & f, common.App_Data & "show\bundle\" & f)
            Next
            zip1.AddDirectory(common.App_Data() & "show")
            zip1.Save(bundleName)
            My.Computer.FileSystem.DeleteDirectory(common.App_Data() & "Show\bundle", Microsoft.VisualBasic.FileIO.DeleteDirectoryOption.DeleteAllContents)
        End Using
    End Sub

    ''' <summary>
    ''' Existing cuelists are deleted first, which also clears undo, so cuelists from the previous
    ''' show do not stay next to the bundled ones. Undo entries that refer to the old show are
    ''' cleared as well.
    ''' </summary>
    Public Sub LoadBundled(ByVal ef As effectContainer, ByVal dmxOut As output)
        clearCuelists()
        Using zip As ZipFile = ZipFile.Read(projectPath)
            Dim e As ZipEntry
            Dim showRoot As String = Path.GetFullPath(common.App_Data() & "show\")
            For Each e In zip
                ' An entry is skipped when its name, combined with the show folder and normalised,
                ' resolves outside that folder, for example through .. segments. Only files that
                ' land under show\ are written.
                If Not Path.GetFullPath(Path.Combine(showRoot, e.FileName)).StartsWith(showRoot, StringComparison.OrdinalIgnoreCase) Then Continue For
                e.Extract(common.App_Data() & "show\", ExtractExistingFileAction.OverwriteSilently)
            Next
        End Using
        Dim profileList As ReadOnlyCollection(Of String) = My.Computer.FileSystem.GetFiles(common.App_Data() & "show\bundle\profiles\", Microsoft.VisualBasic.FileIO.SearchOption.SearchAllSubDirectories)
        Dim effectList As ReadOnlyCollection(Of String) = My.Computer.FileSystem.GetFiles(common.App_Data() & "show\bundle\effects\", Microsoft.VisualBasic.FileIO.SearchOption.SearchAllSubDirectories)
        Dim audioList As ReadOnlyCollection(Of String) = My.Computer.FileSystem.GetFiles(common.App_Data() & "show\bundle\audio\", Microsoft.VisualBasic.FileIO.SearchOption.SearchAllSubDirectories)
        Dim dataBase As String = common.App_Data & "show\bundle\"
        For Each ff As String In profileList
            ' Maps a bundled file back to its place under App_Data by removing the show\bundle\
            ' prefix. Example: App_Data\show\bundle\profiles\spot.xml becomes
            ' App_Data\profiles\spot.xml. This relies on GetFiles returning paths that begin with
            ' the same App_Data text.
            Dim s As String = common.App_Data & ff.Substring(dataBase.Length, ff.Length - dataBase.Length)
            If My.Computer.FileSystem.FileExists(s) Then
                If MsgBox("The profile " & Path.GetFileNameWithoutExtension(s) & " already exists, would you like to overwrite it?", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                    My.Computer.FileSystem.CopyFile(ff, s, True)
                End If
            Else
                My.Computer.FileSystem.CopyFile(ff, s, True)
            End If
        Next
        For Each ff As String In effectList
            Dim s As String = common.App_Data & ff.Substring(dataBase.Length, ff.Length - dataBase.Length)
            If My.Computer.FileSystem.FileExists(s) Then
                If MsgBox("The effect " & Path.GetFileNameWithoutExtension(s) & " already exists, would you like to overwrite it?", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                    My.Computer.FileSystem.CopyFile(ff, s, True)
                End If
            Else
                My.Computer.FileSystem.CopyFile(ff, s, True)
            End If
        Next
        For Each ff As String In audioList
            Dim s As String = common.App_Data & ff.Substring(dataBase.Length, ff.Length - dataBase.Length)
            If My.Computer.FileSystem.FileExists(s) Then
                If MsgBox("The audio file " & Path.GetFileNameWithoutExtension(s) & " already exists, would you like to overwrite it?", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                    ' If the user agrees to overwrite an audio file and the copy throws, the error
                    ' is ignored and the existing file stays. Profile and effect copies have no
                    ' such guard.
                    Try
                        My.Computer.FileSystem.CopyFile(ff, s, True)
                    Catch

                    End Try
                End If
            Else
                My.Computer.FileSystem.CopyFile(ff, s, True)
            End If
        Next
        ' The bundle folder is removed before the show is reloaded. Groups and palettes are then
        ' loaded in the same order as in LoadZipped.
        My.Computer.FileSystem.DeleteDirectory(common.App_Data() & "Show\bundle", Microsoft.VisualBasic.FileIO.DeleteDirectoryOption.DeleteAllContents)
        showManager.loadShow()
        LoadGroups(ef, dmxOut, "")
        LoadPalettes("")
        showManager.palettes.CleanEmptyGroups()
    End Sub
#End Region
#Region "saving"
    ''' <summary>
    ''' Before rebuilding, GroupSave still holds the last group XML. updateUndo gives that prior
    ''' state to the current undo entry. After writing groups.xml, the new XML becomes a new undo
    ''' entry. With skipUndo the file and cache are still updated, but the history is left
    ''' unchanged.
    ''' </summary>
    Public Sub saveGroups(ByVal description As String, Optional ByVal skipUndo As Boolean = False)
        If Not skipUndo Then updateUndo(saveType.group, GroupSave.ToString)
        GroupSave.Clear()
        GroupSave.AppendLine("<groupData>")
        GroupSave.AppendLine("<version>" & common.versionNum & "</version>")
        buildGroupSave(showManager.groups, GroupSave)
        buildSubmasterSave(GroupSave)
        buildGroupShortcutSave(GroupSave)
        GroupSave.AppendLine("</groupData>")
        My.Computer.FileSystem.WriteAllText(common.App_Data() & "show\groups.xml", GroupSave.ToString, False)
        cachedGroups = GroupSave.ToString
        If Not skipUndo Then AddUndo(saveType.group, GroupSave.ToString, description)
    End Sub
    ''' <summary>
    ''' Submaster pairs whose group is Nothing are left out. The loader also adds a pair only when
    ''' its group ID resolves to a group.
    ''' </summary>
    Private Sub buildSubmasterSave(ByVal s As Text.StringBuilder)
        s.AppendLine("<submasters>")
        For i As Integer = 0 To showManager.getSubmasterCount - 1
            Dim subData As submaster = showManager.getSubmaster(i)
            s.AppendLine("<submaster>")
            s.AppendLine("<subSlot>" & subData.slot & "</subSlot>")
            s.AppendLine("<subName>" & Security.SecurityElement.Escape(subData.name) & "</subName>")
            s.AppendLine("<subPercent>" & subData.value & "</subPercent>")
            s.AppendLine("<subGroupValues>")
            For Each gData As groupValuePair In subData.getGroupValues
                If Not gData.Group Is Nothing Then
                    s.AppendLine("<subValuePair>")
                    s.AppendLine("<subPairGroup>" & gData.Group.getID.ToString & "</subPairGroup>")
                    s.AppendLine("<subPairValue>" & gData.Value & "</subPairValue>")
                    s.AppendLine("</subValuePair>")
                End If
            Next
            s.AppendLine("</subGroupValues>")
            s.AppendLine("</submaster>")
        Next
        s.AppendLine("</submasters>")
    End Sub
    ''' <summary>
    ''' Each shortcut stores its key as the numeric Keys value and its groups as GUID strings.
    ''' LoadGroups converts both back.
    ''' </summary>
    Private Sub buildGroupShortcutSave(ByVal s As Text.StringBuilder)
        s.AppendLine("<shortcuts>")
        For Each shortcut As showData.groupShortcut In showManager.groupShortcuts
            s.AppendLine("<shortcut>")
            s.AppendLine("<shortcutKey>" & shortcut.key & "</shortcutKey>")
            s.AppendLine("<shortcutGroups>")
            For Each g As Guid In shortcut.groups
                s.AppendLine("<shortcutGroup>" & g.ToString & "</shortcutGroup>")
            Next
            s.AppendLine("</shortcutGroups>")
            s.AppendLine("</shortcut>")
        Next
        s.AppendLine("</shortcuts>")
    End Sub
    ''' <summary>
    ''' Writes the group and then its children inside the same group element. LoadGroups rebuilds
    ''' the tree from this nesting. Every address is written just before its universe, because the
    ''' loader attaches an address to the profile only when the universe text arrives.
    ''' </summary>
    Private Sub buildGroupSave(ByVal g As group, ByVal s As Text.StringBuilder)
        s.AppendLine("<group>")
        s.AppendLine("<id>" & g.getID().ToString & "</id>")
        s.AppendLine("<name>" & Security.SecurityElement.Escape(g.getName()) & "</name>")
        Dim p As profile = g.getProfile
        If Not IsNothing(p) Then
            s.AppendLine("<profile>" & Security.SecurityElement.Escape(p.getPath) & "</profile>")
        Else
            s.AppendLine("<profile></profile>")
        End If
        If Not IsNothing(p) Then
            Dim uAddresses As List(Of output.UniverseAddress) = p.getAddressList
            For Each uAddress As output.UniverseAddress In uAddresses
                s.AppendLine("<address>" & uAddress.Address & "</address>")
                s.AppendLine("<universe>" & uAddress.Universe & "</universe>")
            Next
            s.AppendLine("<patched>" & p.isPatched & "</patched>")
            s.AppendLine("<invertPan>" & p.invertPan & "</invertPan>")
            s.AppendLine("<invertTilt>" & p.invertTilt & "</invertTilt>")
        Else
            'for groups that dont have profiles we must create these tags so that they can load though the loading code
            s.AppendLine("<address>" & "</address>")
        End If
        For i As Integer = 0 To g.getChildCount() - 1
            buildGroupSave(g.getChild(i), s)
        Next
        s.AppendLine("</group>")
    End Sub
    ''' <summary>
    ''' Saves several areas as one undo step. Each chosen area first has its cached previous XML
    ''' attached to the current entry. It is then written with skipUndo so it adds no entry of its
    ''' own. Finally all new texts go into a single entry. Saving groups always saves the interface
    ''' too. Cue and audio changes share the cue area.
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
            bInterface = True
        End If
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
    ''' Same undo pattern as saveGroups. The file is written under show\cues using the cuelist's own
    ''' path as its file name.
    ''' </summary>
    Public Sub saveCues(ByVal description As String, Optional ByVal skipUndo As Boolean = False)
        If Not skipUndo Then updateUndo(saveType.cue, CueSave.ToString)
        CueSave.Clear()
        buildCueSave(showManager.cues, showManager.audioTracks, CueSave)
        My.Computer.FileSystem.WriteAllText(common.App_Data() & "show\cues\" & showManager.cues.path, CueSave.ToString, False)
        If Not skipUndo Then AddUndo(saveType.cue, CueSave.ToString, description)
    End Sub
    ''' <summary>
    ''' Attaches the state an area had before a save to the current undo entry, so that stepping
    ''' back to this entry later restores that area as well. Nothing is attached when the entry
    ''' already holds the area or when no entry exists. Group data goes to the front so HandleUndo
    ''' reloads groups before the other areas.
    ''' </summary>
    Private Sub updateUndo(ByVal type As saveType, ByVal data As String)
        If undoIndex > 0 Then
            If Not undoList(undoIndex - 1).types.Contains(type) Then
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
    ''' Writes the same cue XML to any chosen path. It leaves the show's cue file and undo history
    ''' untouched, but it does replace the contents of CueSave.
    ''' </summary>
    Public Sub exportCues(ByVal path As String)
        CueSave.Clear()
        buildCueSave(showManager.cues, showManager.audioTracks, CueSave)
        My.Computer.FileSystem.WriteAllText(path, CueSave.ToString, False)
    End Sub

    ''' <summary>
    ''' The cue file holds the beat settings, the cuelist path, the whole cue tree, the audio track
    ''' list with in, length and offset, and the markers. Each marker writes its own XML into the
    ''' same builder.
    ''' </summary>
    Private Sub buildCueSave(ByVal c As cue, ByVal a As List(Of AudioProvider), ByVal s As Text.StringBuilder)
        s.AppendLine("<cueData>")
        s.AppendLine("<version>" & common.versionNum & "</version>")
        s.AppendLine("<beatsEnabled>" & CInt(showManager.cues.beatsEnabled) & "</beatsEnabled>")
        s.AppendLine("<bpm>" & showManager.cues.BPM() & "</bpm>")
        s.AppendLine("<beatsPerMeasure>" & showManager.cues.BeatsPerMeasure & "</beatsPerMeasure>")
        s.AppendLine("<cuelistPath>" & Security.SecurityElement.Escape(showManager.cues.path) & "</cuelistPath>")
        buildCueOutput(c, s)
        s.AppendLine("<audioList>")
        For Each audioTrack As AudioProvider In a
            s.AppendLine("<audio>")
            s.AppendLine("<path>" & Security.SecurityElement.Escape(audioTrack.filePath) & "</path>")
            s.AppendLine("<audioIn>" & audioTrack.getIn.ToString & "</audioIn>")
            s.AppendLine("<audioOut>" & audioTrack.getLength.ToString & "</audioOut>")
            s.AppendLine("<offset>" & audioTrack.getOffset.ToString & "</offset>")
            s.AppendLine("</audio>")
        Next
        s.AppendLine("</audioList>")
        'save markers
        s.AppendLine("<markerList>")
        For Each marker As commandMarker In showManager.markers
            marker.getSaveData(s)
        Next
        s.AppendLine("</markerList>")
        s.AppendLine("</cueData>")
    End Sub
    ''' <summary>
    ''' Cue trees are written recursively, with child cues nested inside their parent's cue element.
    ''' Tracking data is written for each group. Only attributes marked track are written, and
    ''' spaces in attribute names become underscores so the names are valid XML element names.
    ''' </summary>
    Private Sub buildCueOutput(ByVal c As cue, ByVal s As Text.StringBuilder)
        s.AppendLine("<cue>")
        s.AppendLine("<id>" & c.getID.ToString & "</id>")
        s.AppendLine("<name>" & Security.SecurityElement.Escape(c.getName()) & "</name>")
        s.AppendLine("<startTime>" & c.getStartTime(True) & "</startTime>")
        s.AppendLine("<cueType>" & c.getCueType & "</cueType>")
        s.AppendLine("<length>" & c.getLength & "</length>")
        s.AppendLine("<fadeIn>" & c.getFadeIn & "</fadeIn>")
        s.AppendLine("<fadeOut>" & c.getFadeOut & "</fadeOut>")
        s.AppendLine("<tracking>")
        Dim tracking As List(Of groupData) = c.getTrackingData
        For Each g As groupData In tracking
            Dim attributes As AttributeList = g.attributes
            s.AppendLine("<trackingGroup>")
            s.AppendLine("<groupID>" & g.groupID.ToString & "</groupID>")
            s.AppendLine("<palettes>")
            For Each palID As Guid In g.palettes
                s.AppendLine("<paletteID>" & palID.ToString & "</paletteID>")
            Next
            s.AppendLine("</palettes>")
            For i As Integer = 0 To attributes.getAttributeCount - 1
                Dim attrName As String = AttributeRegistry.getName(attributes.getAttributeByIndex(i).type).Replace(" ", "_")
                If attributes.getAttributeByIndex(i).track Then
                    makeGroupString(attrName, attributes.getAttributeByIndex(i).values, attributes.getAttributeByIndex(i).paletteID, s)
                End If
            Next
            s.AppendLine("</trackingGroup>")
            attributes = Nothing
        Next
        s.AppendLine("</tracking>")
        s.AppendLine("<effects>")
        Dim effectList As List(Of EffectData) = c.getEffects
        For Each e As EffectData In effectList
            s.AppendLine("<effect>")
            s.AppendLine("<effectName>" & Security.SecurityElement.Escape(e.name) & "</effectName>")
            s.AppendLine("<effectID>" & e.id.ToString & "</effectID>")
            s.AppendLine("<effectFadeIn>" & e.fadeIn.ToString & "</effectFadeIn>")
            s.AppendLine("<effectFadeOut>" & e.fadeOut.ToString & "</effectFadeOut>")
            s.AppendLine("<effectUseKeys>" & e.useKeyframes.ToString & "</effectUseKeys>") 'set whether effect uses keyframes
            s.AppendLine("<parentGroups>")
            'Handle parentGroups
            For Each p As Guid In e.originalGroups
                s.AppendLine("<parentGroup>" & p.ToString & "</parentGroup>")
            Next
            s.AppendLine("</parentGroups>")
            s.AppendLine("<childGroups>")
            'Handle subgroups
            For Each sg As Guid In e.subGroups
                s.AppendLine("<childGroup>" & sg.ToString & "</childGroup>")
            Next
            s.AppendLine("</childGroups>")
            s.AppendLine("<controls>")
            ' Every control value is written with its name and type. Keyframes, when the list
            ' exists, store only the name and value of each control at each key time.
            For Each v As EffectUI.uiElement In e.controls
                s.AppendLine("<control>")
                s.AppendLine("<controlName>" & Security.SecurityElement.Escape(v.Name) & "</controlName>")
                s.AppendLine("<controlValue>" & v.Value & "</controlValue>")
                s.AppendLine("<controlType>" & v.type & "</controlType>")
                s.AppendLine("</control>")
            Next
            s.AppendLine("</controls>")
            'save keyframeData
            If Not e.keyframes Is Nothing Then
                s.AppendLine("<keyframes>")
                For Each k As effectKeyframe In e.keyframes
                    s.AppendLine("<keyframe>")
                    s.AppendLine("<keyTime>" & k.keyTime.ToString & "</keyTime>")
                    For Each v As EffectUI.uiElement In k.controls
                        s.AppendLine("<keySettings>")
                        s.AppendLine("<keySettingName>" & Security.SecurityElement.Escape(v.Name) & "</keySettingName>")
                        s.AppendLine("<keySettingValue>" & v.Value.ToString & "</keySettingValue>")
                        s.AppendLine("</keySettings>")
                    Next
                    s.AppendLine("</keyframe>")
                Next
                s.AppendLine("</keyframes>")
            End If
            s.AppendLine("</effect>")
        Next
        s.AppendLine("</effects>")
        'save kill Effects
        Dim kEffects As List(Of Guid) = c.getKillEffects
        s.AppendLine("<killEffects>")
        For Each k As Guid In kEffects
            s.AppendLine("<killID>" & k.ToString & "</killID>")
        Next
        s.AppendLine("</killEffects>")
        'save children
        For i = 0 To c.getChildCount - 1
            buildCueOutput(c.getChild(i), s)
        Next
        s.AppendLine("</cue>")
    End Sub
    ''' <summary>
    ''' Writes one tracked attribute as an element named after it, listing its keyframes as value
    ''' and time pairs. An empty palette GUID is written as an empty attrPalette element, not as a
    ''' string of zeros.
    ''' </summary>
    Private Sub makeGroupString(ByVal Name As String, ByVal keys As List(Of AttributeData.keyframe), ByVal palette As Guid, ByVal s As Text.StringBuilder)
        s.AppendLine("<" & Name & ">")
        s.AppendLine("<attrKeys>")
        For k As Integer = 0 To keys.Count - 1
            s.AppendLine("<key>")
            s.AppendLine("<attrKeyValue>" & keys.Item(k).value & "</attrKeyValue>")
            s.AppendLine("<attrKeyTime>" & keys.Item(k).time & "</attrKeyTime>")
            s.AppendLine("</key>")
        Next
        s.AppendLine("</attrKeys>")
        If palette <> Guid.Empty Then
            s.AppendLine("<attrPalette>" & palette.ToString & "</attrPalette>")
        Else
            s.AppendLine("<attrPalette></attrPalette>")
        End If
        s.AppendLine("</" & Name & ">")
    End Sub

    ''' <summary>
    ''' Same undo pattern as saveGroups, applied to palettes.xml.
    ''' </summary>
    Public Sub savePalettes(ByVal description As String, Optional ByVal skipUndo As Boolean = False)
        If Not skipUndo Then updateUndo(saveType.palette, PaletteSave.ToString)
        PaletteSave.Clear()
        buildPaletteSave(showManager.palettes, PaletteSave)
        My.Computer.FileSystem.WriteAllText(common.App_Data() & "show\palettes.xml", PaletteSave.ToString, False)
        If Not skipUndo Then AddUndo(saveType.palette, PaletteSave.ToString, description)
    End Sub

    ''' <summary>
    ''' Palette item types are written by registry name and not by number. convertPalettes turns old
    ''' numeric types into these names.
    ''' </summary>
    Private Sub buildPaletteSave(ByVal p As paletteManager, ByVal s As Text.StringBuilder)
        s.AppendLine("<paletteList>")
        s.AppendLine("<version>" & common.versionNum & "</version>")
        For i = 0 To showManager.palettes.getPaletteCount - 1
            Dim palette As palette = showManager.palettes.getPalette(i)
            s.AppendLine("<palette>")
            s.AppendLine("<name>" & Security.SecurityElement.Escape(palette.Name) & "</name>")
            s.AppendLine("<paletteID>" & palette.ID.ToString & "</paletteID>")
            For Each pItem As paletteItem In palette.paletteItems
                s.AppendLine("<paletteItem>")
                s.AppendLine("<name>" & Security.SecurityElement.Escape(pItem.Name) & "</name>")
                s.AppendLine("<id>" & pItem.ID.ToString & "</id>")
                s.AppendLine("<groupID>" & pItem.GroupID.ToString & "</groupID>") 'save the groupid so it can be located properly
                s.AppendLine("<type>" & AttributeRegistry.getName(pItem.Type) & "</type>") 'when loading changes were duplicating and adding 1 to IDS for unknown reasons
                s.AppendLine("<value>" & pItem.value & "</value>")
                s.AppendLine("</paletteItem>")
            Next
            s.AppendLine("</palette>")
        Next
        s.AppendLine("</paletteList>")
    End Sub

#End Region
#Region "loading"
    ''' <summary>
    ''' Rebuilds groups, submasters and shortcuts from XML. Parsing runs only when groups.xml
    ''' exists, even when data is supplied. When data is supplied, as during undo, GroupSave is set
    ''' to it so the next updateUndo records this restored state. Any exception is logged and stops
    ''' the parse, and whatever was read up to that point stays loaded.
    ''' </summary>
    Public Sub LoadGroups(ByVal ef As effectContainer, ByVal dmxOut As output, Optional ByVal data As String = "")
        Try
            Effects = ef
            OutputData = dmxOut
            showManager.groupShortcuts.Clear()
            If My.Computer.FileSystem.FileExists(common.App_Data & "show\groups.xml") Then
                Dim fileData As String
                If data.Length = 0 Then
                    fileData = My.Computer.FileSystem.ReadAllText(common.App_Data & "show\groups.xml")
                Else
                    fileData = data
                    GroupSave.Clear()
                    GroupSave.Append(data)
                End If
                Dim reader As XmlTextReader = New XmlTextReader(New StringReader(fileData))
                reader.WhitespaceHandling = WhitespaceHandling.None
                ' With no resolver set, the reader does not fetch external resources that the XML
                ' refers to.
                reader.XmlResolver = Nothing
                Dim currentText As String = ""
                Dim newGroup As group = Nothing
                ' The first group element in the data stands for the existing root group, whose
                ' children are cleared. Each later group start creates a child of the current
                ' group and steps into it, and each group end steps back to its parent.
                Dim currentGroup As group = showManager.groups
                Dim currentAddress As New output.UniverseAddress
                Dim currentPaletteItem As paletteItem = Nothing
                Dim first As Boolean = True
                Dim attributes As Boolean = False
                Dim tracking As Boolean = False
                Dim currentSub As submaster = showManager.getSubmaster(0)
                Dim currentValuePair As groupValuePair = Nothing
                Dim currentShortcut As New showData.groupShortcut
                Dim currentPairGroup As group = Nothing
                Dim currentPairValue As Integer
                While reader.Read()
                    'Handle elements
                    If reader.IsStartElement() Then
                        ' currentText remembers the name of the last start element. Text nodes
                        ' below are handled by this name, so each value is applied to whatever
                        ' element most recently opened.
                        currentText = reader.Name
                    End If
                    If reader.NodeType <> XmlNodeType.Text Then
                        'group endings
                        If reader.IsStartElement() Then
                            If reader.Name = "group" Then
                                If first Then
                                    currentGroup.clearChildren()
                                    first = False
                                Else
                                    newGroup = New group("", ef)
                                    currentGroup.addChild(newGroup)
                                    currentGroup = newGroup
                                End If
                            ElseIf reader.Name = "attributes" Then
                                attributes = True
                            ElseIf reader.Name = "tracking" Then
                                tracking = True
                            ElseIf reader.Name = "shortcut" Then
                                If Not IsNothing(currentShortcut) Then currentShortcut.groups = New List(Of Guid)
                            End If
                        End If
                        If Not reader.IsStartElement() Then
                            If reader.Name = "group" Then
                                currentGroup = currentGroup.getParent
                            ElseIf reader.Name = "attributes" Then
                                attributes = False
                            ElseIf reader.Name = "tracking" Then
                                tracking = False
                            ElseIf reader.Name = "shortcut" Then
                                ' When a shortcut ends, it replaces any stored shortcut with the
                                ' same key; otherwise it is appended. Keys therefore stay unique
                                ' even if the data repeats one.
                                If Not IsNothing(currentShortcut) Then
                                    Dim replaced As Boolean = False
                                    For iSh As Integer = 0 To showManager.groupShortcuts.Count - 1
                                        Dim testShortcut As showData.groupShortcut = showManager.groupShortcuts(iSh)
                                        If testShortcut.key = currentShortcut.key Then
                                            showManager.groupShortcuts(iSh) = currentShortcut
                                            replaced = True
                                        End If
                                    Next
                                    If Not replaced Then showManager.groupShortcuts.Add(currentShortcut)
                                End If
                                currentShortcut = Nothing
                            ElseIf reader.Name = "subValuePair" Then
                                ' A submaster pair is added only when its group ID was found in
                                ' the group tree. currentPairGroup is then reset so a later pair
                                ' cannot reuse this group.
                                If Not currentPairGroup Is Nothing Then
                                    currentSub.addGroupValue(New groupValuePair(currentPairGroup, currentPairValue))
                                    currentPairGroup = Nothing
                                End If
                            End If
                        End If
                    Else
                        ' Inside attributes or tracking, the text is matched against the registry
                        ' names of the current group's attribute types. Inside tracking the value
                        ' is set twice, once with each flag, while inside attributes it is set
                        ' only once.
                        If attributes Or tracking Then
                            'handle attributes
                            Dim types As List(Of Integer) = currentGroup.getTypeList()
                            For i = 0 To types.Count - 1
                                If currentText = AttributeRegistry.getName(types(i)) Then
                                    Dim capName As String = currentText.Replace("_", " ")
                                    currentGroup.setSingleAttribute(types(i), CInt(reader.Value), False, False)
                                    If Not attributes Then currentGroup.setSingleAttribute(types(i), CInt(reader.Value), True, False)
                                    Exit For
                                End If
                            Next
                        End If
                        'handle additional data
                        If currentText = "name" Then
                            currentGroup.setName(reader.Value)
                        ElseIf currentText = "id" Then
                            currentGroup.setID(New Guid(reader.Value))
                        ElseIf currentText = "profile" Then
                            ' A profile is created fresh from the stored path. The address,
                            ' universe, patched and invert values that follow are applied to that
                            ' profile.
                            currentGroup.setProfile(New profile(dmxOut, reader.Value))
                        ElseIf currentText = "address" Then
                            currentAddress.Address = CInt(reader.Value)
                        ElseIf currentText = "universe" Then
                            ' Only a numeric universe value completes an address and adds it to
                            ' the profile. Group elements without profiles carry an empty address
                            ' element and no universe value.
                            If IsNumeric(reader.Value) Then
                                currentAddress.Universe = CInt(reader.Value)
                                If Not IsNothing(currentGroup.getProfile) Then currentGroup.getProfile.addAddress(currentAddress)
                            End If
                        ElseIf currentText = "patched" Then
                            Dim p = currentGroup.getProfile
                            If Not IsNothing(p) Then p.isPatched = CBool(reader.Value)
                        ElseIf currentText = "invertPan" Then
                            Dim p = currentGroup.getProfile
                            If Not IsNothing(p) Then p.invertPan = CBool(reader.Value)
                        ElseIf currentText = "invertTilt" Then
                            Dim p = currentGroup.getProfile
                            If Not IsNothing(p) Then p.invertTilt = CBool(reader.Value)
                            'handle submasters
                        ElseIf currentText = "subSlot" Then
                            ' subSlot selects the submaster and clears it, so it must come before
                            ' the name, percent and pairs of that submaster. Until the first
                            ' subSlot, values go to submaster 0.
                            currentSub = showManager.getSubmaster(CInt(reader.Value))
                            currentSub.clear()
                        ElseIf currentText = "subName" Then
                            currentSub.name = reader.Value
                        ElseIf currentText = "subPercent" Then
                            currentSub.value = CDbl(reader.Value)
                        ElseIf currentText = "subPairGroup" Then
                            currentPairGroup = showManager.groups.findByID(New Guid(reader.Value))
                        ElseIf currentText = "subPairValue" Then
                            currentPairValue = CInt(reader.Value)
                            'handle groupShortcuts
                        ElseIf currentText = "shortcutKey" Then
                            currentShortcut.key = CType(CInt(reader.Value), Windows.Forms.Keys)
                        ElseIf currentText = "shortcutGroup" Then
                            currentShortcut.groups.Add(Guid.Parse(reader.Value))
                        End If
                    End If
                End While
            End If
        Catch error_ As Exception
            log.logError(error_.Message, error_.StackTrace)
        End Try
    End Sub
    ''' <summary>
    ''' Cue data marked as version 0 has its old attribute tag names replaced with the current
    ''' registry names, both opening and closing tags. ShowUpdated is then set. Other versions are
    ''' returned unchanged.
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
    ''' Version 0 palettes stored item types as numbers. Each number is replaced with its registry
    ''' name. The closing tag is part of the search text, so "&lt;type&gt;1&lt;/type&gt;" does not
    ''' also match "&lt;type&gt;10&lt;/type&gt;". ShowUpdated is set when a conversion happens.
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
    ''' Drawing on the form is suspended while the interface loads from the given text, or from
    ''' interface.xml when none is given. Afterwards, the direct children of each top-level control
    ''' are invalidated so they repaint.
    ''' </summary>
    Public Sub loadInterface(Optional ByVal data As String = "")
        common.SuspendDrawing(frmUI)
        If data = "" Then
            data = My.Computer.FileSystem.ReadAllText(common.App_Data & "show\interface.xml")
        End If
        frmUI.LoadInterface(data)
        common.ResumeDrawing(frmUI)
        For Each ctrl As Control In frmUI.Controls
            invalidateChildren(ctrl)
        Next
    End Sub


    Private Sub invalidateChildren(ByVal ctrl As Control)
        For Each ctrlRedraw As Control In ctrl.Controls
            ctrlRedraw.Invalidate()
        Next
    End Sub
    ''' <summary>
    ''' Same undo pattern as saveGroups. The form writes its own layout into InterfaceSave, which is
    ''' then saved as interface.xml.
    ''' </summary>
    Public Sub saveInterface(ByVal description As String, Optional ByVal skipUndo As Boolean = False)
        If Not skipUndo Then updateUndo(saveType.ui, InterfaceSave.ToString)
        InterfaceSave.Clear()
        frmUI.buildInterfaceSave(InterfaceSave)
        My.Computer.FileSystem.WriteAllText(common.App_Data() & "show\interface.xml", InterfaceSave.ToString, False)
        If Not skipUndo Then AddUndo(saveType.ui, InterfaceSave.ToString, description)
    End Sub
#End Region
#Region "advanced file operations"
    ''' <summary>
    ''' Rename a files on the HDD
    ''' </summary>
    ''' <param name="sourceName">The path of the file to modify</param>
    ''' <param name="destinationName">The name of the file to have</param>
    ''' <returns>-1 on failure</returns>
    ''' <remarks></remarks>
    Public Function renameCuelist(ByVal sourceName As String, ByVal destinationName As String) As Integer
        ' Returns 1 when both the file rename and the show's own rename succeed. Returns -1 when
        ' the source file is missing or when either step throws. Any exception is reported to the
        ' user as a bad file name.
        If My.Computer.FileSystem.FileExists(common.App_Data & "show\cues\" & sourceName) Then
            Try
                My.Computer.FileSystem.RenameFile(common.App_Data & "show\cues\" & sourceName, destinationName)
                showManager.renameCuelist(sourceName, destinationName)
                Return 1
            Catch ex As Exception
                MsgBox("invalid character in filename")
                Return -1
            End Try
        End If
        Return -1
    End Function
    Public Sub DeleteCuelist(ByVal name As String)
        ' Undo history is cleared before the file is deleted, so no earlier entry can later reload
        ' cue data for it.
        clearUndo()
        If My.Computer.FileSystem.FileExists(common.App_Data & "show\cues\" & name) Then My.Computer.FileSystem.DeleteFile(common.App_Data & "show\cues\" & name)
    End Sub

    Public Sub clearCuelists()
        ' Deletes every file directly under show\cues after clearing undo. Files in subfolders are
        ' not searched, since GetFiles is called without a search option.
        clearUndo()
        Dim fileL As ReadOnlyCollection(Of String) = My.Computer.FileSystem.GetFiles(common.App_Data & "show\cues\")
        For i As Integer = 0 To fileL.Count - 1
            My.Computer.FileSystem.DeleteFile(fileL.Item(i))
        Next
    End Sub
    'Tracking functions
    Private Function buildTracking(ByVal type As Integer, ByVal data As AttributeData, ByVal c As groupData) As groupData
        ' Marks the source attribute as tracked before copying it into the attribute of that type
        ' in c. The copy therefore carries the tracked flag, and the same groupData is returned.
        data.track = True
        data.CopyTo(c.attributes.getAttribute(type))
        Return c
    End Function
#End Region
End Class
