''' <summary>
''' The console's main window: it creates the show, its outputs and its panels, lays the panels out
''' and runs the output loop.
''' </summary>
Public Class MainUIForm

    ''' <summary>
    ''' Set by the update prompt at start-up: the window then closes without starting the show.
    ''' </summary>
    Public Shared abortStartup As Boolean = False

    ''' <summary>
    ''' Locks the main window while a node editor is open.
    ''' </summary>
    Public Shared Sub setFormActive(ByVal active As Boolean)
    End Sub

    ''' <summary>
    ''' Builds the panel layout from show\interface.xml, or applies it to the panels already there.
    ''' </summary>
    Public Shared Sub LoadInterface(ByVal data As String)
    End Sub

    ''' <summary>
    ''' Writes the panel layout as the text of show\interface.xml.
    ''' </summary>
    Public Shared Sub buildInterfaceSave(ByVal sb As Text.StringBuilder)
    End Sub

End Class
