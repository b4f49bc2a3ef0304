''' <summary>
''' A bindable number, with highlighting switched on, that clamps to Min..Max (0..1 by default);
''' each bound is checked only when its Use flag is set. Setting Value stores the clamped result and
''' raises ValueChanged. AddValue and SubtractValue adjust through Value, so adding 0.5 to 0.8
''' stores 1, and both always read back 0. ActionA stores its input and raises BindingActionA
''' without clamping. SetValueSilently writes the field directly, skipping both the clamp and the
''' event.
''' </summary>
Public Class ValueBindable
    Inherits Bindable

    Public Sub New(ByVal path As BindingPath)
        MyBase.New(path)
        UseHighlighting = True
    End Sub

    Public Event ValueChanged(ByVal sender As Object, ByVal value As Double)

    Public Property UseMin As Boolean = True
    Public Property UseMax As Boolean = True

    Public Property Min As Double = 0
    Public Property Max As Double = 1

    <BindableInput()> <BindableOutput()> _
    Public Property Value() As Double
        Get
            Return _value
        End Get
        Set(ByVal value As Double)
            If UseMin And value < Min Then value = Min
            If UseMax And value > Max Then value = Max
            _value = value
            RaiseEvent ValueChanged(Me, value)
        End Set
    End Property
    Private _value As Double

    <BindableInput()> _
    Public Property AddValue() As Double
        Get
            Return 0
        End Get
        Set(ByVal value As Double)
            Me.Value += value
        End Set
    End Property
    <BindableInput()> _
    Public Property SubtractValue() As Double
        Get
            Return 0
        End Get
        Set(ByVal value As Double)
            Me.Value -= value
        End Set
    End Property

    Public Event BindingActionA(ByVal sender As Object, ByVal value As Double)
    <BindableInput()> _
    Public Property ActionA() As Double
        Get
            Return _actionA
        End Get
        Set(ByVal value As Double)
            _actionA = value
            RaiseEvent BindingActionA(Me, value)
        End Set
    End Property
    Private _actionA As Double

    Public Sub SetValueSilently(ByVal value As Double)
        _value = value
    End Sub
End Class
