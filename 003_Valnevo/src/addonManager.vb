' Loads one Python addon into its own IronPython engine and scope, exposes the host scripting API
' and an addonWrapper to it as the globals api and addon, and runs the script's top-level code
' followed by its onInitialize hook. Hooks the script defines are found by name among the scope's
' variables, and updateMethods adds this instance to, or removes it from, the matching api lists
' whenever addonEnabled changes. Each hook runs by compiling a short call expression such as
' onExecute() and executing it in the same scope, either directly or on one of the two
' BackgroundWorkers. getInfo reads optional author, version, website and support text from
' addonInfo.xml beside the entry file.
Imports IronPython.Hosting
Imports IronPython.Runtime
Imports Microsoft.Scripting
Imports Microsoft.Scripting.Hosting
Imports System.ComponentModel
Imports System.IO
Imports System.Globalization

Public Class addon

    'Python interpreter elements
    Private pyEngine As ScriptEngine = Nothing
    Private pyRuntime As ScriptRuntime = Nothing
    Private pyScope As ScriptScope = Nothing
    Private compiled As CompiledCode
    Private api As scriptingAPI

    ''' <summary>
    ''' updateMethods sets these to True when it finds the matching hook while enabled; nothing in
    ''' this class sets them back to False.
    ''' </summary>
    Public canExecute As Boolean = False
    Public canExecuteAsync As Boolean = False
    Public canStartupAsync As Boolean = False
    Public canEdit As Boolean = False

    Private enabled As Boolean = False
    Private us As New CultureInfo("en-US")

    ''' <summary>
    ''' The field initializer creates this with the current instance, so it already exists when the
    ''' constructor publishes it to the script as the global addon.
    ''' </summary>
    Dim z As addonWrapper = New Valnevo.addonWrapper(Me)

    'Addon information items
    Public addonName, addonEntryPath As String

    ''' <summary>
    ''' Turning an enabled addon off first runs the script's onDispose hook, if it has one, and then
    ''' shuts down the engine's runtime. Any real change of state then calls updateMethods, so
    ''' setting the same value twice does not register the addon twice.
    ''' </summary>
    Public Property addonEnabled() As Boolean
        Get
            Return enabled
        End Get
        Set(ByVal value As Boolean)
            If enabled And Not value Then
                'Dispose of addon
                If pyScope.GetVariableNames().Contains("onDispose") Then callMethod("onDispose()")
                pyEngine.Runtime.Shutdown()
            End If
            If Not enabled = value Then
                enabled = value
                updateMethods()
            End If
        End Set
    End Property

    Public WithEvents executeWorker As New ComponentModel.BackgroundWorker 'Asynchronous execute
    Public WithEvents onStartupWorker As New ComponentModel.BackgroundWorker 'Asynchronous onStartup
    Public addonDirectory As String 'Addon directory

    Public Structure addonInfo
        Dim author As String
        Dim version As String
        Dim website As String
        Dim support As String
    End Structure

    ''' <summary>
    ''' Loading errors are printed to the console and not rethrown, so the object is still
    ''' constructed, and its scope holds whatever the script defined before it failed.
    ''' </summary>
    Public Sub New(path As String, api As scriptingAPI)


        Me.api = api
        addonEntryPath = path

        'Initialize addon information
        addonDirectory = System.IO.Path.GetDirectoryName(path)
        ' The addon is named after the folder that holds its entry file: for
        ' C:\addons\lights\main.py the directory is C:\addons\lights and the name is lights.
        Dim folderName As String = System.IO.Path.GetFileName(System.IO.Path.GetDirectoryName(path))
        addonName = folderName

        'Interpreter mgmt

        If pyEngine Is Nothing Then
            pyEngine = Python.CreateEngine

            pyScope = pyEngine.CreateScope

            ' Sends the script's standard output and error to the host process console.
            pyEngine.Runtime.IO.RedirectToConsole()

            ' Both globals are set before the file runs, so the script's top-level code can
            ' already use api and addon.
            pyScope.SetVariable("api", api)

            pyScope.SetVariable("addon", z)

            Try


                pyEngine.ExecuteFile(path, pyScope)

                ' onInitialize runs right after the script's top-level code, before the addon is
                ' enabled or registered in any api list.
                If pyScope.GetVariableNames().Contains("onInitialize") Then callMethod("onInitialize()")

            Catch ex As Exception
                Dim stack = IronPython.Runtime.Operations.PythonOps.GetDynamicStackFrames(ex) 'The exception has an IronPython stack trace

                Dim eo = pyEngine.GetService(Of ExceptionOperations)()
                ' FormatException renders the error as a Python-style traceback, which is printed
                ' under the addon name.
                Dim message = eo.FormatException(ex) 'Get the normal IronPython exception string that we are accustomed to seeing.

                Console.WriteLine("Error in addon: " & addonName)
                Console.WriteLine(message)

            End Try
        End If

    End Sub

    ''' <summary>
    ''' When enabled, this appends the instance to the api list of each hook name found in the
    ''' scope. It does not check for existing membership, so it relies on the property setter
    ''' calling it only on a real change of state. Only onExecute, onExecuteAsync, onStartupAsync
    ''' and onEdit set a can flag.
    ''' </summary>
    Public Sub updateMethods()
        If addonEnabled Then
            'add methods to events
            If pyScope.GetVariableNames().Contains("onExecute") Then
                canExecute = True
                api.onExecuteAddons.Add(Me)
            End If

            If pyScope.GetVariableNames().Contains("onExecuteAsync") Then
                canExecuteAsync = True
                api.onExecuteAsyncAddons.Add(Me)
            End If

            If pyScope.GetVariableNames().Contains("onStartupAsync") Then
                canStartupAsync = True
                api.onStartupAsyncAddons.Add(Me)
            End If

            If pyScope.GetVariableNames().Contains("onStartup") Then api.onStartupAddons.Add(Me)
            If pyScope.GetVariableNames().Contains("onEdit") Then
                api.onEditAddons.Add(Me)
                canEdit = True
            End If

            If pyScope.GetVariableNames().Contains("onInitialize") Then api.onInitializeAddons.Add(Me)
            If pyScope.GetVariableNames().Contains("onShutdown") Then api.onShutdownAddons.Add(Me)

            If pyScope.GetVariableNames().Contains("onPlaybackStart") Then api.onPlaybackStartAddons.Add(Me)
            If pyScope.GetVariableNames().Contains("onPlaybackStop") Then api.onPlaybackStopAddons.Add(Me)

            If pyScope.GetVariableNames().Contains("onFrameChange") Then api.onFrameChangeAddons.Add(Me)
            If pyScope.GetVariableNames().Contains("onCuelistChange") Then api.onCuelistChangeAddons.Add(Me)

            If pyScope.GetVariableNames().Contains("onShowLoaded") Then api.onShowLoadedAddons.Add(Me)

        Else
            ' Each removal is guarded by Contains, so disabling does nothing to the lists the
            ' addon was never added to.
            If api.onExecuteAddons.Contains(Me) Then api.onExecuteAddons.Remove(Me)
            If api.onExecuteAsyncAddons.Contains(Me) Then api.onExecuteAsyncAddons.Remove(Me)
            If api.onStartupAddons.Contains(Me) Then api.onStartupAddons.Remove(Me)
            If api.onStartupAsyncAddons.Contains(Me) Then api.onStartupAsyncAddons.Remove(Me)
            If api.onEditAddons.Contains(Me) Then api.onEditAddons.Remove(Me)
            If api.onInitializeAddons.Contains(Me) Then api.onInitializeAddons.Remove(Me)
            If api.onShutdownAddons.Contains(Me) Then api.onShutdownAddons.Remove(Me)
            If api.onPlaybackStartAddons.Contains(Me) Then api.onPlaybackStartAddons.Remove(Me)
            If api.onPlaybackStopAddons.Contains(Me) Then api.onPlaybackStopAddons.Remove(Me)
            If api.onFrameChangeAddons.Contains(Me) Then api.onFrameChangeAddons.Remove(Me)
            If api.onCuelistChangeAddons.Contains(Me) Then api.onCuelistChangeAddons.Remove(Me)
            If api.onShowLoadedAddons.Contains(Me) Then api.onShowLoadedAddons.Remove(Me)
        End If
    End Sub

    ''' <summary>
    ''' As a DoWork handler this runs on a worker thread. It sets that thread's UI culture to the
    ''' shared en-US instance, and it goes through callMethod, so script errors are printed instead
    ''' of reaching the worker's completion Error.
    ''' </summary>
    Private Sub executeAsync(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles executeWorker.DoWork

        System.Threading.Thread.CurrentThread.CurrentUICulture = us

        callMethod("onExecuteAsync()")
    End Sub

    ''' <summary>
    ''' Same pattern as executeAsync, but for the onStartupAsync hook on its own worker, so the two
    ''' hooks can be running at the same time.
    ''' </summary>
    Private Sub startupAsync(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles onStartupWorker.DoWork

        System.Threading.Thread.CurrentThread.CurrentUICulture = us

        callMethod("onStartupAsync()")
    End Sub

    ''' <summary>
    ''' AutoDetect lets the engine decide the kind of source from the text. Running it in pyScope
    ''' lets the call see the functions and globals the entry file defined. Failures print the
    ''' message and the first dynamic Python frame, if there is one.
    ''' </summary>
    Private Sub CompileSourceAndExecute(ByVal code As String)

        Try
            ' Use Python compiler to compile code
            Dim source = pyEngine.CreateScriptSourceFromString(code, SourceCodeKind.AutoDetect)
            Dim localCompiled As CompiledCode = source.Compile

            ' Execute the compiled code within current scope
            localCompiled.Execute(pyScope)
        Catch ex As Exception

            Dim stack = IronPython.Runtime.Operations.PythonOps.GetDynamicStackFrames(ex) 'The exception has an IronPython stack trace

            'Print error to console this time as we have other mechanisms for logging 
            Console.WriteLine(ex.Message)
            If stack IsNot Nothing AndAlso stack.Length > 0 Then Console.WriteLine(stack(0))

        End Try
    End Sub

    ''' <summary>
    ''' Expects a full Python call expression such as onEdit(); any arguments have to be written
    ''' into the string. CompileSourceAndExecute already catches errors from compiling and running,
    ''' so this handler only sees exceptions that escape that handler.
    ''' </summary>
    Public Sub callMethod(ByVal method As String)
        Try
            CompileSourceAndExecute(method)
        Catch ex As Exception

            Dim stack = IronPython.Runtime.Operations.PythonOps.GetDynamicStackFrames(ex) 'The exception has an IronPython stack trace

            'Print error to console this time as we have other mechanisms for logging 
            Console.WriteLine(ex.Message)
            If stack IsNot Nothing AndAlso stack.Length > 0 Then Console.WriteLine(stack(0))
        End Try
    End Sub

    ''' <summary>
    ''' Every field stays Nothing when the file is missing or the element is absent. Read errors are
    ''' logged, and the fields filled so far are still returned.
    ''' </summary>
    Public Function getInfo() As addonInfo
        Dim info As New addonInfo

        Try
            If My.Computer.FileSystem.FileExists(Me.addonDirectory & "\addonInfo.xml") Then

                Using addonInfoFile As New Xml.XmlTextReader(Me.addonDirectory & "\addonInfo.xml")
                addonInfoFile.WhitespaceHandling = Xml.WhitespaceHandling.None
                ' Setting this to Nothing turns off resolution of external resources the file
                ' refers to, such as a DTD.
                addonInfoFile.XmlResolver = Nothing

                ' fieldName keeps the name of the most recent start element and is not cleared at
                ' end tags, so each text node is credited to the last opened element. In
                ' <info><author>x</author></info>, the text x arrives while fieldName is author.
                Dim fieldName As String = ""
                Dim attempt As Boolean = True
                Dim failed As Boolean = False

                While addonInfoFile.Read
                    If addonInfoFile.IsStartElement Then

                        'Element nodes will be elements of the configuration

                        fieldName = addonInfoFile.Name
                    End If

                    ' Other element names are ignored, and a repeated element overwrites the
                    ' earlier value.
                    If addonInfoFile.NodeType = Xml.XmlNodeType.Text Then

                        If fieldName = "author" Then
                            info.author = addonInfoFile.Value
                        ElseIf fieldName = "version" Then
                            info.version = addonInfoFile.Value
                        ElseIf fieldName = "website" Then
                            info.website = addonInfoFile.Value
                        ElseIf fieldName = "support" Then
                            info.support = addonInfoFile.Value
                        End If

                    End If
                End While
                End Using
            Else
                Exit Function
            End If

        Catch ex As Exception
            log.logError(ex.Message, ex.StackTrace)
        End Try


        Return info
    End Function

End Class

''' <summary>
''' Exposed to the script as the global addon. getDirectory adds a trailing backslash, so a script
''' can append a file name directly, as in C:\addons\lights\ plus config.txt.
''' </summary>
Public Class addonWrapper
    Dim addonScript As addon

    Public Sub New(addonScript As addon)
        Me.addonScript = addonScript
    End Sub

    Public Function getDirectory() As String
        Return Path.GetDirectoryName(Me.addonScript.addonEntryPath) & "\"
    End Function
End Class
