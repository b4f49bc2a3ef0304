''' <summary>
''' Use this attribute to mark a bindable output property: BindableBaseNode gives it an output pin.
''' </summary>
''' <remarks></remarks>
<AttributeUsage(AttributeTargets.Property, Inherited:=True)> _
Public Class BindableOutputAttribute
    Inherits Attribute

End Class
