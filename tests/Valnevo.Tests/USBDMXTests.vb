''' <summary>
''' The USB DMX interfaces from the console's start, on the driver stand-in's interfaces.
''' </summary>
Public Class USBDMXTests

    <Fact>
    Public Sub DimmersInTwoUniversesGoOutOnTheInterfacesTwoPorts()
        NewAppData()
        Environment.SetEnvironmentVariable("DMX_USB_INTERFACES", "1")
        Environment.SetEnvironmentVariable("DMX_USB_FOLDER", App_Data())
        ' A second universe like the first, both on a USB DMX Pro.
        Dim settings As String = App_Data() & "show\settings.xml"
        Dim xml As String = IO.File.ReadAllText(settings).Replace("<universeType>0</universeType>", "<universeType>2</universeType>")
        Dim universe As String = Text.RegularExpressions.Regex.Match(xml, "<universeData>.*?</universeData>", Text.RegularExpressions.RegexOptions.Singleline).Value
        IO.File.WriteAllText(settings, xml.Replace("</universes>", universe & vbLf & "</universes>"))
        Dim port As Func(Of Integer, Byte()) = Function(p) If(IO.File.Exists(App_Data() & "interface1-port" & p & ".dmx"), IO.File.ReadAllBytes(App_Data() & "interface1-port" & p & ".dmx"), {})
        Dim console As MainUIForm = StartConsole()
        Try
            Dim show As ShowData = console.showManager
            Dim intensity As Integer = AttributeRegistry.getIndex("Intensity")
            AddDimmer(show, 4).setOverrideValue(intensity, 40000)
            Dim second As Group = AddDimmer(show, 6, "Dimmer 2")
            second.getProfile().setAddressList(New List(Of Output.UniverseAddress) From {New Output.UniverseAddress With {.Universe = 1, .Address = 6}})
            second.setOverrideValue(intensity, 20000)

            ' Evaluation mode blacks the output out for its first 3 seconds.
            WaitFor(Function() port(1).Length = 512 AndAlso port(1)(4) > 0 AndAlso port(2).Length = 512 AndAlso port(2)(6) > 0, 10000)
            Assert.Equal(Enumerable.Range(0, 512).Select(Function(c) If(c = 4, 40000 \ 256, 0)), port(1).Select(Function(b) CInt(b)))
            Assert.Equal(Enumerable.Range(0, 512).Select(Function(c) If(c = 6, 20000 \ 256, 0)), port(2).Select(Function(b) CInt(b)))
        Finally
            CloseConsole(console)
            Environment.SetEnvironmentVariable("DMX_USB_INTERFACES", Nothing)
        End Try
    End Sub

End Class
