Imports System.Net

''' <summary>
''' The console's start as the program runs it: the main window on the default show with its panels,
''' its layout saved and loaded back, and the licence check.
''' </summary>
Public Class StartTests

    <Fact>
    Public Sub OpensOnTheDefaultShowWithItsPanels()
        NewAppData()
        Dim console As MainUIForm = StartConsole()
        Try
            Dim show As ShowData = console.showManager
            Assert.Equal(New Guid("6f1c2d3e-4a5b-4c6d-8e7f-90a1b2c3d4e5"), show.groups.getID())
            Assert.Equal("Cues.xml", show.cues.path)
            Assert.Equal(1, show.outputData.getUniverseCount())
            Assert.Equal(64, show.getSubmasterCount())
            ' Every panel sits in the window's splitters, one of each type.
            Assert.Equal(14, console.panels.Select(Function(p) p.ContainerType).Distinct().Count())
            Assert.All(console.panels, Sub(p) Assert.True(TypeOf p.Parent Is SplitterPanel AndAlso p.FindForm() Is console))
            Assert.True(console.outputTimer.Enabled)
            Assert.True(show.EvaluationMode)
        Finally
            CloseConsole(console)
        End Try
    End Sub

    <Fact>
    Public Sub LayoutWrittenComesBackTheSame()
        NewAppData()
        Dim console As MainUIForm = StartConsole()
        Try
            Dim saved As New Text.StringBuilder
            MainUIForm.buildInterfaceSave(saved)
            ' Another layout: the top splitter lower, the timeline's splitter turned.
            Dim other As String = saved.ToString().Replace("<splitDistance>430</splitDistance>", "<splitDistance>300</splitDistance>").Replace("<splitOrientation>Horizontal</splitOrientation>" & vbCrLf & "<splitDistance>170</splitDistance>", "<splitOrientation>Vertical</splitOrientation>" & vbCrLf & "<splitDistance>400</splitDistance>")
            Assert.NotEqual(saved.ToString(), other)
            MainUIForm.LoadInterface(other)
            Dim again As New Text.StringBuilder
            MainUIForm.buildInterfaceSave(again)
            Assert.Equal(other, again.ToString())
        Finally
            CloseConsole(console)
        End Try
    End Sub

    <Fact>
    Public Sub RefusedOrUnansweredKeyLeavesEvaluationModeOn()
        NewAppData()
        Dim console As MainUIForm = StartConsole()
        Dim proxy As IWebProxy = WebRequest.DefaultWebProxy
        Dim library As String = IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName())
        Dim server As New WebServices.Server(IO.Path.Combine(library, "releases"), library)
        Try
            ' No server: the start goes on.
            WebRequest.DefaultWebProxy = New WebProxy("127.0.0.1", 9)
            Assert.Equal(RestRegistration.RegistrationResponse.NotExecuted, console.register(Guid.NewGuid()))
            Assert.True(console.showManager.EvaluationMode)

            WebRequest.DefaultWebProxy = New WebProxy("127.0.0.1", server.Start(0))
            Assert.Equal(RestRegistration.RegistrationResponse.InvalidKey, console.register(Guid.NewGuid()))
            Assert.True(console.showManager.EvaluationMode)
        Finally
            WebRequest.DefaultWebProxy = proxy
            server.Stop()
            CloseConsole(console)
        End Try
    End Sub

End Class
