''' <summary>
''' Stacks child controls top to bottom in cells of CellHeight separated by LineSpacing, stretches
''' each child to the width inside Margin and sizes its own height to fit. Setting either property
''' lays the children out again.
''' </summary>
Public Class VerticalStackLayoutControl
    Inherits BaseLayoutControl

    Private _cellHeight As Integer = 30
    Private _lineSpacing As Integer = 5

    Public Property CellHeight() As Integer
        Get
            Return _cellHeight
        End Get
        Set(ByVal value As Integer)
            _cellHeight = value
            Layout()
        End Set
    End Property

    Public Property LineSpacing() As Integer
        Get
            Return _lineSpacing
        End Get
        Set(ByVal value As Integer)
            _lineSpacing = value
            Layout()
        End Set
    End Property


Public Sub New(ByVal owner As Container, ByVal path as BindingPath)
    MyBase.New(owner, path)
End Sub

    Public Overrides Sub ControlLayout()
        For i = 0 To uiControls.Count - 1
            uiControls(i).Width = Width - Margin * 2
            uiControls(i).Height = CellHeight
            uiControls(i).X = X + Margin
            ' With CellHeight 30 and LineSpacing 5, child 0 sits at Y+5 and child 1 at Y+40.
            uiControls(i).Y = Y + LineSpacing + (_cellHeight + LineSpacing) * i
        Next
        ' With three children this gives 105, which is the bottom of the last child, so no gap is
        ' left below it.
        Height = (_cellHeight + LineSpacing) * uiControls.Count
    End Sub

End Class
