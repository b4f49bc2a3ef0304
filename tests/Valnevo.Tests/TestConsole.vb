''' <summary>
''' What the console's tests share. The program keeps its state in modules, shared members and the
''' data folder, so the tests of this assembly run one at a time, each in a fresh App_Data.
''' </summary>
Public Module TestConsole

    ''' <summary>
    ''' Points App_Data at a new folder holding what a first run leaves there: the shipped profiles and,
    ''' unless told otherwise, the default show.
    ''' </summary>
    Public Function NewAppData(Optional ByVal withDefaultShow As Boolean = True) As String
        ' The show's background workers run for the program's life: with no synchronization
        ' context, xunit does not wait for them to end.
        Threading.SynchronizationContext.SetSynchronizationContext(Nothing)
        ' Mono reads ApplicationData from XDG_CONFIG_HOME at each call.
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName()))
        For Each folder In {"show\cues", "addons", "effects", "Bindings"}
            My.Computer.FileSystem.CreateDirectory(App_Data() & folder)
        Next
        My.Computer.FileSystem.CopyDirectory(IO.Path.Combine(App_Path(), "Profiles"), App_Data() & "profiles")
        If withDefaultShow Then
            Using zip As Ionic.Zip.ZipFile = Ionic.Zip.ZipFile.Read(IO.Path.Combine(App_Path(), "default.show"))
                zip.ExtractAll(App_Data() & "show", Ionic.Zip.ExtractExistingFileAction.OverwriteSilently)
            End Using
        End If
        Return App_Data()
    End Function

    ''' <summary>
    ''' A show as the main window opens it from App_Data, without the window; its panels would save
    ''' through its files.
    ''' </summary>
    Public Function NewShow() As ShowData
        Dim files As New FileIO(Nothing)
        Dim show As ShowData = MainUIForm.openShow(files)
        Container.showFiles = files
        Return show
    End Function

    ''' <summary>
    ''' The shipped one-channel dimmer (App_Data profiles\Generic\Dimmer) patched into the whole rig
    ''' at the given channel of universe 0, as the groups panel patches a fixture.
    ''' </summary>
    Public Function AddDimmer(ByVal show As ShowData, Optional ByVal address As Integer = 0, Optional ByVal name As String = "Dimmer") As Group
        Dim profile As New Profile(show.outputData, "profiles\Generic\Dimmer\Dimmer.prf")
        profile.setAddressList(New List(Of Output.UniverseAddress) From {New Output.UniverseAddress With {.Universe = 0, .Address = address}})
        Dim fixture As New Group(name, show.Effects)
        fixture.setProfile(profile)
        show.groups.addChild(fixture)
        show.groups.updateAttributes()
        Return fixture
    End Function

    ''' <summary>
    ''' Writes a 16-bit stereo 8 kHz WAV of a 440 Hz tone to a new file in App_Data.
    ''' </summary>
    Public Function WriteWav(ByVal seconds As Double) As String
        Dim path As String = App_Data() & Guid.NewGuid.ToString("N") & ".wav"
        Dim frames As Integer = CInt(8000 * seconds)
        Using writer As New IO.BinaryWriter(IO.File.Create(path))
            writer.Write(Text.Encoding.ASCII.GetBytes("RIFF"))
            writer.Write(36 + frames * 4)
            writer.Write(Text.Encoding.ASCII.GetBytes("WAVEfmt "))
            writer.Write(16)
            writer.Write(CShort(1))
            writer.Write(CShort(2))
            writer.Write(8000)
            writer.Write(8000 * 4)
            writer.Write(CShort(4))
            writer.Write(CShort(16))
            writer.Write(Text.Encoding.ASCII.GetBytes("data"))
            writer.Write(frames * 4)
            For i As Integer = 0 To frames - 1
                Dim sample As Short = CShort(Math.Sin(2 * Math.PI * 440 * i / 8000) * 16000)
                writer.Write(sample)
                writer.Write(sample)
            Next
        End Using
        Return path
    End Function

    ''' <summary>
    ''' Starts the console on App_Data's show as My.Application does: its main window, shown, with the
    ''' licence prompt skipped.
    ''' </summary>
    Public Function StartConsole() As MainUIForm
        Answer(Of RegistrationDialog)(Sub(d) d.Cancel_Button.PerformClick())
        Dim console As MainUIForm = Global.Valnevo.My.MyProject.Forms.MainUIForm
        console.Show()
        Dim waited As Stopwatch = Stopwatch.StartNew()
        While Not shown(console) AndAlso waited.ElapsedMilliseconds < 20000
            Application.DoEvents()
        End While
        Return console
    End Function

    Private Function shown(ByVal console As MainUIForm) As Boolean
        Return console.Visible AndAlso Application.OpenForms.OfType(Of RegistrationDialog).Count = 0 AndAlso answering = 0
    End Function

    ''' <summary>
    ''' Closes the window and ends its show's threads.
    ''' </summary>
    Public Sub CloseConsole(ByVal console As MainUIForm)
        console.Close()
        Application.DoEvents()
    End Sub

    Private answering As Integer

    ''' <summary>
    ''' Answers the next dialog of type T that opens on this thread (a modal dialog runs its own
    ''' message loop, which keeps the timer going).
    ''' </summary>
    Public Sub Answer(Of T As Form)(ByVal act As Action(Of T))
        answering += 1
        Dim timer As New Timer With {.Interval = 50}
        AddHandler timer.Tick, Sub()
                                   Dim dialog As T = Application.OpenForms.OfType(Of T).FirstOrDefault()
                                   If dialog Is Nothing OrElse Not dialog.Visible Then Return
                                   timer.Stop()
                                   act(dialog)
                                   answering -= 1
                               End Sub
        timer.Start()
    End Sub

    ''' <summary>
    ''' Answers the next file dialog or message box with the given button that opens on this thread.
    ''' Mono draws these as forms of its own that no test can name: the file name, if one is given,
    ''' is typed into the dialog's name box, then the button is clicked.
    ''' </summary>
    Public Sub AnswerWith(ByVal button As String, Optional ByVal fileName As String = Nothing)
        answering += 1
        Dim timer As New Timer With {.Interval = 50}
        AddHandler timer.Tick, Sub()
                                   For Each dialog In Application.OpenForms.OfType(Of Form).Where(Function(f) f.Visible AndAlso f.GetType().Assembly Is GetType(Form).Assembly).ToList()
                                       Dim controls As New List(Of Control)
                                       addControls(dialog, controls)
                                       Dim clicked As Button = controls.OfType(Of Button).FirstOrDefault(Function(b) b.Text.Replace("&", "") = button)
                                       If clicked Is Nothing Then Continue For
                                       timer.Stop()
                                       If fileName IsNot Nothing Then controls.OfType(Of ComboBox).First(Function(c) c.DropDownStyle = ComboBoxStyle.DropDown).Text = fileName
                                       clicked.PerformClick()
                                       answering -= 1
                                       Return
                                   Next
                               End Sub
        timer.Start()
    End Sub

    Private Sub addControls(ByVal parent As Control, ByVal controls As List(Of Control))
        For Each c As Control In parent.Controls
            controls.Add(c)
            addControls(c, controls)
        Next
    End Sub

    ''' <summary>
    ''' Lets the window's thread work until the condition holds, or fails after the time given.
    ''' </summary>
    Public Sub WaitFor(ByVal condition As Func(Of Boolean), Optional ByVal milliseconds As Integer = 5000)
        Dim waited As Stopwatch = Stopwatch.StartNew()
        While Not condition()
            If waited.ElapsedMilliseconds > milliseconds Then Throw New TimeoutException()
            Application.DoEvents()
            Threading.Thread.Sleep(10)
        End While
    End Sub

    ''' <summary>
    ''' Chooses the item with this text the next time the context menu opens, as a click on it does
    ''' under Mono: the item's Click runs while the menu is up, then the menu closes. The menu's own
    ''' loop runs what is posted to the window's thread, though not its timers.
    ''' </summary>
    Public Sub Choose(ByVal menu As ContextMenu, ByVal item As String)
        Dim opened As EventHandler = Nothing
        opened = Sub()
                     RemoveHandler menu.Popup, opened
                     menu.SourceControl.BeginInvoke(New MethodInvoker(
                         Sub()
                             menu.MenuItems.Cast(Of MenuItem).Single(Function(i) i.Text = item).PerformClick()
                             DirectCast(GetType(Menu).GetField("Wnd", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(menu), Control).Hide()
                         End Sub))
                 End Sub
        AddHandler menu.Popup, opened
    End Sub

End Module
