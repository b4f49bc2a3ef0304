''' <summary>
''' Shows the registered Bindables as a tree of their BindingPath parts. The selected node's Tag
''' holds the chosen Bindable.
''' </summary>
Public Class BindingBrowserDialog

    ''' <summary>
    ''' deviceBindables True lists the Bindables of the MIDI devices (the MIDI In and Out nodes);
    ''' False lists those of the program's own controls and panels (the Bindable Control node).
    ''' </summary>
    Public Sub New(ByVal deviceBindables As Boolean)
        InitializeComponent()
        tvBindables.BeginUpdate()
        For Each bindable As Bindable In GetBindables(deviceBindables)
            Dim nodes As TreeNodeCollection = tvBindables.Nodes
            Dim node As TreeNode = Nothing
            ' Each path part is one level: "Dev\Input\Channel 1\Note 60" is four nodes deep.
            For Each part As String In bindable.BindingPath.Path
                If nodes.ContainsKey(part) Then
                    node = nodes(part)
                Else
                    node = nodes.Add(part, part)
                End If
                nodes = node.Nodes
            Next
            If node IsNot Nothing Then node.Tag = bindable
        Next
        tvBindables.EndUpdate()
    End Sub

    ''' <summary>
    ''' The registered Bindables that belong, or with deviceBindables False do not belong, to a
    ''' binding source, in registration order.
    ''' </summary>
    Friend Shared Function GetBindables(ByVal deviceBindables As Boolean) As List(Of Bindable)
        Dim sourceBindables As New HashSet(Of Bindable)
        For Each source As BindingSource In BindingRegistry.bindingSources
            sourceBindables.UnionWith(source.Bindables)
        Next
        Dim list As New List(Of Bindable)
        For Each bindable As Bindable In BindingRegistry.bindableObjects
            If sourceBindables.Contains(bindable) = deviceBindables Then list.Add(bindable)
        Next
        Return list
    End Function

    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click
        Me.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel_Button.Click
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    ''' <summary>
    ''' Mono destroys a dialog's handle when it closes, and a TreeView without a handle reports only
    ''' the node set while it had none. The chosen node is set again, so the callers still read it.
    ''' </summary>
    Protected Overrides Sub DestroyHandle()
        Dim chosen As TreeNode = tvBindables.SelectedNode
        MyBase.DestroyHandle()
        tvBindables.SelectedNode = chosen
    End Sub

    ''' <summary>
    ''' OK is enabled only on a node that holds a Bindable, since the callers load the Tag.
    ''' </summary>
    Private Sub tvBindables_AfterSelect(ByVal sender As Object, ByVal e As TreeViewEventArgs) Handles tvBindables.AfterSelect
        OK_Button.Enabled = TypeOf e.Node.Tag Is Bindable
    End Sub
End Class
