''' <summary>
''' A modal dialog that shows the folders under the application's effects data directory as a tree,
''' lets the user pick one, and lets them create new folders. On load, buildEffectList walks the
''' directories recursively and stores each folder's path, relative to the effects root, in the
''' node's Tag. BeforeSelect and NodeMouseClick both record the node in selectedNode. The OK handler
''' reads selectedNode to fill effectPath and effectName, and the context-menu handler reads it to
''' decide where a new folder goes. Callers read effectPath and effectName after ShowDialog returns
''' OK.
''' </summary>
Public Class effectFolderDialog

    Dim selectedNode As TreeNode 'pre selected node in effects tree

    Public Event pinEffect(ByVal path As String, ByVal save As Boolean)

    Public effectPath As String
    Public effectName As String

    Private Sub OK_Button_Click(ByVal sender As Object, ByVal e As EventArgs) Handles OK_Button.Click
        ' Without a selected or clicked node, OK does nothing and the dialog stays open.
        If selectedNode Is Nothing Then Return
        ' Tag holds the path relative to the effects folder, e.g. "fire\sparks", not the full disk
        ' path.
        effectPath = selectedNode.Tag.ToString
        effectName = selectedNode.Text
        DialogResult = Windows.Forms.DialogResult.OK
        Close()
    End Sub

    Private Sub Cancel_Button_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Cancel_Button.Click
        DialogResult = Windows.Forms.DialogResult.Cancel
        Close()
    End Sub

    Private Function isEffect(ByVal node As TreeNode) As Boolean
        ' A node counts as an effect when its Tag contains ".xml" or ".effect" anywhere, not only
        ' as the extension.
        If (node.Tag.ToString.Contains(".xml") Or node.Tag.ToString.Contains(".effect")) Then
            Return True
        Else
            Return False
        End If
    End Function

    Private Sub effectSelectionDialog_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
        ' A temporary root collects the top-level folders, and only its children are added to the
        ' tree, so "Effects" itself never appears.
        Dim node As New TreeNode("Effects")

        'get list of nodes, then add to tree
        buildEffectList(node, App_Data() & "effects")

        For Each n As TreeNode In node.Nodes
            tvEffects.Nodes.Add(n)
        Next

    End Sub
    ''' <summary>
    ''' Depth-first recursion builds each subfolder's nodes under its parent's node; only
    ''' directories are added, files are never listed.
    ''' </summary>
    Private Sub buildEffectList(ByVal node As TreeNode, ByVal path As String)
        Dim dirs = My.Computer.FileSystem.GetDirectories(path)
        For Each dir As String In dirs

            Dim child As New TreeNode
            child.Text = IO.Path.GetFileName(dir)
            ' Strips the effects root prefix, so App_Data() & "effects\fire\sparks" gives
            ' "fire\sparks".
            child.tag = dir.Remove(0, (App_Data() & "effects\").Length)
            child.contextmenustrip = effectContext
            node.Nodes.Add(child)

            ' The last node added is child; image index 2 is the folder icon.
            node.Nodes(node.Nodes.Count - 1).imageindex = 2
            node.Nodes(node.Nodes.Count - 1).selectedimageindex = 2

            'recursion into subfolders
            buildEffectList(child, dir)


        Next

    End Sub
    Private Sub tvEffects_BeforeSelect(ByVal sender As Object, ByVal e As TreeViewCancelEventArgs) Handles tvEffects.BeforeSelect
        ' Right-clicking does not select a TreeView node, so NodeMouseClick also updates
        ' selectedNode to make the context menu act on the clicked node.
        selectedNode = e.Node
    End Sub


    Private Sub effectSelectionDialog_Shown(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Shown
        tvEffects.Focus()

    End Sub


    Private Sub tvEffects_NodeMouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeNodeMouseClickEventArgs) Handles tvEffects.NodeMouseClick
        selectedNode = e.Node
    End Sub


    Private Sub NewFolderToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles NewFolderToolStripMenuItem.Click
        Dim activeString As String = ""
        Dim activeNode As TreeNode = Nothing

        If Not IsNothing(selectedNode) Then
            ' For an effect node, the new folder goes in the effect's parent: Tag
            ' "fire\sparks.xml" splits into "fire" and "sparks.xml", giving activeString "fire\".
            If (selectedNode.Tag.ToString.Contains(".xml") Or selectedNode.Tag.ToString.Contains(".effect")) Then
                activeNode = selectedNode.Parent
                Dim treePath As String() = selectedNode.Tag.ToString.Split("\")
                If treePath.Length > 1 Then
                    For i As Integer = 0 To treePath.Length - 2
                        activeString &= treePath(i) & "\"
                    Next
                End If
            Else 'it's a folder
                ' For a folder node, the new folder goes inside it, so Tag "fire" gives "fire\".
                activeNode = selectedNode
                activeString = selectedNode.Tag.ToString & "\"
            End If

        End If
        Dim fd As New textDialog("New Folder", "New Folder Name")


        If fd.ShowDialog = Windows.Forms.DialogResult.OK Then
            ' The folder is created on disk first; then a node with the matching relative Tag,
            ' folder icon and context menu is appended under activeNode.
            My.Computer.FileSystem.CreateDirectory(App_Data() & "effects\" & activeString & fd.Value)
            activeNode.Nodes.Add(fd.Value)
            activeNode.Nodes(activeNode.Nodes.Count - 1).Tag = activeString & fd.Value
            activeNode.Nodes(activeNode.Nodes.Count - 1).imageindex = 2
            activeNode.Nodes(activeNode.Nodes.Count - 1).selectedimageindex = 2
            activeNode.Nodes(activeNode.Nodes.Count - 1).ContextMenuStrip = effectContext
        End If
    End Sub


    Private Sub NewFolderToolStripMenuItem1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles NewFolderToolStripMenuItem1.Click
        Dim activeString As String = ""
        Dim fd As New textDialog("New Folder", "New Folder Name")

        If fd.ShowDialog = Windows.Forms.DialogResult.OK Then
            ' activeString stays empty here, so the folder is created directly under the effects
            ' root and its node is added at the tree's top level.
            My.Computer.FileSystem.CreateDirectory(App_Data() & "effects\" & activeString & fd.Value)
            tvEffects.Nodes.Add(fd.Value)
            tvEffects.Nodes(tvEffects.Nodes.Count - 1).Tag = activeString & fd.Value
            tvEffects.Nodes(tvEffects.Nodes.Count - 1).imageindex = 2
            tvEffects.Nodes(tvEffects.Nodes.Count - 1).selectedimageindex = 2
            tvEffects.Nodes(tvEffects.Nodes.Count - 1).ContextMenuStrip = effectContext
        End If
    End Sub
End Class
