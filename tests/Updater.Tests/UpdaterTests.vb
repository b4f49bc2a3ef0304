Imports System.IO
Imports System.Reflection
Imports System.Reflection.Emit
Imports Ionic.Zip

''' <summary>
''' The Updater's three jobs through frmUpdater's own handlers, against the update-server stand-in
''' (reached through http_proxy). Releases 1.0 and 1.1 of a small program stand for Valnevo.exe:
''' each run writes "&lt;version&gt; &lt;arguments&gt;" to a file beside itself. frmUpdater runs in an
''' application domain whose base is a temporary program folder holding updater.exe, as it runs
''' from Valnevo's folder.
''' </summary>
Public Class UpdaterTests
    Implements IDisposable

    Private ReadOnly root As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    Private ReadOnly program As String = Path.Combine(root, "program") & Path.DirectorySeparatorChar
    Private ReadOnly releases As String = Path.Combine(root, "releases")
    Private ReadOnly server As WebServices.Server

    Public Sub New()
        Dim files As String = Path.Combine(root, "update")
        MakeProgram(Path.Combine(releases, "1.0", "Valnevo.exe"), "1.0")
        MakeProgram(Path.Combine(files, "Valnevo.exe"), "1.1")
        MakeProgram(Path.Combine(files, "setup.exe"), "setup")
        File.WriteAllText(Path.Combine(files, "execute.cfg"), "setup.exe" & vbCrLf & "setup.exe again")
        Directory.CreateDirectory(Path.Combine(releases, "1.1"))
        File.Copy(Path.Combine(files, "Valnevo.exe"), Path.Combine(releases, "1.1", "Valnevo.exe"))
        File.WriteAllText(Path.Combine(releases, "1.1", "notes.txt"), "Valnevo 1.1" & vbCrLf & "- cues & palettes")
        Using zip As New ZipFile
            zip.AddDirectory(files)
            zip.Save(Path.Combine(releases, "1.1", "update.zip"))
        End Using

        server = New WebServices.Server(releases, Path.Combine(root, "library"))
        Environment.SetEnvironmentVariable("http_proxy", "http://127.0.0.1:" & server.Start(0))
        Directory.CreateDirectory(program)
        For Each assembly In {GetType(frmUpdater).Assembly, GetType(ZipFile).Assembly}
            File.Copy(assembly.Location, program & Path.GetFileName(assembly.Location))
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        server.Stop()
        Directory.Delete(root, True)
    End Sub

    <Fact>
    Public Sub LatestReleaseHasNoUpdateAndCancelStartsIt()
        Install("1.1")
        Dim outcome As Outcome = RunUpdater("btnCancel")
        Assert.Equal("No update available", outcome.Notes)
        Assert.False(outcome.UpdateEnabled)
        Assert.True(outcome.Closed)
        Assert.Equal("1.1 " & vbLf, WaitForRun("Valnevo.exe"))
    End Sub

    <Fact>
    Public Sub OlderReleaseShowsNotesAndUpdateInstallsNewer()
        Install("1.0")
        Dim outcome As Outcome = RunUpdater("btnUpdate")
        Assert.Equal("Valnevo 1.1" & vbCrLf & "- cues & palettes", outcome.Notes)
        Assert.True(outcome.UpdateEnabled)
        Assert.Equal({"Update Successful"}, outcome.Messages)
        Assert.True(File.Exists(program & "update.zip"))
        Assert.Equal(File.ReadAllBytes(Path.Combine(releases, "1.1", "Valnevo.exe")), File.ReadAllBytes(program & "Valnevo.exe"))
        Assert.Equal("setup " & vbLf & "setup again" & vbLf, File.ReadAllText(program & "setup.exe.ran"))
        Assert.Equal("1.1 " & vbLf, WaitForRun("Valnevo.exe"))
    End Sub

    <Fact>
    Public Sub MissingFileSaysInvalidFilename()
        Dim outcome As Outcome = RunUpdater(Nothing)
        Assert.Equal({"Invalid filename"}, outcome.Messages)
        Assert.True(outcome.Closed)
    End Sub

    ''' <summary>
    ''' Puts a release's Valnevo.exe in the program folder. frmUpdater_Load hashes the file that the
    ''' command line names, which here is the test runner's (this assembly's path), so the release
    ''' is also put where that name points inside the program folder.
    ''' </summary>
    Private Sub Install(ByVal version As String)
        Dim started As String = program & Environment.GetCommandLineArgs()(1)
        Directory.CreateDirectory(Path.GetDirectoryName(started))
        File.Copy(Path.Combine(releases, version, "Valnevo.exe"), started)
        File.Copy(Path.Combine(releases, version, "Valnevo.exe"), program & "Valnevo.exe")
    End Sub

    Private Function RunUpdater(ByVal button As String) As Outcome
        Dim domain As AppDomain = AppDomain.CreateDomain("program", Nothing, New AppDomainSetup With {.ApplicationBase = program})
        Try
            Dim window = CType(domain.CreateInstanceFromAndUnwrap(GetType(UpdaterWindow).Assembly.Location, GetType(UpdaterWindow).FullName), UpdaterWindow)
            Return window.Run(button)
        Finally
            AppDomain.Unload(domain)
        End Try
    End Function

    ''' <summary>
    ''' What a program started without waiting wrote when it ran.
    ''' </summary>
    Private Function WaitForRun(ByVal name As String) As String
        Dim ran As String = program & name & ".ran"
        For attempt = 1 To 100
            If File.Exists(ran) AndAlso File.ReadAllText(ran).EndsWith(vbLf) Then Exit For
            Threading.Thread.Sleep(100)
        Next
        Return File.ReadAllText(ran)
    End Function

    ''' <summary>
    ''' Writes a console program that appends "&lt;text&gt; &lt;its arguments&gt;" to its own path & ".ran".
    ''' </summary>
    Private Shared Sub MakeProgram(ByVal file As String, ByVal text As String)
        Directory.CreateDirectory(Path.GetDirectoryName(file))
        Dim name As New AssemblyName(Path.GetFileNameWithoutExtension(file))
        Dim builder As AssemblyBuilder = AppDomain.CurrentDomain.DefineDynamicAssembly(name, AssemblyBuilderAccess.Save, Path.GetDirectoryName(file))
        Dim main As MethodBuilder = builder.DefineDynamicModule(name.Name, Path.GetFileName(file)).DefineType("Program").DefineMethod("Main", MethodAttributes.Public Or MethodAttributes.Static, Nothing, {GetType(String())})
        Dim il As ILGenerator = main.GetILGenerator()
        il.Emit(OpCodes.Call, GetType(Assembly).GetMethod("GetEntryAssembly"))
        il.Emit(OpCodes.Callvirt, GetType(Assembly).GetProperty("Location").GetGetMethod())
        il.Emit(OpCodes.Ldstr, ".ran")
        il.Emit(OpCodes.Call, GetType(String).GetMethod("Concat", {GetType(String), GetType(String)}))
        il.Emit(OpCodes.Ldstr, text & " ")
        il.Emit(OpCodes.Ldstr, " ")
        il.Emit(OpCodes.Ldarg_0)
        il.Emit(OpCodes.Call, GetType(String).GetMethod("Join", {GetType(String), GetType(String())}))
        il.Emit(OpCodes.Ldstr, vbLf)
        il.Emit(OpCodes.Call, GetType(String).GetMethod("Concat", {GetType(String), GetType(String), GetType(String)}))
        il.Emit(OpCodes.Call, GetType(IO.File).GetMethod("AppendAllText", {GetType(String), GetType(String)}))
        il.Emit(OpCodes.Ret)
        CType(main.DeclaringType, TypeBuilder).CreateType()
        builder.SetEntryPoint(main, PEFileKinds.ConsoleApplication)
        builder.Save(Path.GetFileName(file))
    End Sub
End Class
