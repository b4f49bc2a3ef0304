' Builds a submaster strip with a label on top, a vertical fader in the middle and back/forward
' buttons at the bottom, all owned by the parent container. Bindable inputs are forwarded to these
' child controls. Property changes in the children come back out as the FaderValue, ForwardValue
' and BackValue outputs. Each fader change is pushed to the attached Submaster. The buttons run a
' timed fade to 0 or 1 on a BackgroundWorker, and that worker shares fadeIncrement with the click
' handlers.
Imports System.ComponentModel

Public Class SubmasterControl
    Inherits BaseControl

    Public WithEvents Label As LabelControl
    Public WithEvents Fader As FaderControl
    Public WithEvents BackButton As ButtonControl, ForwardButton As ButtonControl
    Public Event BindingActionA(ByVal sender As Object, ByVal value As Double)
    Public Event BindingActionB(ByVal sender As Object, ByVal value As Double)

#Region "Bindable Properties"
    <BindableInput()> _
    Public Property Value() As Double
        Get
            Return Fader.Value
        End Get
        Set(ByVal value As Double)
            Fader.Value = value
            ' A value set from outside stops any running fade, so the fade loop does not overwrite
            ' the new value.
            If worker.IsBusy Then worker.CancelAsync()
        End Set
    End Property
    <BindableInput()> _
    Public Property AddValue() As Double
        Get
            Return Fader.AddValue
        End Get
        Set(ByVal value As Double)
            Fader.AddValue = value
        End Set
    End Property
    <BindableInput()> _
    Public Property SubtractValue() As Double
        Get
            Return Fader.SubtractValue
        End Get
        Set(ByVal value As Double)
            Fader.SubtractValue = value
        End Set
    End Property
    <BindableInput()> _
    Public Property ActionA() As Double
        Get
            Return Fader.ActionA
        End Get
        Set(ByVal value As Double)
            Fader.ActionA = value
            ' The event is raised after the fader has taken the value, so handlers see the updated
            ' ActionA.
            RaiseEvent BindingActionA(Me, value)
        End Set
    End Property
    <BindableInput()> _
    Public Property ActionB() As Double
        Get
            Return Fader.ActionB
        End Get
        Set(ByVal value As Double)
            Fader.ActionB = value
            RaiseEvent BindingActionB(Me, value)
        End Set
    End Property
    <BindableInput()> _
    Public Property Forward() As Double
        Get
            Return ForwardButton.Action
        End Get
        Set(ByVal value As Double)
            ForwardButton.Action = value
        End Set
    End Property
    <BindableInput()> _
    Public Property Back() As Double
        Get
            Return BackButton.Action
        End Get
        Set(ByVal value As Double)
            BackButton.Action = value
        End Set
    End Property

    ''' <summary>
    ''' These outputs are written only through SetBindableProperty in the BindablePropertySet
    ''' handlers at the end of the class.
    ''' </summary>
    <BindableOutput()> _
    Public Property FaderValue As Double
    <BindableOutput()> _
    Public Property ForwardValue As Double
    <BindableOutput()> _
    Public Property BackValue As Double
#End Region


    ''' <summary>
    ''' While this is Nothing, fader changes update only the fader itself.
    ''' </summary>
    Public Property Submaster As Submaster
    Public Property LabelSectionHeight As Integer = 12
    Public Property ButtonSectionHeight As Integer = 20
    Public Property FaderMaxWidth As Integer = 50
    Public Property ButtonMaxWidth As Integer = 80
    Public Property Margin As New Size(5, 5)
    Public Event SelectionChanged(ByVal sender As Object, ByVal value As Boolean)


    Public Sub New(ByVal owner As Valnevo.Container, ByVal path As BindingPath)
        MyBase.New(owner, path)

        ' Each child's binding path extends this control's path with its role name, so every part
        ' can be bound separately.
        Me.Label = New LabelControl(Me.Parent, Me.BindingPath.Append("Label"))
        Me.Fader = New FaderControl(Me.Parent, Me.BindingPath.Append("Fader"))
        Me.BackButton = New ButtonControl(Me.Parent, Me.BindingPath.Append("Back"))
        Me.ForwardButton = New ButtonControl(Me.Parent, Me.BindingPath.Append("Forward"))

        Me.uiControls.Add(Me.Label)
        Me.uiControls.Add(Me.Fader)
        Me.uiControls.Add(Me.BackButton)
        Me.uiControls.Add(Me.ForwardButton)

        Me.Label.Format.Alignment = StringAlignment.Center
        Me.Label.Color = uiElements.LightText.Color
        Me.ForwardButton.buttonUpResource = "rightArrow.png"
        Me.ForwardButton.ImageScaleMode = ImageLayout.Zoom
        Me.BackButton.buttonUpResource = "leftArrow.png"
        Me.BackButton.ImageScaleMode = ImageLayout.Zoom
        Me.UseHighlighting = False
    End Sub


    Public Overrides Sub ControlLayout()
        Dim bounds As New Rectangle(Me.X, Me.Y, Me.Width, Me.Height)
        Me.Label.X = bounds.X
        Me.Label.Y = bounds.Y
        Me.Label.Width = bounds.Width
        Me.Label.Height = LabelSectionHeight

        ' The two buttons share a group no wider than ButtonMaxWidth, centred in the control.
        Dim bWidth As Integer = bounds.Width
        If bWidth > ButtonMaxWidth Then bWidth = ButtonMaxWidth

        Me.BackButton.X = bounds.X + CInt((bounds.Width - bWidth) * 0.5)
        Me.BackButton.Y = bounds.Bottom - ButtonSectionHeight
        ' Each button takes half the group less one margin: with 80 and margin 5 that is 37.5
        ' before conversion to the width.
        Me.BackButton.Width = ((bWidth - Margin.Width) / 2)
        Me.BackButton.Height = ButtonSectionHeight - Margin.Height

        Me.ForwardButton.X = Me.BackButton.Bounds.Right + Margin.Width
        Me.ForwardButton.Y = Me.BackButton.Y
        Me.ForwardButton.Height = Me.BackButton.Height
        Me.ForwardButton.Width = Me.BackButton.Width

        ' The fader is 90% of the width, capped at FaderMaxWidth: at 100 wide it is 90, capped to
        ' 50, and placed at X + 25 to stay centred.
        Dim fWidth As Integer = bounds.Width - CInt(bounds.Width * 0.1)
        If fWidth > FaderMaxWidth Then fWidth = FaderMaxWidth
        Me.Fader.X = bounds.X + CInt((bounds.Width * 0.5) - (fWidth * 0.5))
        Me.Fader.Y = Me.Label.Bounds.Bottom + Margin.Height
        Me.Fader.Width = fWidth
        ' The fader fills the height between the label and button sections less two margins: at
        ' 200 high it is 200 - 32 - 10 = 158.
        Me.Fader.Height = bounds.Height - (LabelSectionHeight + ButtonSectionHeight) - (Margin.Height * 2)
        Me.Fader.Orientation = Orientation.Vertical
    End Sub

    Public Overrides Sub draw(gr As System.Drawing.Graphics)
        ' The border is drawn first so that the base drawing paints the children over it.
        Using borderPen As New Pen(uiElements.ContentDark, 1)
            gr.DrawRectangle(borderPen, Me.Bounds)
        End Using
        MyBase.draw(gr)
    End Sub

    Private Sub SubmasterControl_Resized(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Resized
        Me.Layout()
    End Sub


    Private Sub Fader_ValueChanged(ByVal sender As Object, value As Double) Handles Fader.ValueChanged
        If Not IsNothing(Submaster) Then Submaster.setPercentage(value)
    End Sub


    Private Sub BackButton_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles BackButton.MouseUp
        ' A press is counted only if it began on this button, and a fade down needs a value above
        ' 0.
        If BackButton.mouseButtonDown = True AndAlso Fader.Value > 0 Then
            ' A click starts a fade when none runs or when the running fade goes up. A second
            ' click during a fade down stops it.
            If Not worker.IsBusy Or fadeIncrement > 0 Then
                'This line sets the ideal amount to change the fader at every time interval.
                '
                '"/ (3000 / fadeInterval)" This is because the fader is set based on intervals,
                'so the amount to change the fader value with each interval must be a percentage
                'of the total amount of time the fade takes.
                '
                '"-" used to make the value negative
                fadeIncrement = -(Fader.Value / (3000 / fadeInterval))
                ' If the worker is already busy, startTimer leaves it running, and the loop picks
                ' up the new negative increment, so the fade reverses. At 0.6 the step is 0.6 /
                ' (3000 / 33) ≈ 0.0066, about 91 steps or 3 seconds.
                startTimer()
            Else : endTimer()
            End If
        End If
    End Sub
    Private Sub ForwardButton_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles ForwardButton.MouseUp
        If ForwardButton.mouseButtonDown = True AndAlso Fader.Value < 1 Then
            ' Mirrors the back button: it starts or reverses a fade up, or stops a fade up that is
            ' already running.
            If Not worker.IsBusy Or fadeIncrement < 0 Then
                'This line sets the ideal amount to increase the fader at every time interval.
                '
                '"/ (3000 / fadeInterval)" This is because the fader is set based on intervals,
                'so the amount to increase the fader value with each interval must be a percentage
                'of the total amount of time the fade takes.
                fadeIncrement = (1 - Fader.Value) / (3000 / fadeInterval)
                startTimer()
            Else : endTimer()
            End If
        End If
    End Sub


    Public Event FadeUpStarted(ByVal sender As Object, ByVal value As Boolean)
    ''' <summary>
    ''' fadeInterval is the delay in milliseconds between fade steps. The sign of fadeIncrement
    ''' chooses the direction, and both the click handlers and the worker loop read it.
    ''' </summary>
    Dim fadeInterval As Integer = 33, fadeIncrement As Double
    WithEvents worker As New BackgroundWorker
    ''' <summary>
    ''' Runs on a worker thread. Each pass moves the fader one step, clamps it at 0 or 1 and
    ''' repaints, then sleeps. The loop ends at the first check after cancellation is requested.
    ''' </summary>
    Private Sub worker_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles worker.DoWork
        While worker.CancellationPending = False
            If fadeIncrement < 0 Then
                If (Fader.Value + fadeIncrement) >= 0 Then
                    Fader.SetUnGatedValue(Fader.Value + fadeIncrement)
                Else
                    Fader.SetUnGatedValue(0)
                    ' Reaching a limit requests cancellation, so the loop exits after the current
                    ' sleep.
                    endTimer()
                End If
            ElseIf (Fader.Value + fadeIncrement) <= 1 Then
                Fader.SetUnGatedValue(Fader.Value + fadeIncrement)
            Else
                Fader.SetUnGatedValue(1)
                endTimer()
            End If
            Me.Parent.Invalidate()
            System.Threading.Thread.Sleep(fadeInterval)
        End While
    End Sub
    Private Sub startTimer()
        ' CancelAsync throws unless cancellation support is enabled, so it is switched on before
        ' each start.
        worker.WorkerSupportsCancellation = True
        If Not worker Is Nothing Then
            ' RunWorkerAsync throws on a busy worker, so a running fade is left as it is.
            If Not worker.IsBusy Then worker.RunWorkerAsync()
        End If
    End Sub
    Private Sub endTimer()
        If Not worker Is Nothing Then
            If worker.IsBusy Then worker.CancelAsync()
        End If
    End Sub

    Private Sub Fader_BindablePropertySet(sender As Bindable, propertyName As System.String, value As System.Double) Handles Fader.BindablePropertySet
        ' Each child's property name is mapped to this control's own output name, here "Value"
        ' from the fader to "FaderValue".
        If propertyName = "Value" Then SetBindableProperty("FaderValue", value)
    End Sub
    Private Sub ForwardButton_BindablePropertySet(sender As Bindable, propertyName As System.String, value As System.Double) Handles ForwardButton.BindablePropertySet
        If propertyName = "Action" Then SetBindableProperty("ForwardValue", value)
    End Sub
    Private Sub BackButton_BindablePropertySet(sender As Bindable, propertyName As System.String, value As System.Double) Handles BackButton.BindablePropertySet
        If propertyName = "Action" Then SetBindableProperty("BackValue", value)
    End Sub
End Class
