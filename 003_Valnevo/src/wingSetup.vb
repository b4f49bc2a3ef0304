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
                element.command = InputBox("Enter command", "", element.command)
                ' Write the edited copy back.
                LCDSlots(i) = element
                Exit Sub
            End If
        Next

        For i = 0 To Encoders.Count - 1
            If (Encoders(i).bounds.Contains(e.Location)) Then
                element = Encoders(i)
                element.command = InputBox("Enter command", "", element.command)
                Encoders(i) = element
                Exit Sub
            End If
        Next

        For i = 0 To Buttons.Count - 1
            If (Buttons(i).bounds.Contains(e.Location)) Then
                element = Buttons(i)
                element.command = InputBox("Enter command", "", element.command)
                Buttons(i) = element
                Exit Sub
            End If
        Next

        If (bigButton.bounds.Contains(e.Location)) Then
            element = bigButton
            element.command = InputBox("Enter command", "", element.command)
            bigButton = element
            Exit Sub
        End If


    End Sub

    Private Sub wingSetup_Paint(sender As Object, e As System.Windows.Forms.PaintEventArgs) Handles Me.Paint
        e.Graphics.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
        e.Graphics.FillRectangle(uiElements.PanelDim, Me.Bounds)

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

    Dim drawMargin As Double = 0.1
End Class
