''' <summary>
''' Draws a strip of bars, one per submaster, each filled from the bottom in proportion to its
''' value. The bars are grouped into pages of SubmastersPerPage with divider lines, and the current
''' page is shaded. Releasing the left button over a page selects it through CurrentPage, which
''' pushes the value to the binding and raises PageSelected. Drawing, highlighting and hit-testing
''' all derive the same per-submaster width from Width, Margin and the count, so their geometry must
''' stay in step. Collection changes, fader value changes and resizes invalidate the parent so it
''' repaints.
''' </summary>
Public Class SubmasterPagePreviewControl
    Inherits BaseControl
    Private WithEvents _submasters As ObjectModel.ObservableCollection(Of Submaster) = New ObjectModel.ObservableCollection(Of Submaster)

    Public Property Submasters() As ObjectModel.ObservableCollection(Of Submaster)
        Get
            Return _submasters
        End Get
        Set(ByVal value As ObjectModel.ObservableCollection(Of Submaster))
            _submasters = value
            Parent.Invalidate()
        End Set
    End Property

    Public Property Margin As Integer = 1

    Private _currentPage As Double

    <BindableOutput()>
    <BindableInput()>
    Public Property CurrentPage As Double
        Get
            Return _currentPage
        End Get
        Set(ByVal value As Double)
            ' Accepts only a page whose first submaster exists: with 20 submasters and 8 per page,
            ' page 2 passes (16 < 20) but page 3 fails (24 >= 20). A rejected value leaves the
            ' state, binding and event untouched.
            If value > -1 And value * SubmastersPerPage < Submasters.Count Then
                _currentPage = value
                SetBindableProperty("CurrentPage", _currentPage)
                ' Listeners get the page rounded by CInt rather than the Double stored.
                RaiseEvent PageSelected(Me, CInt(value))
            End If
        End Set
    End Property

    Public Property SubmastersPerPage As Integer = 8

    Public Event PageSelected(ByVal sender As Object, ByVal e As Integer)

    Private buttonDown As Boolean = False

    Public Sub New(ByVal owner As Container, ByVal path As BindingPath)
        MyBase.New(owner, path)
        UseHighlighting = True
    End Sub

    Public Overrides Sub draw(ByVal gr As Graphics)
        MyBase.draw(gr)
        If Submasters.Count = 0 Then Return
        ' Each submaster gets an equal slice of the width inside the margins: Width 162, Margin 1
        ' and 20 submasters give 8 pixels each, so a page of 8 spans 64.
        Dim subWidth As Double = (Width - Margin * 2) / Submasters.Count
        Dim thisRect As Rectangle = New Rectangle(X + CInt(CurrentPage * (subWidth * SubmastersPerPage)), Y, CInt(subWidth * SubmastersPerPage) + Margin, Height)
        ' The last page can hold fewer than SubmastersPerPage submasters, so its rectangle is
        ' clipped at the control's right edge.
        If thisRect.Right > Bounds.Right Then
            thisRect.Width = Bounds.Right - thisRect.X
        End If
        Using pageBrush As New SolidBrush(Color.FromArgb(80, uiElements.ControlSelectDim.Color))
            gr.FillRectangle(pageBrush, thisRect)
        End Using

        Dim counter As Integer = 0
        ' Runs once per page; counter, not page, gives the page's position.
        For page = 0 To Submasters.Count - 1 Step SubmastersPerPage
            Dim rect as Rectangle = New Rectangle(X + CInt(counter * (subWidth * SubmastersPerPage)), Y, CInt(subWidth * SubmastersPerPage) + Margin, Height - 1)
            Using dividerPen As New Pen(uiElements.ContentDim)
                ' Puts the divider at the page's right edge, clamped to the bounds for a partial
                ' last page.
                If rect.Right < Bounds.Right Then
                    gr.DrawLine(dividerPen, New Point(rect.right, rect.top), New Point(rect.right, rect.bottom))
                Else
                    gr.DrawLine(dividerPen, New Point(Bounds.right, rect.top), New Point(Bounds.right, rect.bottom))
                End If
            End Using
            counter += 1
        Next

        For i = 0 To Submasters.Count - 1
            Dim rect As Rectangle
            rect.X = X + Margin + CInt(subWidth * i)
            rect.Y = Y + 2
            rect.Width = CInt(subWidth)
            rect.Height = Height - 5
            ' Scales the cell height by the submaster's value; the bar grows up from the cell
            ' bottom and is inset by Margin on each side.
            Dim barHeight As Integer = CInt(rect.Height * Submasters(i).value)
            gr.FillRectangle(uiElements.ControlSelect, New Rectangle(rect.X + Margin, rect.Bottom - barHeight, rect.Width - Margin * 2, barHeight))
        Next
    End Sub


    Protected Overrides Sub DrawHighlight(gr As System.Drawing.Graphics)
        If Submasters.Count = 0 Then Return
        Dim subWidth As Double = (Width - Margin * 2) / Submasters.Count
        Dim thisRect As Rectangle = New Rectangle(X + CInt(CurrentPage * (subWidth * SubmastersPerPage)), Y, CInt(subWidth * SubmastersPerPage) + Margin, Height - 1)
        If thisRect.Right > Bounds.Right Then
            thisRect.Width = Bounds.Right - thisRect.X
        End If
        ' Outline opacity follows BindingHighlightValue scaled onto 0 to 255.
        Using highlightBrush As New SolidBrush(Color.FromArgb(CInt(255 * BindingHighlightValue), uiElements.ControlHighlight.Color)), highlightPen As New Pen(highlightBrush, 2)
            gr.DrawRectangle(highlightPen, thisRect)
        End Using
    End Sub

    Private Sub _submasters_CollectionChanged(sender As Object, e As System.Collections.Specialized.NotifyCollectionChangedEventArgs) Handles _submasters.CollectionChanged
        If e.OldItems IsNot Nothing Then
            For Each i In e.OldItems
                ' Faders of removed items are detached and faders of added items attached, so any
                ' value change repaints.
                RemoveHandler CType(i, SubmasterControl).Fader.ValueChanged, AddressOf Submaster_ValueChanged
            Next
        End If
        If e.NewItems IsNot Nothing Then
            For Each i In e.NewItems
                AddHandler CType(i, SubmasterControl).Fader.ValueChanged, AddressOf Submaster_ValueChanged
            Next
        End If
        Me.Parent.Invalidate()
    End Sub

    Private Sub Submaster_ValueChanged(sender As Object, value As Double)
        Parent.Invalidate()
    End Sub

    Private Sub SubmasterPagePreviewControl_Resized(sender As Object, e As System.EventArgs) Handles Me.Resized
        Parent.Invalidate()
    End Sub

    Public Overrides Sub ControlLayout()

    End Sub

    Private Sub SubmasterPagePreviewControl_MouseUp(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseUp
        ' A page is chosen only if the press started on this control and the left button is
        ' released over a page; every release clears buttonDown.
        If e.Button = Windows.Forms.MouseButtons.Left And buttonDown Then
            Dim subWidth As Double = (Width - Margin * 2) / Submasters.Count
            Dim counter As Integer = 0
            For page = 0 To Submasters.Count - 1 Step SubmastersPerPage
                ' Uses the same page rectangles as the dividers in draw, so a click lands on the
                ' page it appears over.
                Dim thisRect As Rectangle = New Rectangle(X + CInt(counter * (subWidth * SubmastersPerPage)), Y, CInt(subWidth * SubmastersPerPage) + Margin, Height - 1)
                If thisRect.Contains(e.Location) Then
                    CurrentPage = counter
                End If
                counter += 1
            Next
        End If
        buttonDown = False
    End Sub

    Private Sub SubmasterPagePreviewControl_MouseDown(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseDown
        buttonDown = True
    End Sub

End Class
