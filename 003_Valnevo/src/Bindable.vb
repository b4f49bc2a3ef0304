''' <summary>
''' Represents one bindable endpoint addressed by a BindingPath and adds itself to BindingRegistry
''' when constructed; a path that is already registered is skipped, so the first object for a path
''' is the one lookups find. Incoming values reach listeners through PassValue and
''' BindingValueChanged. SetBindableProperty raises BindablePropertySet and, when UseHighlighting is
''' on, starts a fade. The fade state (BindingHighlightValue, a lazily created timer and a lock) is
''' shared by HighlightBinding and the timer handler. IndexBindable and ActionBindable add
''' attribute-marked properties whose setters raise their own events.
''' </summary>
Public Class Bindable

#Region "Members"
  Private _BindingPath As BindingPath
  Public Property BindingPath() As BindingPath
    Get
      Return _BindingPath
    End Get
    Set(ByVal value As BindingPath)
      _BindingPath = value
    End Set
  End Property

#End Region

#Region "Constructors"
  Public Sub New(path As BindingPath)
    Me.BindingPath = path
    BindingRegistry.RegisterObject(Me)
  End Sub
#End Region

#Region "Methods"
  ''' <summary>
  ''' Unregister the Bindable to get disposed from GC.
  ''' </summary>
  ''' <remarks></remarks>
  Public Sub Unregister()
    BindingRegistry.UnregisterObject(Me)
  End Sub

  ''' <summary>
  ''' Passes a value to the Bindable, which then probably received the value from MIDI etc.
  ''' </summary>
  ''' <param name="value">The value which is passed to the Bindable.</param>
  ''' <remarks></remarks>
  Public Sub PassValue(value As BindingValue)
    RaiseEvent BindingValueChanged(Me, value)
  End Sub

  Public Sub SetBindableProperty(propertyName As String, value As Double)
    RaiseEvent BindablePropertySet(Me, propertyName, value)

    If UseHighlighting Then HighlightBinding()
  End Sub

#End Region

#Region "Overrides"
  Public Overrides Function ToString() As String
    Return Me.BindingPath.ToString
  End Function

  Public Event BindingValueChanged(sender As Bindable, value As BindingValue)
  Public Event BindablePropertySet(sender As Bindable, propertyName As String, value As Double)
#End Region

#Region "Property Highlighting"
  Public Event HighlightChanged(sender As Bindable, value As Double)

  Public Property UseHighlighting As Boolean
  Public BindingHighlightValue As Double = 0
  Private highlightTimer As System.Timers.Timer
  Private ReadOnly highlightLock As New Object

  ''' <summary>
  ''' Resets the fade to full strength. Calling it during a fade reuses the existing timer and
  ''' restarts the 100 ms wait before the next step, instead of creating a second timer.
  ''' </summary>
  Public Sub HighlightBinding()
    SyncLock highlightLock
    If highlightTimer Is Nothing Then
      highlightTimer = New System.Timers.Timer
      highlightTimer.Enabled = True
      AddHandler highlightTimer.Elapsed, AddressOf highlightTimer_Tick
    End If
    If Not highlightTimer Is Nothing Then
      highlightTimer.Interval = 100
    End If
    BindingHighlightValue = 1
    End SyncLock
  End Sub

  ''' <summary>
  ''' Runs on a thread-pool thread, because System.Timers.Timer raises Elapsed there. After the
  ''' first 100 ms it steps every 33 ms and lowers the value by 0.1 each time, so 1 passes 0.9, 0.8
  ''' and so on. About ten steps later it reaches 0, and the timer is torn down; the next
  ''' HighlightBinding then builds a new one.
  ''' </summary>
  Private Sub highlightTimer_Tick(sender As Object, e As System.EventArgs)
    Dim highlightValue As Double
    SyncLock highlightLock
    If Not highlightTimer Is Nothing Then
      highlightTimer.Interval = 33
    End If

    If BindingHighlightValue >= 0.1 Then
      BindingHighlightValue -= 0.1
    Else
      If Not highlightTimer Is Nothing Then
        BindingHighlightValue = 0
        highlightTimer.Enabled = False
        RemoveHandler highlightTimer.Elapsed, AddressOf highlightTimer_Tick
        highlightTimer.Dispose()
        highlightTimer = Nothing
      End If
    End If
    ' The value is copied under the lock and the event is raised only after the lock is released,
    ' so handlers never run while holding it.
    highlightValue = BindingHighlightValue
    End SyncLock
    RaiseEvent HighlightChanged(Me, highlightValue)
  End Sub
#End Region
End Class

Public Class IndexBindable
  Inherits Bindable

  Public Sub New(path As BindingPath)
    MyBase.New(path)
    Me.UseHighlighting = True
  End Sub

  Private _value As Double
  Public Event ValueChanged(sender As Object, value As Double)

  <BindableInput>
  <BindableOutput>
  Public Property Value As Double
    Get
      Return Me._value
    End Get
    Set(ByVal value As Double)
      Me._value = value
      RaiseEvent ValueChanged(Me, value)
    End Set
  End Property

  <BindableInput>
  Public Property AddValue As Double
    Get
      Return 0
    End Get
    Set(ByVal value As Double)
      Me.Value += value
    End Set
  End Property

  <BindableInput>
  Public Property SubtractValue As Double
    Get
      Return 0
    End Get
    Set(ByVal value As Double)
      Me.Value -= value
    End Set
  End Property

  ''' <summary>
  ''' Changes the stored value without raising ValueChanged.
  ''' </summary>
  Public Sub SetValueSilently(value As Double)
    Me._value = value
  End Sub
End Class

Public Class ActionBindable
  Inherits Bindable

  Public Sub New(path As BindingPath)
    MyBase.New(path)
    Me.UseHighlighting = True
  End Sub

  Private _value As Double

  <BindableInput>
  Public Property Action As Double
    Get
      Return Me._action
    End Get
    Set(ByVal value As Double)
      Me._action = value
      ' Only values above 0.5 fire the action: 1 fires, while 0 or exactly 0.5 are stored without
      ' an event.
      If value > 0.5 Then RaiseEvent BindingAction(Me, value)
    End Set
  End Property

  Public Sub SetValueSilently(value As Double)
    Me._value = value
  End Sub

  Private _action As Double

  Public Event BindingAction(sender As Object, value As Double)
End Class
