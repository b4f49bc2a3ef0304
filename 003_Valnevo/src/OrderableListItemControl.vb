Imports System.Drawing
Imports System.Windows.Forms
Imports System.Reflection

Public Class OrderableListItemControl
    Inherits BaseControl
    Public buttonUpResource As String
    Public buttonDownResource As String
    Private buttonDown As Boolean
    Public bgColor As Color = Drawing.Color.Gray

    'The contents of this control
    Private WithEvents listItem As ListItemControl
    Private WithEvents toggle As ToggleControl

    'A context menu for when the user right-clicks
    Private WithEvents menu As New ContextMenuStrip

    Public Property ToggleValue() As Boolean
        Get
            Return toggle.Value
        End Get
        Set(value As Boolean)
            toggle.Value = value
        End Set
    End Property

    Public Property Selected() As Boolean
        Get
            Return listItem.Selected
        End Get
        Set(value As Boolean)
            listItem.Selected = value
        End Set
    End Property

    ''' <summary>
    ''' Raised when the mouse clicks; is passed the raw mouse click arguments in case
    ''' parent needs to know stuff about where you clicked.
    ''' </summary>
    ''' <param name="sender">The object raising the event</param>
    ''' <param name="e">The mouse button that was clicked in each event is passed to parent</param>
    Public Event itemClicked(sender As Object, e As MouseEventArgs)
    ''' <summary>
    ''' Raised immediately prior to the control being removed; is not passed arguments
    ''' </summary>
    ''' <param name="sender">The object raising the event</param>
    ''' <param name="e">Not currently used</param>
    Public Event itemClosed(sender As Object, e As System.EventArgs)
    ''' <summary>
    ''' Raised when the toggle state is changed; is not passed arguments
    ''' </summary>
    ''' <param name="sender">The object raising the event</param>
    ''' <param name="e">Not currently used</param>
    Public Event itemToggled(sender As Object, e As EventArgs)

    ''' <summary>
    ''' Raised when the user selects "Select Groups" from the context menu
    ''' </summary>
    ''' <param name="sender">The object raising the event</param>
    ''' <param name="e">Not currently used</param>
    Public Event itemSelectGroups(sender As Object, e As EventArgs)

    ''' <summary>
    ''' Raised when the user selects "Update Groups" from the context menu
    ''' </summary>
    ''' <param name="sender">The object raising the event</param>
    ''' <param name="e">Not currently used</param>
    Public Event itemUpdateGroups(sender As Object, e As EventArgs)

    ''' <summary>
    ''' Raised when the user selects the move up command
    ''' </summary>
    ''' <param name="sender">The object raising the event</param>
    ''' <param name="e">Not currently used</param>
    Public Event itemMoveUp(sender As Object, e As EventArgs)

    ''' <summary>
    ''' Raised when the user selects the move down command
    ''' </summary>
    ''' <param name="sender">The object raising the event</param>
    ''' <param name="e">Not currently used</param>
    Public Event itemMoveDown(sender As Object, e As EventArgs)

    Public Overloads Property Name As String
        Get
            Return MyBase.Name
        End Get
        Set(ByVal value As String)
            MyBase.Name = value
            ' The inner list item gets the same name, so the two stay in step.
            listItem.Name = value
        End Set
    End Property

    Public Sub New(ByVal owner As Container, ByVal path As BindingPath)
        MyBase.New(owner, path)

        'Create the list item and the toggle control
        listItem = New ListItemControl(Me.Parent, Me.BindingPath.Append("Select"))
        toggle = New ToggleControl(Me.Parent, Me.BindingPath.Append("Toggle"))

        'Add the controls to the list
        uiControls.Add(toggle)
        uiControls.Add(listItem)

        'Create the context menu
        menu.Items.Add("Remove")
        menu.Items.Add("Select Groups")
        menu.Items.Add("Update Groups")
        menu.Items.Add("Move Up")
        menu.Items.Add("Move Down")
        ' Handlers are wired by position, so these indexes must follow the order of the Add calls
        ' above; reordering the items without updating these lines would run the wrong action.
        AddHandler menu.Items(0).Click, AddressOf menuRemove
        AddHandler menu.Items(1).Click, AddressOf menuSelect
        AddHandler menu.Items(2).Click, AddressOf updateGroups
        AddHandler menu.Items(3).Click, AddressOf moveUp
        AddHandler menu.Items(4).Click, AddressOf moveDown
    End Sub

    Private Sub menuRemove(sender As Object, e As EventArgs)
        ' This control does not remove itself; the list handling itemClosed must do it.
        RaiseEvent itemClosed(Me, e)
    End Sub

    ''' <summary>
    ''' Fired when the user selects to select the groups in the context menu;
    ''' bubbles the event through to the parent so it can process
    ''' </summary>
    ''' <param name="sender">The object raising the event</param>
    ''' <param name="e">Not currently used</param>
    Private Sub menuSelect(sender As Object, e As EventArgs)
        RaiseEvent itemSelectGroups(Me, e)
    End Sub

    Private Sub updateGroups(sender As Object, e As EventArgs)
        RaiseEvent itemUpdateGroups(Me, e)
    End Sub

    Private Sub moveUp(sender As Object, e As EventArgs)
        RaiseEvent itemMoveUp(Me, e)
    End Sub

    Private Sub moveDown(sender As Object, e As EventArgs)
        RaiseEvent itemMoveDown(Me, e)
    End Sub

    ''' <summary>
    ''' Runs when this control changes size - shuffles the interior objects
    ''' around to suit the proportions of the new control
    ''' 
    ''' This is a pretty discouraged way of doing things - in general, the control
    ''' itself should have a set geometry that is decided by the program and fit
    ''' within whatever box the program gives you.
    ''' </summary>
    Overrides Sub ControlLayout()
        Dim spacing As Integer = 3  'Spacing between components
        Dim toggleW As Integer = 15  'Width of the toggle box

        'Rearrange the objects based on their current layout
        'Toggle goes on the left
        toggle.Bounds = New Rectangle(Me.Bounds.X, Bounds.Y, toggleW, Me.Bounds.Height)

        'List Item takes up the rest of the space, with some padding
        listItem.Bounds = New Rectangle( _
            toggle.Bounds.Right + spacing, _
            Bounds.Y, _
            Bounds.Right - toggle.Bounds.Right - spacing * 2, _
            Bounds.Height)
    End Sub

    Private Sub uiOrderableListItem_Resized(sender As Object, e As EventArgs) Handles Me.Resized
        ' Re-runs the layout on every size change so the children track the new bounds.
        Layout()
    End Sub

    ''' <summary>
    ''' Draws an item from the resources folder into a certain space in the drawing
    ''' graphics object
    ''' </summary>
    ''' <param name="name">The name of the resource, INCLUDING its extension. Must be exact, including capitalization.</param>
    Public Sub addEmbeddedImage(ByVal name As String, ByVal bounds As Rectangle, ByVal gr As Graphics)
        ' The lookup is prefixed with "Valnevo." and is case sensitive; an unmatched name gives
        ' no stream, and building the bitmap from it throws.
        Using resource As IO.Stream = [Assembly].GetExecutingAssembly().GetManifestResourceStream("Valnevo." + name)
            Using bmp As New System.Drawing.Bitmap(resource)
                gr.DrawImage(bmp, bounds)
            End Using
        End Using
    End Sub

    Private Sub listItem_MouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles listItem.MouseClick
        'If the right mouse button was clicked, show the context menu
        If e.Button = Windows.Forms.MouseButtons.Right Then
            ' The click location is converted through Parent because the list item lies in the
            ' parent's coordinate space.
            menu.Show(Me.Parent.PointToScreen(e.Location))
        ElseIf e.Button = Windows.Forms.MouseButtons.Left Then
            ' Only left clicks reach the owner; middle and other buttons are ignored.
            RaiseEvent itemClicked(Me, e)
        End If
    End Sub

    Private Sub toggle_toggled(sender As Object, e As EventArgs) Handles toggle.toggled
        ' Me is passed as sender, so the owner sees this list entry rather than the inner toggle.
        RaiseEvent itemToggled(Me, e)
    End Sub
End Class
