''' <summary>
''' Abstract base for containers that hold child controls, each wrapped in its own CellControl, and
''' that re-run Layout whenever their contents, Margin or size change. AddControl places the child
''' in a new cell appended to uiControls. RemoveControl drops only the first cell whose own
''' uiControls contain the child, and ClearControls drops every cell. Setting Background invalidates
''' the parent instead of laying out again. draw fills Bounds with that brush before the base
''' drawing, so the fill lies underneath whatever the base paints.
''' </summary>
Public MustInherit Class BaseLayoutControl
    Inherits BaseControl

    Protected Items As New List(Of BaseControl)
    Protected Cells As New List(Of CellControl)

    Private _margin As Integer = 15
    Public Property Margin As Integer
        Get
            Return _margin
        End Get
        Set(value As Integer)
            _margin = value
            Layout()
        End Set
    End Property
    Private _background As Brush = Brushes.Transparent
    Public Property Background As Brush
        Get
            Return _background
        End Get
        Set(value As Brush)
            _background = value
            Parent.Invalidate()
        End Set
    End Property

    Public Sub New(owner As Container, path As BindingPath)
        MyBase.New(owner, path)
    End Sub

    Public Overrides Sub draw(ByVal gr As System.Drawing.Graphics)
        gr.FillRectangle(Background, Bounds)
        MyBase.draw(gr)
    End Sub

    Public Sub AddControl(control As BaseControl)
        Dim cell As New CellControl(Parent, Me.BindingPath.Append("Layout Cell"))
        cell.uiControls.Add(control)
        uiControls.Add(cell)

        Layout()
    End Sub
    Public Sub RemoveControl(control As BaseControl)
        For Each item In uiControls
            If item.uiControls.Contains(control) Then
                uiControls.Remove(item)
                Exit For
            End If
        Next

        Layout()
    End Sub
    Public Sub ClearControls()
        uiControls.Clear()
        Layout()
    End Sub

    Private Sub BaseLayoutControl_Resized(sender As Object, e As EventArgs) Handles Me.Resized
        Layout()
    End Sub
End Class
