''' <summary>
''' Dialog that lets the user choose which currently tracked attributes of an AttributeList stay
''' tracked. The constructor lists only tracked attributes, each shown by its registry name and
''' starting checked. OK writes each item's checked state back to the matching attribute's track
''' flag and closes; Cancel closes without changes.
''' </summary>
Public Class attributeDialog

    Public Attributes As AttributeList

    Public Sub New(ByVal attr As AttributeList)
        Me.InitializeComponent()

        Attributes = attr

        lstAttributes.Items.Clear()

        For i As Integer = 0 To attr.getAttributeCount - 1
            If attr.getAttributeByIndex(i).track Then lstAttributes.Items.Add(AttributeRegistry.getName(attr.getAttributeByIndex(i).type), attr.getAttributeByIndex(i).track)
        Next
    End Sub

    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click
        Dim types As List(Of Integer) = Attributes.getTypeList()

        ' Pairs types(i) with the attribute at index i and finds its item by registry name;
        ' untracked attributes have no item and keep their flag.
        For i As Integer = 0 To types.Count - 1
            For a As Integer = 0 To lstAttributes.Items.Count - 1
                If AttributeRegistry.getIndex(lstAttributes.Items(a).ToString()) = types(i) Then
                    Attributes.getAttributeByIndex(i).track = lstAttributes.GetItemChecked(a)
                End If
            Next
        Next


        DialogResult = Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel_Button.Click
        DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    Private Sub attributeDialog_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

    End Sub
End Class
