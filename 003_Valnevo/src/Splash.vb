''' <summary>
''' Shown by the application framework while the console starts; it closes when the main window
''' has loaded.
''' </summary>
Public Class Splash

End Class
