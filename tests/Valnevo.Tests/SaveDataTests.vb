''' <summary>
''' A panel's saveData saves, through the running show's files, the part of the show it names and
''' no other.
''' </summary>
Public Class SaveDataTests

    <Fact>
    Public Sub SaveDataSavesThePartItNames()
        Dim show As String = NewAppData(False) & "show\"
        Dim files As New FileIO(Nothing)
        Dim model As New ShowData(files)
        Container.showFiles = files
        Using panel As New Container
            panel.saveData("Palette Updated", FileIO.saveType.palette)
        End Using
        Assert.True(IO.File.Exists(show & "palettes.xml"))
        Assert.False(IO.File.Exists(show & "groups.xml"))
        Assert.False(IO.File.Exists(show & "interface.xml"))
    End Sub

End Class
