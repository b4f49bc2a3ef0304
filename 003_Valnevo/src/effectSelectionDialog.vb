''' <summary>
''' Lets the user browse the effect files kept under the app data "effects" folder as a tree, pick
''' one, and create, edit, delete or pin effects and make folders for them. On load, buildEffectList
''' walks that folder recursively to fill tvEffects, and each node's Tag holds its path relative to
''' the effects folder. Every handler reads that Tag to tell an effect (.xml or .effect) from a
''' folder. selectedNode is set by the tree's BeforeSelect and NodeMouseClick handlers and is the
''' state all menu actions work on. On OK the caller reads effectPath and effectName, step editors
''' hand back applyEffect, and pins are reported through the pinEffect event.
''' </summary>
Public Class effectSelectionDialog
    ''' <summary>
    ''' Last node selected or clicked; Nothing until the user touches the tree, which is why most
    ''' handlers test it first.
    ''' </summary>
    Private selectedNode As TreeNode
    ''' <summary>
    ''' Carries a node's relative Tag path; both places that raise it pass True for save.
    ''' </summary>
    Public Event pinEffect(ByVal path As String, ByVal save As Boolean)
    ''' <summary>
    ''' Set by OK to the chosen effect's path relative to the effects folder, or to an empty string
    ''' when a folder or nothing was chosen.
    ''' </summary>
    Public effectPath As String
    Public effectName As String
    ''' <summary>
    ''' Set to the step editor's working effect when a step effect is created or edited here, just
    ''' before this dialog closes with OK.
    ''' </summary>
    Public applyEffect As Effect
    ''' <summary>
    ''' Passed to the node and step editors; its groups also feed the step editor.
    ''' </summary>
    Private showManager As showData

    Public Sub New(ByVal sm As showData)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        showManager = sm
    End Sub

    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click
        ' A folder or no selection still closes with OK, so callers must test for the empty path
        ' rather than rely on DialogResult alone.
        If isEffect(selectedNode) Then
            effectPath = selectedNode.Tag.ToString
            effectName = selectedNode.Text
        Else
            effectPath = ""
            effectName = ""
        End If
        Me.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel_Button.Click
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    ''' <summary>
    ''' Classifies by substring on the Tag, so "fades\red.xml" is an effect and "fades" is a folder;
    ''' a Tag holding ".xml" anywhere, even mid-name, also counts. Nothing gives False.
    ''' </summary>
    Private Function isEffect(ByVal node As TreeNode) As Boolean
        If IsNothing(node) Then
            Return False
        End If
        If (node.Tag.ToString.Contains(".xml") Or node.Tag.ToString.Contains(".effect")) Then
            Return True
        Else
            Return False
        End If
    End Function

    Private Sub effectSelectionDialog_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' The "Effects" node is only a temporary holder: its children become the tree's top-level
        ' nodes, so tvEffects has no single root.
        Dim root As New TreeNode("Effects")
        buildEffectList(root, App_Data() + "effects")
        For Each item As TreeNode In root.Nodes
            tvEffects.Nodes.Add(item)
        Next
        ' Saving in the node editor then runs postSave, so the list reflects the new file.
        AddHandler My.Forms.EffectNodesForm.saveFinished, AddressOf postSave
    End Sub

    ''' <summary>
    ''' Recursive: this level's folders go first, each followed by its own subtree, then this
    ''' level's .xml and .effect files. A file at App_Data() + "effects\fades\red.xml" gets Tag
    ''' "fades\red.xml" and text "red".
    ''' </summary>
    Private Sub buildEffectList(ByVal node As TreeNode, ByVal path As String)
        Dim dirs As System.Collections.ObjectModel.ReadOnlyCollection(Of String) = My.Computer.FileSystem.GetDirectories(path)

        Dim files As System.Collections.ObjectModel.ReadOnlyCollection(Of String)

        For Each startupdir As String In dirs
            Dim dirRoot As New TreeNode
            dirRoot.Text = IO.Path.GetFileName(startupdir)
            ' Remove cuts by character count, so path must begin with App_Data() + "effects\" for
            ' the Tag to come out relative.
            dirRoot.Tag = startupdir.Remove(0, (App_Data() + "effects\").Length)
            dirRoot.ContextMenuStrip = effectContext
            node.Nodes.Add(dirRoot)
            node.Nodes(node.Nodes.Count - 1).ImageIndex = 2
            node.Nodes(node.Nodes.Count - 1).SelectedImageIndex = 2
            buildEffectList(dirRoot, startupdir)
        Next

        'pickup effect files at the current level, push to treeview
        files = My.Computer.FileSystem.GetFiles(path, Microsoft.VisualBasic.FileIO.SearchOption.SearchTopLevelOnly, "*.xml", "*.effect")
        For Each startupfile As String In files
            Dim fileRoot As New TreeNode
            ' Text keeps only what precedes the first dot, so "slow.fade.xml" shows as "slow".
            fileRoot.Text = IO.Path.GetFileName(startupfile).Split("."c)(0)
            fileRoot.Tag = startupfile.Remove(0, (App_Data() + "effects\").Length)
            fileRoot.ContextMenuStrip = effectContext
            Dim file As System.IO.FileInfo = My.Computer.FileSystem.GetFileInfo(startupfile)
            node.Nodes.Add(fileRoot)
            ' Image 3 marks XML effects and image 4 Python .effect files, the same indexes
            ' newEffect uses for nodes it adds by hand.
            If startupfile.Contains(".xml") Then
                node.Nodes(node.Nodes.Count - 1).ImageIndex = 3
                node.Nodes(node.Nodes.Count - 1).SelectedImageIndex = 3
            Else
                node.Nodes(node.Nodes.Count - 1).ImageIndex = 4
                node.Nodes(node.Nodes.Count - 1).SelectedImageIndex = 4
            End If

            ' Read-only files are only greyed out; editEffect and the delete handler do not check
            ' this flag.
            If file.IsReadOnly Then
                node.Nodes(node.Nodes.Count - 1).ForeColor = Color.DimGray
            End If

        Next

    End Sub

    Private Sub chkPin_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)
        tvEffects.Focus()
    End Sub

    ''' <summary>
    ''' Throws away the whole tree and rebuilds it from disk exactly as Load does.
    ''' </summary>
    Private Sub postSave(ByVal effectPath As String)
        Dim root As New TreeNode("Effects")
        tvEffects.Nodes.Clear()
        buildEffectList(root, App_Data() + "effects")
        For Each item As TreeNode In root.Nodes
            tvEffects.Nodes.Add(item)
        Next
    End Sub

    ''' <summary>
    ''' Resolves the target folder: an effect's parent folder, a selected folder itself, or the
    ''' effects root when nothing is selected. Example: Tag "fades\red.xml" splits into "fades" and
    ''' "red.xml", giving thisPath "fades\".
    ''' </summary>
    Private Sub newEffect()
        'first find the current treeview path
        Dim thisPath As String = ""
        Dim thisFolder As TreeNode = Nothing
        If Not IsNothing(selectedNode) Then
            If selectedNode.Tag.ToString.Contains(".xml") Or selectedNode.Tag.ToString.Contains(".effect") Then
                'is an effect, we need the parent folder
                thisFolder = selectedNode.Parent
                Dim dirs() As String = selectedNode.Tag.ToString.Split("\"c)
                If dirs.Length > 1 Then
                    For i As Integer = 0 To dirs.Length - 2
                        thisPath = thisPath + dirs(i) + "\"
                    Next
                End If
            Else
                'is a folder
                thisFolder = selectedNode
                thisPath = selectedNode.Tag.ToString + "\"
            End If
        End If

        'get the type of effect to create & the name
        Dim neDiag As New newEffectDialog
        If neDiag.ShowDialog = Windows.Forms.DialogResult.OK Then
            ' Node effects go to the node editor as .xml, step effects to the step editor as .xml,
            ' and any other type is written as a Python .effect file.
            If neDiag.EffectType = newEffectDialog.EffectTypes.nodes Then
                'create the new effect, and open the node editor
                My.Forms.EffectNodesForm.initialize("effects\" + thisPath + neDiag.EffectName + ".xml", showManager)
                My.Forms.EffectNodesForm.Show()
                My.Forms.EffectNodesForm.BringToFront()
            ElseIf neDiag.EffectType = newEffectDialog.EffectTypes.steps Then
                'create new effect, and open the step-based editor
                Dim ew As New stepEffectDialog("effects\" + thisPath + neDiag.EffectName + ".xml", showManager.groups, showManager, Nothing)
                ew.Show()
                ew.TopMost = True
                ' Closing with OK here leaves effectPath and effectName as they were; the caller
                ' gets the new effect through applyEffect instead.
                applyEffect = ew.workingEffect
                Me.DialogResult = Windows.Forms.DialogResult.OK
                Me.Close()
            Else
                'create python effect
                Dim pyDiag As New pythonDialog("")
                If (pyDiag.ShowDialog = Windows.Forms.DialogResult.OK) Then
                    ' Only the Python branch writes the file itself, then adds one node with the
                    ' same Tag, images and menu buildEffectList would give it, so no rebuild is
                    ' needed.
                    My.Computer.FileSystem.WriteAllText(App_Data() + "effects\" + thisPath + neDiag.EffectName + ".effect", pyDiag.Value, False)
                    Dim newNode As New TreeNode(neDiag.EffectName)
                    newNode.Tag = thisPath + neDiag.EffectName + ".effect"
                    newNode.SelectedImageIndex = 4
                    newNode.ImageIndex = 4
                    newNode.ContextMenuStrip = effectContext
                    If IsNothing(thisFolder) Then
                        tvEffects.Nodes.Add(newNode)
                    Else
                        thisFolder.Nodes.Add(newNode)
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' For .xml the first line holding "&lt;" picks the editor: "&lt;stepEffect&gt;" there opens
    ''' the step editor, anything else the node editor. A file opening with an XML declaration is
    ''' therefore tested on that declaration line and goes to the node editor.
    ''' </summary>
    Private Sub editEffect()
        If Not IsNothing(selectedNode) Then
            Dim path As String = "effects\" + selectedNode.Tag.ToString
            If path.Contains(".xml") Then
                ' Lines are split on the carriage return character only.
                Dim lines As String() = My.Computer.FileSystem.ReadAllText(App_Data() + path).Split(vbCr(0))
                Dim isLinear As Boolean = False
                For i As Integer = 0 To lines.Count - 1
                    If lines(i).Contains("<") Then
                        If lines(i).Contains("<stepEffect>") Then
                            isLinear = True
                        End If
                        Exit For
                    End If
                Next
                If isLinear Then
                    'open linear effect editor
                    Dim newCore As New stepEffectCore
                    newCore.Load(path)
                    Dim ee As New stepEffectDialog(path, showManager.groups, showManager, newCore)
                    ee.Show()
                    ee.TopMost = True
                    applyEffect = ee.workingEffect
                    Me.DialogResult = Windows.Forms.DialogResult.OK
                    Me.Close()
                Else
                    'open node editor
                    My.Forms.EffectNodesForm.initialize(path, showManager)
                    My.Forms.EffectNodesForm.Show()
                    My.Forms.EffectNodesForm.BringToFront()
                End If
            ElseIf path.Contains(".effect") Then
                'edit python effect
                Dim pyDiag As New pythonDialog(My.Computer.FileSystem.ReadAllText(App_Data() + path))
                If (pyDiag.ShowDialog = Windows.Forms.DialogResult.OK) Then
                    My.Computer.FileSystem.WriteAllText(App_Data() + path, pyDiag.Value, False)
                End If
            End If
        End If
    End Sub

    Private Sub NewEffectToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles NewEffectToolStripMenuItem.Click
        newEffect()
    End Sub
    Private Sub EditEffectToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles EditEffectToolStripMenuItem.Click
        editEffect()
    End Sub

    ''' <summary>
    ''' Both this and NodeMouseClick record the node, so a right-click that opens the context menu
    ''' without changing selection still sets selectedNode.
    ''' </summary>
    Private Sub tvEffects_BeforeSelect(ByVal sender As System.Object, ByVal e As System.Windows.Forms.TreeViewCancelEventArgs) Handles tvEffects.BeforeSelect
        selectedNode = e.Node
    End Sub

    Private Sub effectSelectionDialog_Shown(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Shown
        tvEffects.Focus()
    End Sub

    Private Sub DeleteToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DeleteToolStripMenuItem.Click
        ' No and Cancel both abort; only Yes deletes.
        If Not IsNothing(selectedNode) AndAlso MsgBox("Are you sure you want to delete " + selectedNode.Text + "? This will remove it from any show currently using this effect.", MsgBoxStyle.YesNoCancel) = MsgBoxResult.Yes Then
            ' After removal the selection moves to the previous sibling, else the next, else the
            ' parent, which is Nothing at the top level.
            Dim nextNode As TreeNode = Nothing
            If Not IsNothing(selectedNode.PrevNode) Then
                nextNode = selectedNode.PrevNode
            ElseIf Not IsNothing(selectedNode.NextNode) Then
                nextNode = selectedNode.NextNode
            Else
                nextNode = selectedNode.Parent
            End If
            Dim localPath As String = App_Data() + "effects\" + selectedNode.Tag.ToString
            ' A folder node's Tag names a directory, so FileExists is False and only its tree node
            ' is removed; the directory stays on disk.
            If My.Computer.FileSystem.FileExists(localPath) Then
                ' The file is deleted outright: Mono's recycle-bin form of DeleteFile fails.
                My.Computer.FileSystem.DeleteFile(localPath)
            End If
            selectedNode.Remove()
            tvEffects.SelectedNode = nextNode
        End If
    End Sub

    Private Sub tvEffects_NodeMouseClick(ByVal sender As System.Object, ByVal e As System.Windows.Forms.TreeNodeMouseClickEventArgs) Handles tvEffects.NodeMouseClick
        selectedNode = e.Node
    End Sub


    Private Sub PinEffectToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles PinEffectToolStripMenuItem.Click
        ' Pins from the context menu and keeps the dialog open, unlike PinButton.
        If selectedNode.Tag.ToString.Contains(".xml") Or selectedNode.Tag.ToString.Contains(".effect") Then
            RaiseEvent pinEffect(selectedNode.Tag.ToString, True)
        End If
    End Sub

    ''' <summary>
    ''' Finds the target folder the same way newEffect does, then adds the new folder node under it,
    ''' or at the top level when no node is selected.
    ''' </summary>
    Private Sub NewFolderToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles NewFolderToolStripMenuItem.Click
        Dim thisPath As String = ""
        Dim thisFolder As TreeNode = Nothing
        If Not IsNothing(selectedNode) Then
            If selectedNode.Tag.ToString.Contains(".xml") Or selectedNode.Tag.ToString.Contains(".effect") Then
                'is an effect, we need the parent folder
                thisFolder = selectedNode.Parent
                Dim dirs() As String = selectedNode.Tag.ToString.Split("\"c)
                If dirs.Length > 1 Then
                    For i As Integer = 0 To dirs.Length - 2
                        thisPath = thisPath + dirs(i) + "\"
                    Next
                End If
            Else
                'is a folder
                thisFolder = selectedNode
                thisPath = selectedNode.Tag.ToString + "\"
            End If
        End If
        Dim inp As New textDialog("New Folder", "New Folder Name")
        If inp.ShowDialog = Windows.Forms.DialogResult.OK Then
            My.Computer.FileSystem.CreateDirectory(App_Data() + "effects\" + thisPath + inp.Value)
            Dim folderNodes As TreeNodeCollection = tvEffects.Nodes
            If Not IsNothing(thisFolder) Then folderNodes = thisFolder.Nodes
            folderNodes.Add(inp.Value)
            ' Tag is relative, e.g. "fades\" + "soft" gives "fades\soft", matching tags from
            ' buildEffectList.
            folderNodes(folderNodes.Count - 1).Tag = thisPath + inp.Value
            folderNodes(folderNodes.Count - 1).ImageIndex = 2
            folderNodes(folderNodes.Count - 1).SelectedImageIndex = 2
            folderNodes(folderNodes.Count - 1).ContextMenuStrip = effectContext
        End If
    End Sub

    ''' <summary>
    ''' Always creates the folder directly in the effects folder, since thisPath stays empty.
    ''' </summary>
    Private Sub NewFolderToolStripMenuItem1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles NewFolderToolStripMenuItem1.Click
        Dim thisPath As String = ""

        Dim inp As New textDialog("New Folder", "New Folder Name")
        If inp.ShowDialog = Windows.Forms.DialogResult.OK Then
            My.Computer.FileSystem.CreateDirectory(App_Data() + "effects\" + thisPath + inp.Value)
            tvEffects.Nodes.Add(inp.Value)
            tvEffects.Nodes(tvEffects.Nodes.Count - 1).Tag = thisPath + inp.Value
            tvEffects.Nodes(tvEffects.Nodes.Count - 1).ImageIndex = 2
            tvEffects.Nodes(tvEffects.Nodes.Count - 1).SelectedImageIndex = 2
            tvEffects.Nodes(tvEffects.Nodes.Count - 1).ContextMenuStrip = effectContext
        End If
    End Sub

    ''' <summary>
    ''' Raises pinEffect and closes without setting DialogResult, so effectPath and effectName are
    ''' not set by this path.
    ''' </summary>
    Private Sub PinButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles PinButton.Click
        If Not IsNothing(selectedNode) AndAlso (selectedNode.Tag.ToString.Contains(".xml") Or selectedNode.Tag.ToString.Contains(".effect")) Then
            RaiseEvent pinEffect(selectedNode.Tag.ToString, True)
            Me.Close()
        Else
            MsgBox("Please select an effect before pinning.", MsgBoxStyle.Exclamation)
        End If
    End Sub
End Class
