''' <summary>
''' Lays out its child controls left to right in one row, each with a margin of Margin on both
''' sides. A first pass takes the fixed widths named in Constraints out of the row's width, and the
''' width that is left is shared equally among the remaining controls. A second pass sizes and
''' places each control, chaining each X from the previous control's right edge. Any control whose
''' right edge goes past the grid's own right edge is hidden. The parent is then invalidated.
''' </summary>
Public Class HorizontalGridLayoutControl
    Inherits BaseLayoutControl
    Public Constraints As List(Of LayoutConstraint)
    Public Sub New(owner As Container, path As BindingPath)
        MyBase.New(owner, path)
        Constraints = New List(Of LayoutConstraint)
    End Sub


    Public Overrides Sub ControlLayout()
        Dim grWidth As Integer = Me.Width
        Dim ctNum As Integer = Me.uiControls.Count

        ' Each constraint that names this control with a positive fixed width removes that width
        ' plus both margins from the shared width, and takes one control out of the count that
        ' shares it.
        For index = 0 To Me.uiControls.Count - 1
            For Each constraint In Constraints
                If uiControls(index) Is constraint.Control And constraint.FixedSize.Width > 0 Then
                    grWidth -= (constraint.FixedSize.Width + (Margin * 2))
                    ctNum -= 1
                End If
            Next
        Next

        Dim minWidth As Integer = 60
        ' With 500 left for 3 sharing controls and Margin 5, each one gets CInt(166.67) - 10 = 157
        ' wide.
        ' With no control left to share the width (an empty grid), nothing is divided by zero.
        Dim ctSize As New Size(CInt(grWidth / Math.Max(ctNum, 1)) - (Margin * 2), (Me.Height - (Margin * 2)))
        ' With Margin 5, a share under 60 becomes 60 - 10 = 50 wide, so a crowded row overflows
        ' and the controls past the right edge are hidden below.
        If ctSize.Width < minWidth Then ctSize = New Size(minWidth - (Margin * 2), (Me.Height - (Margin * 2)))

        For index = 0 To Me.uiControls.Count - 1
            Me.uiControls(index).SuspendLayout()
            Dim xVal As Integer

            ' The first control starts one margin in from the grid's left edge. Each later one
            ' starts two margins past its predecessor's right edge: one margin for each neighbour.
            If index = 0 Then
                xVal = Me.X + Margin
            Else
                xVal = Me.uiControls(index - 1).Bounds.Right + (2 * Margin)
            End If

            ' Stays True only when no constraint names this control, and in that case the control
            ' gets the shared size.
            Dim fixed As Boolean = True
            For Each constraint In Constraints
                If uiControls(index) Is constraint.Control Then
                    fixed = False

                    Dim wSize As Integer = ctSize.Width
                    Dim hSize As Integer = ctSize.Height

                    ' A zero in either dimension of FixedSize keeps the shared size for that
                    ' dimension.
                    If constraint.FixedSize.Width > 0 Then wSize = constraint.FixedSize.Width
                    If constraint.FixedSize.Height > 0 Then hSize = constraint.FixedSize.Height

                    uiControls(index).Size = New Size(wSize, hSize)

                    ' A control with a fixed height is centred vertically: with height 100 and
                    ' fixed height 40 it sits at Y + 30.
                    If constraint.FixedSize.Height = 0 Then
                        uiControls(index).Y = Me.Y + Me.Margin
                    Else
                        uiControls(index).Y = Me.Y + CInt((Me.Height - constraint.FixedSize.Height) * 0.5)
                    End If

                    uiControls(index).X = xVal
                End If
            Next

            If fixed = True Then
                uiControls(index).Size = ctSize
                uiControls(index).Y = Me.Y + Me.Margin
                uiControls(index).X = xVal
            End If

            ' Controls that don't fit are hidden rather than clipped, and the order of layout
            ' decides which controls drop out.
            If uiControls(index).Bounds.Right <= Me.Bounds.Right Then
                uiControls(index).Visible = True
            Else
                uiControls(index).Visible = False
            End If

            uiControls(index).ResumeLayout()
        Next

        Parent.Invalidate()
    End Sub
End Class

''' <summary>
''' Pairs a control with a fixed size for HorizontalGridLayoutControl. A zero Width or Height means
''' that dimension uses the grid's shared size.
''' </summary>
Public Class LayoutConstraint
    Public FixedSize As Size
    Public Control As BaseControl

    Public Sub New()
    End Sub
    Public Sub New(ByVal control As BaseControl, ByVal size As Size)
        Me.Control = control
        Me.FixedSize = size
    End Sub
End Class
