' Gives scripts the folder of an addon's entry script, with a trailing backslash so file names can
' be appended directly.
Imports IronPython.Hosting
Imports IronPython.Runtime

Public Class AddonWrapper
    Private addonScript As Addon

    Public Sub New(ByVal addonScript As Addon)
        Me.addonScript = addonScript
    End Sub

    Public Function getDirectory() As String
        Return System.IO.Path.GetDirectoryName(addonScript.addonEntryPath) & "\"
    End Function
End Class
