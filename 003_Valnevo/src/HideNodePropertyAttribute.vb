''' <summary>
''' Hides a property from the node configuration dialog.
''' </summary>
''' <remarks></remarks>
<AttributeUsage(AttributeTargets.Property, Inherited:=True)> _
Public Class HideNodePropertyAttribute
    Inherits Attribute

End Class
