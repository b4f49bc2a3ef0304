''' <summary>
''' Builds one row of a reorderable list from a narrow toggle on the left and a list item filling
''' the rest, with both child controls registered in uiControls so they draw and receive input.
''' ToggleValue, Selected and Name forward to the children. A right-click on the list item opens a
''' context menu whose five entries each raise a matching item event. A left-click raises
''' itemClicked, and a toggle change raises itemToggled. Every event passes this row as sender, so
''' the list owning it can act on the row itself.
''' </summary>
Public Class uiOrderableListItem
    Inherits uiControl

    Dim buttonDown As Boolean
    Public buttonUpResource As String
    Public buttonDownResource As String
    Public bgColor As Color = Color.Gray

    Private WithEvents listItem As uiListItem
    Private WithEvents toggle As uiToggle
    Private WithEvents menu As System.Windows.Forms.ContextMenuStrip

    Public Event itemClicked(ByVal sender As Object, ByVal e As MouseEventArgs)
    Public Event itemClosed(ByVal sender As Object, ByVal e As EventArgs)
    Public Event itemToggled(ByVal sender As Object, ByVal e As EventArgs)
    Public Event itemSelectGroups(ByVal sender As Object, ByVal e As EventArgs)
    Public Event itemUpdateGroups(ByVal sender As Object, ByVal e As EventArgs)
    Public Event itemMoveUp(ByVal sender As Object, ByVal e As EventArgs)
    Public Event itemMoveDown(ByVal sender As Object, ByVal e As EventArgs)


    Public Overloads Property ToggleValue As Boolean
        Get
            Return toggle.Value
        End Get
        Set(ByVal value As Boolean)
            toggle.Value = value
        End Set
    End Property
    Public Overloads Property Selected As Boolean
        Get
            Return listItem.Selected
        End Get
        Set(ByVal value As Boolean)
            listItem.Selected = value
        End Set
    End Property

    ''' <summary>
    ''' Shadows the base Name so that setting it also updates the label shown by the inner list
    ''' item.
    ''' </summary>
    Public Overloads Property Name As String
        Get
            Return MyBase.Name
        End Get
        Set(ByVal value As String)
            MyBase.Name = value
            listItem.Name = value
        End Set
    End Property

    Public Sub New(ByVal owner As container)
        MyBase.New(owner)

        ' The children are created with Parent as their owner, so they draw on the same surface
        ' and use the same coordinates as this row.
        listItem = New uiListItem(Parent)
        toggle = New uiToggle(Parent)
        menu = New System.Windows.Forms.ContextMenuStrip

        uiControls.Add(toggle)
        uiControls.Add(listItem)

        menu.Items.Add("Remove")
        menu.Items.Add("Select Groups")
        menu.Items.Add("Update Groups")
        menu.Items.Add("Move Up")
        menu.Items.Add("Move Down")

        ' Handlers are bound by index, so they depend on the order of the Add calls above;
        ' inserting a menu entry requires shifting these indices.
        AddHandler menu.Items(0).Click, AddressOf menuRemove
        AddHandler menu.Items(1).Click, AddressOf menuSelect
        AddHandler menu.Items(2).Click, AddressOf updateGroups
        AddHandler menu.Items(3).Click, AddressOf moveUp
        AddHandler menu.Items(4).Click, AddressOf moveDown


    End Sub

    ''' <summary>
    ''' Each menu handler ignores the clicked menu item and raises the event with Me, so listeners
    ''' receive the row.
    ''' </summary>
    Private Sub menuRemove(ByVal sender As Object, ByVal e As EventArgs)
        RaiseEvent itemClosed(Me, e)
    End Sub
    Private Sub menuSelect(ByVal sender As Object, ByVal e As EventArgs)
        RaiseEvent itemSelectGroups(Me, e)
    End Sub
    Private Sub updateGroups(ByVal sender As Object, ByVal e As EventArgs)
        RaiseEvent itemUpdateGroups(Me, e)
    End Sub
    Private Sub moveUp(ByVal sender As Object, ByVal e As EventArgs)
        RaiseEvent itemMoveUp(Me, e)
    End Sub
    Private Sub moveDown(ByVal sender As Object, ByVal e As EventArgs)
        RaiseEvent itemMoveDown(Me, e)
    End Sub

    ''' <summary>
    ''' The toggle takes a 15 px strip on the left, and the list item starts 3 px after it with a
    ''' width that also leaves 3 px at the right. For example, X=0 and width 200 give a toggle from
    ''' 0 to 15 and a list item from 18 to 197.
    ''' </summary>
    Private Sub uiOrderableListItem_Resized(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Resized

        Dim spacing As Integer = 3
        Dim thumbWidth As Integer = 15

        toggle.Bounds = New Rectangle(Bounds.X, Bounds.Y, thumbWidth, Bounds.Height)
        listItem.Bounds = New Rectangle(toggle.Bounds.Right + spacing, Bounds.Y, Bounds.Right - toggle.Bounds.Right - spacing * 2, Bounds.Height)


    End Sub
    ''' <summary>
    ''' Loads the named embedded image, scales it into bounds and draws it onto gr. The stream and
    ''' the bitmap are disposed as soon as the drawing finishes.
    ''' </summary>
    Public Sub addEmbeddedImage(ByVal name As String, ByVal bounds As Rectangle, ByVal gr As Graphics)

        Dim asm As System.Reflection.Assembly = System.Reflection.Assembly.GetExecutingAssembly()
        ' Embedded resources are looked up by a name prefixed with "Valnevo.", so callers pass
        ' only the file part.
        Using imageStream As System.IO.Stream = asm.GetManifestResourceStream("Valnevo." & name), bmp As New Bitmap(imageStream)
            gr.DrawImage(bmp, bounds)
        End Using

    End Sub

    Private Sub listItem_MouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles listItem.MouseClick

        If e.Button = Windows.Forms.MouseButtons.Right Then
            ' The click location is converted to screen coordinates through Parent, the surface
            ' whose coordinates Bounds also uses, so the menu opens under the pointer.
            menu.Show(Parent.PointToScreen(e.Location))
        ElseIf e.Button = Windows.Forms.MouseButtons.Left Then
            RaiseEvent itemClicked(Me, e)
        End If

    End Sub
    Private Sub toggle_toggled(ByVal sender As Object, ByVal e As EventArgs) Handles toggle.toggled

        RaiseEvent itemToggled(Me, e)

    End Sub

End Class
