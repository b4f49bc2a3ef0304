''' <summary>
''' Base of the older owner-drawn elements (the ui* classes): a BaseControl that is no binding
''' target. Each gets a path of its own, so that none clashes with another, and it is taken out of
''' the binding registry again, which would otherwise keep it and list it among the bindables.
''' </summary>
Public MustInherit Class uiControl
    Inherits BaseControl

    Public Sub New(ByVal owner As Container)
        MyBase.New(owner, New BindingPath("uiControl").Append(Guid.NewGuid.ToString))
        Unregister()
    End Sub

    ''' <summary>
    ''' The older elements lay themselves out when drawn or resized.
    ''' </summary>
    Public Overrides Sub ControlLayout()
    End Sub

End Class
