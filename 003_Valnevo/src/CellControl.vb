' Positions each child against the cell's own rectangle according to the child's Dock value, and
' repeats this whenever the cell is resized.
Imports System.Drawing.Drawing2D
Public Class CellControl
    Inherits BaseControl

    Public Sub New(owner As Container, path As BindingPath)
        MyBase.New(owner, path)
    End Sub

    Public Overrides Sub ControlLayout()
        For Each control In uiControls

            ' SuspendLayout and ResumeLayout bracket each child so that its several position and
            ' size writes below are grouped per child.
            control.SuspendLayout()

            Select Case control.Dock
                Case DockStyle.Fill
                    control.Bounds = Me.Bounds
                Case DockStyle.Top
                    ' Top docking stretches only the width and keeps the child's own height.
                    control.X = Me.X
                    control.Y = Me.Y
                    control.Width = Me.Width
                Case DockStyle.Bottom
                    control.X = Me.X
                    ' For example, a cell height of 100 with a child height of 20 puts the child
                    ' 80 below the cell's top.
                    control.Y = Me.Y + Me.Height - control.Height
                    control.Width = Me.Width
                Case DockStyle.Left
                    control.X = Me.X
                    control.Y = Me.Y
                    control.Height = Me.Height
                ' For example, a cell at X 10 with width 100 and a child of width 30 puts the
                ' child at X 80.
                Case DockStyle.Right
                    control.X = Me.X + Me.Width - control.Width
                    control.Y = Me.Y
                    control.Height = Me.Height
                ' A child with no docking keeps whatever bounds it already has.
                Case DockStyle.None

            End Select

            control.ResumeLayout()

        Next
    End Sub

    ''' <summary>
    ''' A resize calls Layout so the children are placed again from the new size.
    ''' </summary>
    Private Sub CellControl_Resized(sender As Object, e As EventArgs) Handles Me.Resized
        Layout()
    End Sub
End Class
