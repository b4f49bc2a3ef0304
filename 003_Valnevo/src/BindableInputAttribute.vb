''' <summary>
''' Use this attribute to mark a bindable input/output property.
''' </summary>    
''' <remarks></remarks>
<AttributeUsage(AttributeTargets.Property, Inherited:=True)> _
Public Class BindableInputAttribute
    Inherits Attribute
    ''' <summary>
    ''' When true, BindableBaseNode marks the generated input pin AlwaysUpdate, so it is written to
    ''' the bindable even when not set.
    ''' </summary>
    Public Property AlwaysUpdate As Boolean = False

    Sub New()
    End Sub

    Sub New(AlwaysUpdate As Boolean)
        Me.AlwaysUpdate = AlwaysUpdate
    End Sub
End Class
