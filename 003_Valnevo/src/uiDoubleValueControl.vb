''' <summary>
''' Holds the Double value shared by the value controls and reports it two ways: ValueChanged on
''' each assignment to Value, and ValueApplied only when a subclass commits through ApplyValue.
''' </summary>
Public Class uiDoubleValueControl
    Inherits uiControl

    Public Event ValueChanged(sender As Object, value As Double)
    Public Event ValueApplied(sender As Object, value As Double)

    Private _value As Double

    Public Property Value As Double
        Get
            Return _value
        End Get
        Set(val As Double)
            ' Raises the event even when val equals the stored value.
            _value = val
            RaiseEvent ValueChanged(Me, val)
        End Set
    End Property

    Public Sub New(ByVal owner As container)
        MyBase.New(owner)

        Bounds = New Rectangle(0, 0, 100, 20)
        Focused = False
    End Sub

    ''' <summary>
    ''' Skips ValueChanged, so outside syncing does not echo back to listeners.
    ''' </summary>
    Public Sub setValueSilently(ByVal val As Double)
        _value = val
    End Sub

    Protected Sub ApplyValue()
        RaiseEvent ValueApplied(Me, Value)
    End Sub
End Class
