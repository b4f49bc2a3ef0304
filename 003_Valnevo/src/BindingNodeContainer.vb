''' <summary>
''' The node system of one binding map (App_Data\bindings\name.xml), which ties MIDI and controls
''' together. Unlike groups, profiles and effects it has no fixed input or output nodes.
''' </summary>
Public Class BindingNodeContainer
    Inherits NodeContainer

    Protected Overrides Sub LoadNodeHandler(ByVal nodeName As String, ByVal nodeObject As Node)
        ' There are no input or output nodes to find again after a load.
    End Sub
End Class
