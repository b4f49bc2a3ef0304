''' <summary>
''' Lets the user choose an attribute name and category, either from a sorted list of known
''' attributes or by typing a new name and picking a category. The constructor stores the passed-in
''' text and calls init. init merges the default categories with registry entries into AttributeList
''' and mirrors it into the list view. OK copies the choice into the public Attribute and category
''' fields and closes with DialogResult.OK, so callers read those fields after the dialog returns.
''' </summary>
Public Class nodeAttributeDialog
    Public Attribute As String
    Public category As AttributeRegistry.AttributeCategory
    Public AttributeList As New List(Of AttributeRegistry.AttributeAndCategory)

    Public Sub New(ByVal Text As String)

        ' This call is required by the designer.
        InitializeComponent()
        Attribute = Text
        Me.txtAttribute.Text = Text

        'fill default list
        init()
    End Sub

    Private Sub init()
        'add system categories
        For i As Integer = 0 To AttributeRegistry.DefaultAttributeCategories.Count - 1
            AttributeList.Add(AttributeRegistry.DefaultAttributeCategories.Item(i))
        Next

        'add unique registry items
        For i As Integer = 0 To AttributeRegistry.registry.Count - 1
            ' A registry entry is added only if no entry with the same name is already in the
            ' list. Defaults therefore win over registry duplicates, and repeated registry names
            ' appear once.
            Dim found As Boolean = False
            For j As Integer = 0 To AttributeList.Count - 1
                If AttributeRegistry.registry.Item(i).Attribute = AttributeList.Item(j).Attribute Then
                    found = True
                    Exit For
                End If
            Next
            If found = False Then
                AttributeList.Add(AttributeRegistry.registry.Item(i))
            End If
        Next

        'sort the items
        AttributeList.Sort(Function(x, y) String.Compare(x.Attribute, y.Attribute))

        'add items to listview
        For index As Integer = 0 To AttributeList.Count - 1
            ' Rows are added after sorting and in AttributeList order, so a list view index equals
            ' the AttributeList index read back in OK_Button_Click.
            Dim newItem As New ListViewItem(AttributeList.Item(index).Attribute)
            newItem.SubItems.Add(AttributeList.Item(index).Category.ToString)

            'make the currently selected item show up as selected
            If AttributeList.Item(index).Attribute = Attribute Then
                ' Preselects the row whose name matches the text the dialog was opened with.
                newItem.Selected = True
            End If

            lvAttributes.Items.Add(newItem)
        Next

        lvAttributes.Select()
    End Sub

    Private Function createAttribute(ByVal Name As String, ByVal category As AttributeRegistry.AttributeCategory) As AttributeRegistry.AttributeAndCategory
        Dim newAttr As New AttributeRegistry.AttributeAndCategory
        newAttr.Attribute = Name
        newAttr.Category = category
        Return newAttr
    End Function

    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click

        If radList.Checked = True Then
            If lvAttributes.SelectedIndices.Count > 0 Then

                ' Only the first selected index is used.
                Attribute = AttributeList.Item(lvAttributes.SelectedIndices(0)).Attribute
                category = AttributeList.Item(lvAttributes.SelectedIndices(0)).Category

            Else
                MsgBox("Select an attribute.", MsgBoxStyle.Exclamation)
                Return
            End If
        Else
            ' Only typed names are checked for illegal characters; list entries are taken as they
            ' are.
            If common.ContainsIllegalXMLCharacter(txtAttribute.Text) = False Then
                If cmbCategory.SelectedIndex > -1 Then
                    Attribute = txtAttribute.Text
                    ' Combo index 0 maps to category value 1, e.g. index 2 gives 3, so the combo
                    ' items must follow the category order offset by one.
                    category = cmbCategory.SelectedIndex + 1
                Else
                    MsgBox("Select a category.", MsgBoxStyle.Exclamation)
                    Return
                End If
            Else
                MsgBox("Name contains illegal character (&,<,>,/,\).", MsgBoxStyle.Exclamation)
                Return
            End If
        End If

        DialogResult = System.Windows.Forms.DialogResult.OK
        Me.Close()

    End Sub

    Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel_Button.Click
        DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    Private Sub textDialog_Shown(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Shown
        lvAttributes.Focus()
    End Sub

    Private Sub radList_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles radList.CheckedChanged
        ' Enables only the input mode that matches the radio button, so OK reads from just one
        ' source.
        Me.txtAttribute.Enabled = Not radList.Checked
        Me.cmbCategory.Enabled = Not radList.Checked
        Me.lvAttributes.Enabled = radList.Checked
    End Sub
End Class
