''' <summary>
''' Runs an IronPython script as the effect's per-fixture calculation. The constructor exposes the
''' effect, its controls, an attribute set and the audio level to the script, runs the script, then
''' calls its initialize and processEffect functions when defined. Each CompileSourceAndExecute call
''' replaces compiled, so the code that process re-executes for every fixture is the last snippet
''' compiled, normally the processEffect() call. Setup errors mark the effect failed, and
''' processEffect then emits empty results instead of calling process.
''' </summary>
Public Class PythonEffect
    Inherits Effect
    Public audioIn As AudioInput
    Dim pyEngine As Microsoft.Scripting.Hosting.ScriptEngine = Nothing
    Dim pyRuntime As Microsoft.Scripting.Hosting.ScriptRuntime = Nothing
    Dim pyScope As Microsoft.Scripting.Hosting.ScriptScope = Nothing
    Dim compiled As Microsoft.Scripting.Hosting.CompiledCode
    Public stepSize As Double
    Public Attributes As New effectAttributes(New List(Of Integer))

    Public Sub New(g As List(Of Guid), parents As List(Of Guid), path As String, effectScript As String, ByVal name As String, audioLineIn As AudioInput, ByVal model As ShowData, ByVal idVal As System.Guid)
        MyBase.New(g, parents, path, name, model, idVal)

        Me.audioIn = audioLineIn

        If IsNothing(pyEngine) Then
            pyEngine = IronPython.Hosting.Python.CreateEngine()
            pyScope = pyEngine.CreateScope()

            ' The script reads controls through interface and writes its output into attributes,
            ' which process copies for each fixture.
            pyScope.SetVariable("interface", Me.EffectInterface)
            pyScope.SetVariable("effect", Me)
            pyScope.SetVariable("attributes", Me.Attributes)
            pyScope.SetVariable("audioInputLevel", Me.audioIn.audioLevel)
            ' Running the full source defines the script's functions in pyScope, so the name
            ' checks below can find them.
            Me.CompileSourceAndExecute(effectScript)

            'check for initialization function
            If Linq.Enumerable.Contains(pyScope.GetVariableNames, "initialize") Then
                CompileSourceAndExecute("initialize()")
            End If

            'check for processEffect function
            If Linq.Enumerable.Contains(pyScope.GetVariableNames, "processEffect") Then
                ' This leaves compiled holding the processEffect() call, which process repeats for
                ' each fixture.
                CompileSourceAndExecute("processEffect()")
            End If

        End If

    End Sub

    ''' <summary>
    ''' Compiles and runs code in the shared scope, storing the result in compiled; any exception is
    ''' logged and sets failedEffect, which stops processEffect from calling process.
    ''' </summary>
    Private Sub CompileSourceAndExecute(ByVal code As String)
        Try
            Dim src As Microsoft.Scripting.Hosting.ScriptSource = pyEngine.CreateScriptSourceFromString(code, Microsoft.Scripting.SourceCodeKind.AutoDetect)
            compiled = src.Compile()
            compiled.Execute(pyScope)
        Catch ex As Exception
            Log.logError(ex.Message, ex.StackTrace)
            failedEffect = True
        End Try
    End Sub

    Public Sub debug_print(ByVal strIn As String)
    End Sub

    Private Shared rngSeeded As Boolean = False

    ''' <summary>
    ''' rngSeeded is Shared, so seeding happens once across all PythonEffect instances; values run
    ''' from 0 up to, but not including, 1.
    ''' </summary>
    Public Function random() As Single
        ' Seeds from the system timer on the first call only.
        If Not rngSeeded Then
            Randomize()
            rngSeeded = True
        End If
        Return Rnd()
    End Function

    Public Overrides Sub endEffect()
        If Linq.Enumerable.Contains(pyScope.GetVariableNames, "endEffect") Then

            ' This also replaces compiled with the endEffect() call.
            CompileSourceAndExecute("endEffect()")
        End If
    End Sub

    Protected Overrides Function process() As Double
        For i As Integer = 0 To Me.fixtureCount - 1
            ' Set before each run so the script can read through effect which fixture it is
            ' computing.
            Me.currentFixture = i
            ' Errors here only go to the console; the fixture gets an empty set and the other
            ' fixtures still run.
            Try
                compiled.Execute(pyScope)
            Catch ex As Exception
                Console.WriteLine("Effect: " & ex.Message)
                fixtureData.Add(New effectAttributes(New List(Of Integer)))
                Continue For
            End Try

            ' A run that leaves attributes empty adds no entry, so fixtureData falls short of
            ' fixtureCount and getResult returns empty sets for every fixture.
            If Me.Attributes.getAttributeCount > 0 Then
                ' Values are copied into a new set because the next run reuses Attributes, which
                ' would otherwise change entries already stored.
                Dim fixtureAttributes As New effectAttributes(Me.Attributes.getTypeList())

                For j = 0 To fixtureAttributes.getAttributeCount - 1
                    fixtureAttributes.getAttributeByIndex(j).value = Me.Attributes.getAttributeByIndex(j).value
                Next
                fixtureData.Add(fixtureAttributes)
            End If

        Next
        ' Whatever the script assigned through effect.stepSize, or 0 if it never did.
        Return Me.stepSize
    End Function

End Class
