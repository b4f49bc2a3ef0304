' Loads one Python addon into its own IronPython engine and scope and lets the host call the
' functions the script defines. The constructor exposes `api` and `addon` to the script, runs the
' file and calls onInitialize if it is present. addonEnabled then registers or unregisters the
' addon in the ScriptingAPI hook lists through updateMethods, based on which hook names exist in
' the scope. Hooks are invoked by compiling a short call string such as "onExecute()" and running
' it in the same scope, either directly or on the two BackgroundWorkers for the async hooks.
' getInfo reads optional metadata from addonInfo.xml beside the entry file.
Imports Microsoft.Scripting
Imports Microsoft.Scripting.Hosting
Imports Microsoft.Scripting.Runtime
Imports System.Runtime.InteropServices
Imports IronPython.Hosting
Imports IronPython.Runtime
Imports System.Globalization
Imports System.ComponentModel
Imports System.Threading

Public Class Addon

    Private pyEngine As ScriptEngine = Nothing
    Private pyRuntime As ScriptRuntime = Nothing
    Private pyScope As ScriptScope = Nothing
    Private compiled As CompiledCode
    Private api As ScriptingAPI
    ''' <summary>
    ''' The can* flags are set only by updateMethods when enabling, one per matching hook found in
    ''' the script.
    ''' </summary>
    Public canExecute As Boolean = False
    Public canExecuteAsync As Boolean = False
    Public canStartupAsync As Boolean = False
    Public canEdit As Boolean = False
    ''' <summary>
    ''' addonName is the name of the folder that holds the entry file, not the file name.
    ''' </summary>
    Public addonName As String
    Public addonEntryPath As String
    Public addonDirectory As String
    Private enabled As Boolean = False
    ''' <summary>
    ''' Culture assigned as the UI culture of each background worker thread before an async hook
    ''' runs.
    ''' </summary>
    Private us As CultureInfo = New CultureInfo("en-US")
    ''' <summary>
    ''' Wrapper built around this instance and handed to the script as the global `addon`.
    ''' </summary>
    Private addon As New AddonWrapper(Me)

    Property addonEnabled As Boolean
        Get
            Return enabled
        End Get
        Set(value As Boolean)
            ' On an enabled-to-disabled transition, onDispose has to run before Shutdown because
            ' the call executes inside this engine.
            If enabled And value = False Then
                'should be disabled
                If pyScope.GetVariableNames().Contains("onDispose") Then
                    callMethod("onDispose()")
                End If
                pyEngine.Runtime.Shutdown()
            End If
            ' Setting the same value again skips updateMethods, so the hook lists are not changed
            ' a second time for the same state.
            If enabled = value Then Return 'the addon is already in the correct state
            enabled = value
            updateMethods()
        End Set
    End Property

    Public WithEvents executeWorker As New BackgroundWorker()
    Public WithEvents onStartupWorker As New BackgroundWorker()

    ''' <summary>
    ''' path is the addon's entry script; for "addons\Lights\main.py", addonDirectory becomes
    ''' "addons\Lights" and addonName becomes "Lights".
    ''' </summary>
    Public Sub New(path As String, api As ScriptingAPI)
        Me.api = api
        addonEntryPath = path
        addonDirectory = IO.Path.GetDirectoryName(path)
        Dim name As String = System.IO.Path.GetFileName(IO.Path.GetDirectoryName(path))
        addonName = name
        If pyEngine Is Nothing Then
            pyEngine = Python.CreateEngine()
            pyScope = pyEngine.CreateScope()
            pyEngine.Runtime.IO.RedirectToConsole()
            ' Both globals are set before the file runs, so the script's top-level code can
            ' already use them.
            pyScope.SetVariable("api", api)
            pyScope.SetVariable("addon", addon)
            Try
                ' Running the file defines the script's functions in pyScope; every later hook
                ' lookup and call reads this same scope.
                pyEngine.ExecuteFile(path, pyScope)
                ' onInitialize is called once here, straight after loading, whether or not the
                ' addon is enabled later.
                If pyScope.GetVariableNames().Contains("onInitialize") Then
                    'initialize the addon
                    callMethod("onInitialize()")
                End If
            Catch e As System.Exception
                ' Errors from loading the file land here and are printed as the engine's formatted
                ' Python traceback; errors inside onInitialize are already caught and printed by
                ' CompileSourceAndExecute.
                Dim traces As DynamicStackFrame() = IronPython.Runtime.Operations.PythonOps.GetDynamicStackFrames(e)
                Dim eo As ExceptionOperations = pyEngine.GetService(Of ExceptionOperations)()
                Dim error_text As String = eo.FormatException(e)
                Console.WriteLine("Error in addon: " & addonName)
                Console.WriteLine(error_text)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Hook names are matched exactly against the variable names in pyScope, so a hook registers
    ''' whenever a global of that exact name exists, whatever value it holds.
    ''' </summary>
    Public Sub updateMethods()
        'adds all of the addons to the right listeners for scripting api behavior

        'first check if it's enabled:
        If addonEnabled Then 'add if it doesn't exist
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
            If pyScope.GetVariableNames().Contains("onStartup") Then
                api.onStartupAddons.Add(Me)
            End If
            If pyScope.GetVariableNames().Contains("onEdit") Then
                api.onEditAddons.Add(Me)
                canEdit = True
            End If
            If pyScope.GetVariableNames().Contains("onInitialize") Then
                api.onInitializeAddons.Add(Me)
            End If
            If pyScope.GetVariableNames().Contains("onShutdown") Then
                api.onShutdownAddons.Add(Me)
            End If
            If pyScope.GetVariableNames().Contains("onPlaybackStart") Then
                api.onPlaybackStartAddons.Add(Me)
            End If
            If pyScope.GetVariableNames().Contains("onPlaybackStop") Then
                api.onPlaybackStopAddons.Add(Me)
            End If
            If pyScope.GetVariableNames().Contains("onFrameChange") Then
                api.onFrameChangeAddons.Add(Me)
            End If
            If pyScope.GetVariableNames().Contains("onCuelistChange") Then
                api.onCuelistChangeAddons.Add(Me)
            End If
            If pyScope.GetVariableNames().Contains("onShowLoaded") Then
                api.onShowLoadedAddons.Add(Me)
            End If
        Else 'make sure it doesn't exist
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

    Private Sub executeAsync(sender As Object, e As DoWorkEventArgs) Handles executeWorker.DoWork
        ' The UI culture belongs to a single thread, so each DoWork run sets it on the pool thread
        ' it was given before calling into the script.
        Thread.CurrentThread.CurrentUICulture = us
        callMethod("onExecuteAsync()")
    End Sub

    Private Sub startupAsync(sender As Object, e As DoWorkEventArgs) Handles onStartupWorker.DoWork
        Thread.CurrentThread.CurrentUICulture = us
        callMethod("onStartupAsync()")
    End Sub

    ''' <summary>
    ''' Compiles the text with the AutoDetect source kind and runs it in pyScope, so a call string
    ''' sees the script's functions and globals. Any failure is printed as the message and the first
    ''' Python stack frame rather than thrown.
    ''' </summary>
    Private Sub CompileSourceAndExecute(ByVal code As String)
        Try
            Dim newCodeDomSource As ScriptSource = pyEngine.CreateScriptSourceFromString(code, SourceCodeKind.AutoDetect)
            Dim localCompiled As CompiledCode = newCodeDomSource.Compile
            localCompiled.Execute(pyScope)
        Catch ex As System.Exception
            Dim traces As DynamicStackFrame() = IronPython.Runtime.Operations.PythonOps.GetDynamicStackFrames(ex)
            Console.WriteLine(ex.Message)
            If traces IsNot Nothing AndAlso traces.Length > 0 Then Console.WriteLine(traces(0))
        End Try
    End Sub

    ''' <summary>
    ''' method is Python source rather than a function name; the callers here pass calls such as
    ''' "onExecuteAsync()", and the text is recompiled on each call.
    ''' </summary>
    Public Sub callMethod(ByVal method As String)
        Try
            CompileSourceAndExecute(method)
        Catch ex As System.Exception
            Dim traces As DynamicStackFrame() = IronPython.Runtime.Operations.PythonOps.GetDynamicStackFrames(ex)
            Console.WriteLine(ex.Message)
            If traces IsNot Nothing AndAlso traces.Length > 0 Then Console.WriteLine(traces(0))
        End Try
    End Sub

    Public Structure addonInfo
        Dim author As String
        Dim version As String
        Dim website As String
        Dim support As String
    End Structure

    ''' <summary>
    ''' Returns all-Nothing fields when addonInfo.xml is missing. On a read error it logs the error
    ''' and returns whatever fields were read before the failure.
    ''' </summary>
    Public Function getInfo() As addonInfo
        Dim info As New addonInfo
        Try
            If My.Computer.FileSystem.FileExists(Me.addonDirectory & "\addonInfo.xml") Then
                Using reader As New Xml.XmlTextReader(Me.addonDirectory & "\addonInfo.xml")
                ' With no resolver, external entities and DTDs referenced by the file are not
                ' fetched.
                reader.XmlResolver = Nothing
                ' Whitespace-only nodes are skipped, so only real text nodes reach the checks
                ' below.
                reader.WhitespaceHandling = Xml.WhitespaceHandling.None
                Dim currentElement As String = ""

                'gets: author, version, website, support
                While reader.Read
                    ' The last start element seen decides which field a text node fills, so
                    ' <info><version>1.2</version></info> sets version to "1.2". If an element
                    ' repeats, its last text wins.
                    If reader.IsStartElement() Then
                        currentElement = reader.Name
                    End If
                    If reader.NodeType = Xml.XmlNodeType.Text Then
                        If currentElement = "author" Then
                            info.author = reader.Value
                        ElseIf currentElement = "version" Then
                            info.version = reader.Value
                        ElseIf currentElement = "website" Then
                            info.website = reader.Value
                        ElseIf currentElement = "support" Then
                            info.support = reader.Value
                        End If
                    End If
                End While
                End Using
            Else
                'there's no information for us to find, so just return nothing
                Return Nothing
            End If
        Catch ex As System.Exception
            Log.logError(ex.Message, ex.StackTrace)
        End Try

        Return info

    End Function

End Class
