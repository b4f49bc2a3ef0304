''' <summary>
''' The console's start before its main window, as a user starts the program that the build puts in
''' 003_Valnevo: with no update server, on a fresh App_Data, and with keys held down as it starts.
''' </summary>
Public Class StartupTests

    ''' <summary>
    ''' The X server of the console being started: one of its own, so that the keys held for it
    ''' reach no window of the tests' own.
    ''' </summary>
    Private Shared display As String

    ''' <summary>
    ''' Starts the console on this test's App_Data, its update server unreachable, and waits for its
    ''' licence prompt, which opens once the show has opened. Keys given are held down on the X server
    ''' (by xdotool while it runs) and the prompt that they bring is answered Yes.
    ''' </summary>
    Private Shared Sub start(Optional ByVal keys As String = Nothing)
        Using server As Process = Process.Start(New ProcessStartInfo("Xvfb", "-displayfd 1 -screen 0 1280x1024x24") With {.UseShellExecute = False, .RedirectStandardOutput = True})
            display = ":" & server.StandardOutput.ReadLine()
            Dim console As New ProcessStartInfo("mono", "Valnevo.exe") With {.UseShellExecute = False, .WorkingDirectory = App_Path().Replace(IO.Path.Combine("tests", "Valnevo.Tests"), IO.Path.Combine("003_Valnevo", "src"))}
            console.EnvironmentVariables("TMPDIR") = IO.Directory.CreateDirectory(IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName())).FullName
            console.EnvironmentVariables("http_proxy") = "http://127.0.0.1:9"
            console.EnvironmentVariables("DISPLAY") = display
            Dim hold As Process = If(keys Is Nothing, Nothing, xdotool("keydown " & keys & " sleep 120"))
            Using running As Process = Process.Start(console)
                Try
                    If hold IsNot Nothing Then
                        Assert.True(waitForWindow("^Yes$"))
                        release(hold, keys)
                        xdotool("search --onlyvisible --name ^Yes$ mousemove --window %1 10 10 click 1").WaitForExit()
                    End If
                    Assert.True(waitForWindow("^Valnevo Licensing$"))
                Finally
                    If hold IsNot Nothing Then release(hold, keys)
                    If Not running.HasExited Then running.Kill()
                    running.WaitForExit()
                    server.Kill()
                End Try
            End Using
        End Using
    End Sub

    Private Shared Function xdotool(ByVal arguments As String) As Process
        Dim info As New ProcessStartInfo("xdotool", arguments) With {.UseShellExecute = False}
        info.EnvironmentVariables("DISPLAY") = display
        Return Process.Start(info)
    End Function

    ''' <summary>
    ''' The X server does not always let the keys go when the xdotool that holds them ends.
    ''' </summary>
    Private Shared Sub release(ByVal hold As Process, ByVal keys As String)
        If Not hold.HasExited Then hold.Kill()
        xdotool("keyup " & keys).WaitForExit()
    End Sub

    ''' <summary>
    ''' Waits up to a minute for a window of that name to show (a command after the search keeps
    ''' xdotool from printing the windows that it found).
    ''' </summary>
    Private Shared Function waitForWindow(ByVal name As String) As Boolean
        Using search As Process = xdotool("search --sync --onlyvisible --name """ & name & """ sleep 0")
            If search.WaitForExit(60000) Then Return True
            search.Kill()
            Return False
        End Using
    End Function

    <Fact>
    Public Sub WithNoUpdateServerAFreshAppDataIsSeededAndTheDefaultShowOpens()
        ' No App_Data at all, as on a first run.
        IO.Directory.Delete(NewAppData(), True)
        start()
        Assert.True(IO.File.Exists(App_Data() & "show\cues\Cues.xml"))
        Assert.True(IO.File.Exists(App_Data() & "profiles\Generic\Dimmer\Dimmer.prf"))
        Assert.True(IO.Directory.Exists(App_Data() & "Bindings"))
    End Sub

    <Fact>
    Public Sub CtrlShiftHeldAtStartReloadsTheDefaultShow()
        NewAppData()
        IO.File.Copy(App_Data() & "show\cues\Cues.xml", App_Data() & "show\cues\Other.xml")
        IO.File.WriteAllText(App_Data() & "show\palettes.xml", "<palettes></palettes>")
        start("ctrl shift")
        Assert.False(IO.File.Exists(App_Data() & "show\cues\Other.xml"))
        Assert.NotEqual("<palettes></palettes>", IO.File.ReadAllText(App_Data() & "show\palettes.xml"))
    End Sub

    <Fact>
    Public Sub CtrlAltHeldAtStartResetsAppData()
        NewAppData()
        IO.File.WriteAllText(App_Data() & "profiles\Mine.prf", "")
        start("ctrl alt")
        Assert.False(IO.File.Exists(App_Data() & "profiles\Mine.prf"))
        Assert.True(IO.File.Exists(App_Data() & "profiles\Generic\Dimmer\Dimmer.prf"))
        Assert.True(IO.File.Exists(App_Data() & "show\cues\Cues.xml"))
    End Sub

End Class
