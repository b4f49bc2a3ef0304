''' <summary>
''' The node editors' settings panel edits the selected nodes through its grid.
''' </summary>
Public Class NodeSettingsPanelTests

    Private Shared Function FindItem(item As GridItem, label As String) As GridItem
        If item.Label = label Then Return item
        For Each child As GridItem In item.GridItems
            Dim found As GridItem = FindItem(child, label)
            If found IsNot Nothing Then Return found
        Next
        Return Nothing
    End Function

    Private Shared Function FindTextBox(c As Control) As TextBox
        For Each child As Control In c.Controls
            If TypeOf child Is TextBox Then Return DirectCast(child, TextBox)
            Dim found As TextBox = FindTextBox(child)
            If found IsNot Nothing Then Return found
        Next
        Return Nothing
    End Function

    <Fact>
    Public Sub ASettingTypedInTheGridReachesEverySelectedNode()
        Using form As New Form With {.Size = New Size(300, 400)}
            Dim panel As New NodeSettingsPanel With {.Dock = DockStyle.Fill}
            form.Controls.Add(panel)
            form.Show()
            Dim nodes As New List(Of Node) From {New IfGreaterNode(New GroupNodeContainer), New IfGreaterNode(New GroupNodeContainer)}
            panel.SetNodes(nodes)
            Application.DoEvents()

            Dim root As GridItem = panel.SettingsGrid.SelectedGridItem
            While root.Parent IsNot Nothing
                root = root.Parent
            End While
            Assert.NotNull(FindItem(root, "HaltOutputOnDisconnectedElse"))
            Assert.Null(FindItem(root, "Name"))

            ' The user picks the row, types the new title and presses Enter.
            panel.SettingsGrid.SelectedGridItem = FindItem(root, "Title")
            Application.DoEvents()
            Dim editor As TextBox = FindTextBox(panel.SettingsGrid)
            editor.Text = "Dimmer Curve"
            Dim enter As Message = Message.Create(editor.Handle, &H100, New IntPtr(Keys.Enter), IntPtr.Zero)
            editor.PreProcessMessage(enter)

            Assert.Equal({"Dimmer Curve", "Dimmer Curve"}, nodes.Select(Function(n) n.Title))
        End Using
    End Sub

End Class
