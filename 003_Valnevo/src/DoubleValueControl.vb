' A numeric control value with optional Min/Max clamping whose writes pass through a Gate(Of
' Double) before taking effect. The setter records the requested target and hands it to the gate;
' only when the gate raises ValueChanged does setValue store the value, push it to the binding,
' raise ValueChanged and repaint the parent. ValueApplied is separate and is raised only when a
' subclass calls ApplyValue.
Imports System.Drawing

Public Class DoubleValueControl
    Inherits BaseControl

    Private _value As Double
    Private _target As Double
    Private WithEvents gate As New Gate(Of Double)(33)

    <BindableInput()>
    <BindableOutput()>
    Public Property Value As Double
        Get
            Return _value
        End Get
        Set(ByVal val As Double)
            If UseMin Then
                If val < Min Then val = Min
            End If
            If UseMax Then
                If val > Max Then val = Max
            End If
            ' _target keeps the latest request even before the gate emits it, so AddValue and
            ' SubtractValue build on it: with target 0.5, AddValue = 0.1 asks for 0.6.
            _target = val
            gate.Value = val
        End Set
    End Property

    <BindableInput()>
    Public Property AddValue As Double
        Get
            Return 0
        End Get
        Set(ByVal addVal As Double)
            Me.Value = _target + addVal
        End Set
    End Property

    <BindableInput()>
    Public Property SubtractValue As Double
        Get
            Return 0
        End Get
        Set(ByVal subVal As Double)
            Me.Value = _target - subVal
        End Set
    End Property

    Public Property UseMin As Boolean
    Public Property UseMax As Boolean

    Public Property Min As Double
    Public Property Max As Double

    Public Sub New(owner As Container, path As BindingPath)
        MyBase.New(owner, path)
        Me.Bounds = New Rectangle(0, 0, 100, 20)
        Me.Focused = False
    End Sub

    ''' <summary>
    ''' Sets both fields with no event, binding update or repaint.
    ''' </summary>
    Public Sub setValueSilently(val As Double)
        _value = val
        _target = val
    End Sub

    ''' <summary>
    ''' Skips both the gate and the Min/Max clamping, storing and announcing the value at once.
    ''' </summary>
    Public Sub SetUnGatedValue(val As Double)
        _target = val
        setValue(val)
    End Sub

    Protected Sub ApplyValue()
        RaiseEvent ValueApplied(Me, Value)
    End Sub

    Public Overrides Sub ControlLayout()

    End Sub

    Private Sub setValue(value As Double)
        _value = value
        SetBindableProperty("Value", _value)
        RaiseEvent ValueChanged(Me, _value)
        Parent.Invalidate()
    End Sub

    Public Event ValueChanged(sender As Object, value As Double)
    Public Event ValueApplied(sender As Object, value As Double)

    Private Sub gate_ValueChanged(sender As Object, e As Double) Handles gate.ValueChanged
        setValue(e)
    End Sub

End Class
