Public Class wingSetup
    Inherits container

    ''' <summary>
    ''' LCDBounds are filled as plain backgrounds only; double-click hit tests use LCDSlots,
    ''' Encoders, Buttons and bigButton.
    ''' </summary>
    Private LCDBounds As New List(Of Rectangle)
    Private LCDSlots As New List(Of wingElement)
    Private Buttons As New List(Of wingElement)
    Private Encoders As New List(Of wingElement)
    Private bigButton As wingElement

    ''' <summary>
    ''' wingElement is a Structure, so reading it from a list gives a copy. An edited element has to
    ''' be stored back into the list or the change is lost.
    ''' </summary>
    Private Structure wingElement
        Dim command As String
        Dim bounds As Rectangle
    End Structure

    Public Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Me.SetStyle(ControlStyles.ResizeRedraw, True)
        ' With AllPaintingInWmPaint and DoubleBuffer, painting goes to an off-screen buffer in
        ' WM_PAINT alone. ResizeRedraw repaints the whole control on resize.
        Me.SetStyle(ControlStyles.DoubleBuffer, True)
        Me.SetStyle(ControlStyles.AllPaintingInWmPaint, True)

    End Sub

    Private Sub wingSetup_MouseDoubleClick(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseDoubleClick
        Dim element As wingElement

        ' The first match wins in this order: LCD slots, encoders, buttons, then the big button.
        ' Where bounds overlap, the earlier group gets the command.
        For i = 0 To LCDSlots.Count - 1
            If (LCDSlots(i).bounds.Contains(e.Location)) Then
                element = LCDSlots(i)
                element.command = editCommand(element.command)
                ' Write the edited copy back.
                LCDSlots(i) = element
                Exit Sub
            End If
        Next

        For i = 0 To Encoders.Count - 1
            If (Encoders(i).bounds.Contains(e.Location)) Then
                element = Encoders(i)
                element.command = editCommand(element.command)
                Encoders(i) = element
                Exit Sub
            End If
        Next

        For i = 0 To Buttons.Count - 1
            If (Buttons(i).bounds.Contains(e.Location)) Then
                element = Buttons(i)
                element.command = editCommand(element.command)
                Buttons(i) = element
                Exit Sub
            End If
        Next

        If (bigButton.bounds.Contains(e.Location)) Then
            element = bigButton
            element.command = editCommand(element.command)
            bigButton = element
            Exit Sub
        End If


    End Sub

    ''' <summary>
    ''' Cancel keeps the command; OK with an empty box clears it.
    ''' </summary>
    Private Function editCommand(ByVal command As String) As String
        Using dlg As New textDialog(command, "Enter command")
            dlg.ShowDialog()
            Return dlg.Value
        End Using
    End Function

    Private Sub wingSetup_Paint(sender As Object, e As System.Windows.Forms.PaintEventArgs) Handles Me.Paint
        e.Graphics.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
        e.Graphics.FillRectangle(uiElements.PanelDim, Me.ClientRectangle)

        ' buildUI runs on every paint, before any of the element lists below are read.
        buildUI()

        For i = 0 To LCDBounds.Count - 1
            e.Graphics.FillRectangle(uiElements.PanelLight, LCDBounds.Item(i))
        Next

        For i = 0 To LCDSlots.Count - 1
            e.Graphics.DrawRectangle(uiElements.Shadow, LCDSlots.Item(i).bounds)
        Next

        For i = 0 To Encoders.Count - 1
            e.Graphics.FillEllipse(uiElements.PanelLight, Encoders.Item(i).bounds)
            e.Graphics.DrawEllipse(uiElements.Shadow, Encoders.Item(i).bounds)
        Next

        For i = 0 To Buttons.Count - 1
            e.Graphics.FillRectangle(uiElements.PanelLight, Buttons.Item(i).bounds)
            e.Graphics.DrawRectangle(uiElements.Shadow, Buttons.Item(i).bounds)
        Next

        e.Graphics.FillEllipse(uiElements.PanelLight, bigButton.bounds)
        e.Graphics.DrawEllipse(uiElements.Shadow, bigButton.bounds)

        ' This runs last, so anything the base paint draws lands on top of the wing graphics.
        MyBase.container_Paint(sender, e)


    End Sub

    ''' <summary>
    ''' Lays the wing out inside a margin of drawMargin of the panel's size: the LCD along the top with
    ''' its 16 slots in two rows, the 12 encoders below it, the 22 buttons in two rows under them, and
    ''' the big button on the right (the counts of the wing's SerialOutput). The elements keep their
    ''' commands; only their bounds change.
    ''' </summary>
    Private Sub buildUI()
        Dim area As New Rectangle(CInt(Width * drawMargin), CInt(Height * drawMargin), CInt(Width * (1 - drawMargin * 2)), CInt(Height * (1 - drawMargin * 2)))
        Dim rowHeight As Integer = area.Height \ 5
        Dim padsWidth As Integer = area.Width - rowHeight * 2

        LCDBounds.Clear()
        LCDBounds.Add(New Rectangle(area.X, area.Y, padsWidth, rowHeight * 2))
        placeElements(LCDSlots, 16, 8, LCDBounds(0), False)
        placeElements(Encoders, 12, 12, New Rectangle(area.X, area.Y + rowHeight * 2, padsWidth, rowHeight), True)
        placeElements(Buttons, 22, 11, New Rectangle(area.X, area.Y + rowHeight * 3, padsWidth, rowHeight * 2), False)

        Dim bigSize As Integer = Math.Max(rowHeight * 2 - 8, 0)
        bigButton.bounds = New Rectangle(area.Right - rowHeight - bigSize \ 2, area.Y + rowHeight * 4 - bigSize \ 2, bigSize, bigSize)
    End Sub

    ''' <summary>
    ''' Puts count elements in a grid of the given columns over the area, adding those the list lacks;
    ''' round elements are centred squares in their cells.
    ''' </summary>
    Private Sub placeElements(elements As List(Of wingElement), count As Integer, columns As Integer, area As Rectangle, round As Boolean)
        Dim rows As Integer = CInt(Math.Ceiling(count / columns))
        Dim cellWidth As Integer = area.Width \ columns
        Dim cellHeight As Integer = area.Height \ rows
        While elements.Count < count
            elements.Add(New wingElement With {.command = ""})
        End While
        For i = 0 To count - 1
            Dim cell As New Rectangle(area.X + (i Mod columns) * cellWidth, area.Y + (i \ columns) * cellHeight, cellWidth, cellHeight)
            cell.Inflate(-4, -4)
            If round Then
                Dim side As Integer = Math.Min(cell.Width, cell.Height)
                cell = New Rectangle(cell.X + (cell.Width - side) \ 2, cell.Y + (cell.Height - side) \ 2, side, side)
            End If
            Dim element As wingElement = elements(i)
            element.bounds = cell
            elements(i) = element
        Next
    End Sub

    Dim drawMargin As Double = 0.1
End Class
