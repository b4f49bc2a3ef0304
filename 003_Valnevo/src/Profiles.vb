' Turns a fixture's attribute values into DMX channel bytes, using either an IronPython script
' (paths containing ".prf") or a ProfileNodeContainer graph. Inputs are written into inAttributes
' under syncObject by setAttribute, setAttributes and setOverride. setModifier or clearModifier
' then rebuilds Attributes from those inputs, and setSubmasters raises and scales its intensity,
' so it must run afterwards. outputDMX runs the script or nodes, which are bound to Attributes,
' and sends the resulting channel bytes to every address in addressList. ChannelClass holds the
' named byte channels that a script fills through the "channels" variable.
#Region "IMPORTS"

Imports System.IO
Imports Ionic.Zip
Imports Microsoft.Scripting
Imports Microsoft.Scripting.Hosting

Imports IronPython.Hosting
Imports IronPython.Runtime

#End Region

Public Class Profile

    'Input is channels in values
    Dim inAttributes As New effectAttributes(New List(Of Integer))
    ''' <summary>
    ''' Bound by reference to the script scope and the node container during construction and never
    ''' replaced, so its values must be changed in place rather than by assigning a new object.
    ''' </summary>
    Public Attributes As New effectAttributes(New List(Of Integer))
    ''' <summary>
    ''' Replaced in both constructors once typeList is known; the file constructor then rebinds the
    ''' script's "defaults" variable to the new object.
    ''' </summary>
    Public defaults As New effectAttributes(New List(Of Integer))
    ''' <summary>
    ''' Attribute types registered on Attributes by the script's initialize() or by the nodes; used
    ''' to size inAttributes and defaults so that their indices line up with Attributes.
    ''' </summary>
    Public typeList As New List(Of Integer)

    ''' <summary>
    ''' This class sets it only in node mode, from the output node's value count; outputDMX uses it
    ''' to size the zero buffer sent while disposing.
    ''' </summary>
    Public channelCount As Integer
    Public dmxOut As Output

    Dim startAddress As Integer

    'Address List
    Dim addressList As New List(Of Output.UniverseAddress)
    Dim path As String
    Public Name As String
    Public channelList As New ChannelClass
    ''' <summary>
    ''' When True, outputDMX sends an all-zero buffer to every address instead of running the
    ''' profile.
    ''' </summary>
    Public bDisposing As Boolean = False
    Dim count As Integer
    Public isPython As Boolean = False
    Dim pyEngine As ScriptEngine = Nothing
    Dim pyRuntime As ScriptRuntime = Nothing
    Dim pyScope As ScriptScope = Nothing
    ''' <summary>
    ''' Holds the last code compiled by CompileSourceAndExecute; after construction that is
    ''' "modifyAttributes()", which outputDMX runs again on every frame.
    ''' </summary>
    Public compiled As CompiledCode
    Public invertPan As Boolean
    Public invertTilt As Boolean

    'Node Stuff
    Public ProfileNodes As ProfileNodeContainer

    ''' <summary>
    ''' Once True, outputDMX does nothing, so one failure silences the fixture until the flag is
    ''' cleared.
    ''' </summary>
    Public profileFailed As Boolean = False

    ''' <summary>
    ''' Same values the file constructor exposes to scripts as primaryCategory, shapeCategory,
    ''' imageCategory and systemCategory.
    ''' </summary>
    Public Const PrimaryCategory As AttributeRegistry.AttributeCategory = AttributeRegistry.AttributeCategory.Primary
    Public Const ShapeCategory As AttributeRegistry.AttributeCategory = AttributeRegistry.AttributeCategory.Shape
    Public Const ImageCategory As AttributeRegistry.AttributeCategory = AttributeRegistry.AttributeCategory.Image
    Public Const SystemCategory As AttributeRegistry.AttributeCategory = AttributeRegistry.AttributeCategory.System

    ''' <summary>
    ''' When False, outputDMX sends nothing; in script mode it also skips running the script.
    ''' </summary>
    Public Property isPatched As Boolean
        Get
            Return patched
        End Get
        Set(ByVal value As Boolean)
            patched = value
        End Set
    End Property

    'Thread Safe PreEffect Value
    Private modifierCleared As Boolean = False
    ''' <summary>
    ''' Returns the raw input value, read before modifiers, submasters or inversion have been
    ''' applied.
    ''' </summary>
    Public Function getPreEffectValue(ByVal attr As Integer) As Integer
        SyncLock syncObject
            Return inAttributes.getAttribute(attr).value
        End SyncLock
    End Function


    'Add an address to the list, avoid binding readonly values
    Public Sub addAddress(ByVal addr As Output.UniverseAddress)
        addressList.Add(addr)
    End Sub

    'Return the address
    Public Function getAddress() As Integer
        ' Only the first address is reported, and 0 when none are set.
        If addressList.Count > 0 Then
            Return addressList(0).Address
        End If
        Return 0
    End Function

    Public Function getUniverse() As Integer
        If addressList.Count > 0 Then
            Return addressList(0).Universe
        End If
        Return 0
    End Function

    'Set address list
    Public Sub setAddressList(ByVal lst As List(Of Output.UniverseAddress))
        ' Keeps the caller's list object itself, so later changes to that list also change where
        ' outputDMX sends data.
        addressList = lst
    End Sub


    'Return list of addresses
    Public Function getAddressList() As List(Of Output.UniverseAddress)
        Return addressList
    End Function

    'Set submasters
    Public Sub setSubmasters(ByVal subs As List(Of Integer))
        ' attr refers to the same object as Attributes, so writes through either name change the
        ' live values.
        Dim attr As effectAttributes = Attributes
        Dim subVal As Integer = 0
        ' Takes the highest submaster. An empty list leaves subVal at 0, which can never raise
        ' intensity.
        For i As Integer = 0 To subs.Count - 1
            If subs(i) > subVal Then
                subVal = subs(i)
            End If
        Next

        ' Intensity is only raised, never lowered: 20000 with subs {10000, 30000} becomes 30000,
        ' while 40000 stays 40000.
        If attr.getAttribute(AttributeRegistry.getIndex("Intensity")).value < subVal Then
            Attributes.getAttribute(AttributeRegistry.getIndex("Intensity")).value = subVal
        End If
        'if output is offline, max it out
        If Not IsNothing(dmxOut) Then
            ' A master below 1.0 scales the result, so 30000 with a master of 0.5 gives 15000; a
            ' master of 1.0 or more leaves it unchanged.
            If dmxOut.Master < 1.0 Then
                attr.getAttribute(AttributeRegistry.getIndex("Intensity")).value = attr.getAttribute(AttributeRegistry.getIndex("Intensity")).value * dmxOut.Master
            End If
        End If
        attr = Nothing
    End Sub

    'Set effect modifier
    Public Sub setModifier(ByVal attr As effectAttributes)
        ' Rewrites every entry of Attributes from inAttributes, using the same index i for both,
        ' which depends on both being built from the same typeList.
        Dim setAttr = Attributes

        For i As Integer = 0 To Attributes.getAttributeCount() - 1
            Dim b As Boolean = False
            For q As Integer = 0 To attr.getAttributeCount() - 1
                ' The first modifier entry of the same type wins. Add mode sums and clamps: 40000
                ' + 30000 gives 65535. Any other mode takes the higher value: input 100 against
                ' 500 gives 500.
                If setAttr.getAttributeByIndex(i).type = attr.getAttributeByIndex(q).type Then
                    If attr.getAttributeByIndex(q).blendingMode = effectAttributeData.blendMode.add Then
                        setAttr.getAttributeByIndex(i).value = intSafe(inAttributes.getAttributeByIndex(i).value + attr.getAttributeByIndex(q).value)
                    Else
                        If inAttributes.getAttributeByIndex(i).value > attr.getAttributeByIndex(q).value Then
                            setAttr.getAttributeByIndex(i).value = inAttributes.getAttributeByIndex(i).value
                        Else
                            setAttr.getAttributeByIndex(i).value = attr.getAttributeByIndex(q).value
                        End If
                    End If
                    b = True
                    Exit For
                End If
            Next
            ' Attributes with no matching modifier entry pass the input through unchanged.
            If Not b Then
                setAttr.getAttributeByIndex(i).value = inAttributes.getAttributeByIndex(i).value
            End If
        Next

        ' Inversion is applied to the final blended value, so 10000 becomes 55535.
        If invertPan Then
            Dim panAttr As effectAttributeData = setAttr.getAttribute(AttributeRegistry.getIndex("Pan"))
            panAttr.value = (65535 - panAttr.value)
        End If

        If invertTilt Then
            Dim tiltAttr As effectAttributeData = setAttr.getAttribute(AttributeRegistry.getIndex("Tilt"))
            tiltAttr.value = (65535 - tiltAttr.value)
        End If

        setAttr = Nothing
    End Sub

    'Unset effect modifier
    Public Sub clearModifier()
        ' Copies every input straight into Attributes without blending, then applies the same pan
        ' and tilt inversion as setModifier.
        Dim setAttr = Attributes

        For i As Integer = 0 To setAttr.getAttributeCount() - 1
            setAttr.getAttributeByIndex(i).value = inAttributes.getAttributeByIndex(i).value
        Next

        If invertPan Then
            Dim panAttr As effectAttributeData = setAttr.getAttribute(AttributeRegistry.getIndex("Pan"))
            panAttr.value = (65535 - panAttr.value)
        End If

        If invertTilt Then
            Dim tiltAttr As effectAttributeData = setAttr.getAttribute(AttributeRegistry.getIndex("Tilt"))
            tiltAttr.value = (65535 - tiltAttr.value)
        End If

        setAttr = Nothing
    End Sub

    'Override Attributes
    Public Sub setOverride(ByVal attr As AttributeList)
        ' Matches entries by position, not by type, so attr must use the same index order as
        ' inAttributes. Entries without overrideEnabled keep their current input.
        SyncLock syncObject
            Dim setAttr = inAttributes
            For i As Integer = 0 To attr.getAttributeCount() - 1
                If attr.getAttributeByIndex(i).overrideEnabled Then
                    setAttr.getAttributeByIndex(i).value = attr.getAttributeByIndex(i).value
                End If
            Next

            setAttr = Nothing
        End SyncLock
    End Sub

    ''' <summary>
    ''' Clamps a blended value to the 16-bit range 0..65535.
    ''' </summary>
    Private Function intSafe(ByVal value As Integer) As Integer
        If value > UInt16.MaxValue Then
            value = UInt16.MaxValue
        ElseIf value < 0 Then
            value = 0
        End If
        Return value
    End Function

    'ATTRIBUTES
    Dim patched As Boolean = True

    ''' <summary>
    ''' Load from File
    ''' </summary>
    ''' <param name="out">Output Reference</param>
    ''' <param name="strPath">Profile Path</param>
    Public Sub New(ByVal out As Output, ByVal strPath As String)
        ' Any exception in loading only sets profileFailed; the caller must check that flag.
        Try
            Dim a As String = ""

            ' ".prf" anywhere in the path selects script mode; every other path is loaded as a
            ' node file.
            If strPath.Contains(".prf") Then
                a = "prf"
            End If

            ' Name is the last backslash-separated segment cut at its first dot, so
            ' "Profiles\Spot.v2.prf" gives "Spot".
            Name = strPath.Split("\")(strPath.Split("\").Count - 1).Split(".")(0)
            dmxOut = out
            path = strPath
            ' strPath is relative and is checked under Common.App_Data.
            If Not My.Computer.FileSystem.FileExists(Common.App_Data & strPath) Then
                profileFailed = True
                Exit Sub
            End If

            If a = "prf" Then
                isPython = True

                ' pyEngine is always Nothing for a new instance, so this block runs whenever
                ' script mode is chosen.
                If pyEngine Is Nothing Then
                    pyEngine = Python.CreateEngine()

                    pyScope = pyEngine.CreateScope()
                    pyScope.SetVariable("channels", channelList)
                    pyScope.SetVariable("Profile", Me)
                    pyScope.SetVariable("attributes", Attributes)
                    pyScope.SetVariable("defaults", defaults)
                    pyScope.SetVariable("primaryCategory", AttributeRegistry.AttributeCategory.Primary)
                    pyScope.SetVariable("shapeCategory", AttributeRegistry.AttributeCategory.Shape)
                    pyScope.SetVariable("imageCategory", AttributeRegistry.AttributeCategory.Image)
                    pyScope.SetVariable("systemCategory", AttributeRegistry.AttributeCategory.System)

                    'expecting name as python file
                    Dim strCommand1 As String = My.Computer.FileSystem.ReadAllText(Common.App_Data & strPath)
                    ' Running the whole file defines its functions. initialize() is then expected
                    ' to register attributes on Attributes before typeList is read from it.
                    CompileSourceAndExecute(strCommand1)

                    CompileSourceAndExecute("initialize()")
                    typeList = Attributes.getTypeList

                    ' The input and default sets are rebuilt to match the registered types, and
                    ' the script's "defaults" name is pointed at the new object.
                    inAttributes = New effectAttributes(typeList)
                    defaults = New effectAttributes(typeList)
                    pyScope.SetVariable("defaults", defaults)

                    ' Baseline defaults: intensity off, full red, green and blue, and pan and tilt
                    ' at the midpoint 32767.
                    defaults.getAttribute(AttributeRegistry.getIndex("Intensity")).value = 0
                    defaults.getAttribute(AttributeRegistry.getIndex("Color Red")).value = 65535
                    defaults.getAttribute(AttributeRegistry.getIndex("Color Green")).value = 65535
                    defaults.getAttribute(AttributeRegistry.getIndex("Color Blue")).value = 65535
                    defaults.getAttribute(AttributeRegistry.getIndex("Pan")).value = 32767
                    defaults.getAttribute(AttributeRegistry.getIndex("Tilt")).value = 32767

                    ' Compiled last, so this call becomes the per-frame code that outputDMX
                    ' executes.
                    CompileSourceAndExecute("modifyAttributes()")
                End If
            Else
                ProfileNodes = New ProfileNodeContainer
                ProfileNodes.loadNodes(strPath)
                ProfileNodes.setAttributes(Attributes)
                typeList = Attributes.getTypeList

                inAttributes = New effectAttributes(typeList)
                defaults = New effectAttributes(typeList)

                ' The value count is taken before Execute, and Execute runs once so that
                ' getDefaults can report values.
                channelCount = ProfileNodes.outputNode.getValues().Count
                ProfileNodes.Execute()
                Dim vals As DefaultsNode.NameValue() = ProfileNodes.getDefaults()

                defaults.getAttribute(AttributeRegistry.getIndex("Intensity")).value = 0
                defaults.getAttribute(AttributeRegistry.getIndex("Color Red")).value = 65535
                defaults.getAttribute(AttributeRegistry.getIndex("Color Green")).value = 65535
                defaults.getAttribute(AttributeRegistry.getIndex("Color Blue")).value = 65535
                defaults.getAttribute(AttributeRegistry.getIndex("Pan")).value = 32767
                defaults.getAttribute(AttributeRegistry.getIndex("Tilt")).value = 32767

                ' Named values from the node graph override the baseline defaults.
                If Not IsNothing(vals) Then
                    For i As Integer = 0 To vals.Count - 1
                        defaults.getAttribute(AttributeRegistry.getIndex(vals(i).name)).value = vals(i).value
                    Next
                End If
            End If

        Catch
            profileFailed = True
        End Try
    End Sub

    ''' <summary>
    ''' Initialize from Program
    ''' </summary>
    ''' <param name="out">Output Reference</param>
    ''' <param name="ProfileNodes">Profile Nodes List</param>
    Public Sub New(ByVal out As Output, ByVal ProfileNodes As ProfileNodeContainer)
        ' Builds a profile from an existing node container instead of from a file; no script
        ' engine is created in this path.
        Me.ProfileNodes = ProfileNodes
        dmxOut = out

        Try
            ProfileNodes.setAttributes(Attributes)
            typeList = Attributes.getTypeList

            inAttributes = New effectAttributes(typeList)
            defaults = New effectAttributes(typeList)

            ' A container without an output node leaves channelCount at 0 and skips the first
            ' execution.
            If Not IsNothing(ProfileNodes.outputNode) Then
                channelCount = ProfileNodes.outputNode.getValues().Count
                ProfileNodes.Execute()
            End If
            Dim vals As DefaultsNode.NameValue() = ProfileNodes.getDefaults()

            defaults.getAttribute(AttributeRegistry.getIndex("Intensity")).value = 0
            defaults.getAttribute(AttributeRegistry.getIndex("Color Red")).value = 65535
            defaults.getAttribute(AttributeRegistry.getIndex("Color Green")).value = 65535
            defaults.getAttribute(AttributeRegistry.getIndex("Color Blue")).value = 65535
            defaults.getAttribute(AttributeRegistry.getIndex("Pan")).value = 32767
            defaults.getAttribute(AttributeRegistry.getIndex("Tilt")).value = 32767

            If Not IsNothing(vals) Then
                For i As Integer = 0 To vals.Count - 1
                    defaults.getAttribute(AttributeRegistry.getIndex(vals(i).name)).value = vals(i).value
                Next
            End If

            ' Set explicitly so that success is recorded only when every step above has completed.
            profileFailed = False
        Catch
            profileFailed = True
        End Try
    End Sub

    Private Sub CompileSourceAndExecute(ByVal code As String)
        Try
            ' A compile or runtime error is printed to the console with its first script stack
            ' frame and marks the profile failed; it is not rethrown, so the constructor carries
            ' on.
            Dim sourceUnit As ScriptSource = pyEngine.CreateScriptSourceFromString(code, SourceCodeKind.AutoDetect)
            compiled = sourceUnit.Compile()
            compiled.Execute(pyScope)
        Catch e As Exception
            Dim frames() As Microsoft.Scripting.Runtime.DynamicStackFrame = IronPython.Runtime.Operations.PythonOps.GetDynamicStackFrames(e)

            Console.WriteLine(e.Message)
            If frames IsNot Nothing AndAlso frames.Length > 0 Then Console.WriteLine(frames(0))
            profileFailed = True
        End Try

    End Sub

    ''' <summary>
    ''' Set Path
    ''' </summary>
    Public Sub setPath(ByVal strPath As String)
        path = strPath
    End Sub

    ''' <summary>
    ''' Get Path
    ''' </summary>
    Public Function getPath() As String
        Return path
    End Function

    ''' <summary>
    ''' Get attribute data including invert settings
    ''' </summary>
    Public Function getAttributeData() As effectAttributes
        SyncLock syncObject
            ' Works on a clone under the lock, so the returned copy is inverted without touching
            ' the live values.
            Dim attr As effectAttributes = Attributes.Clone()

            If invertPan Then
                Dim panIndex As Integer = AttributeRegistry.getIndex("Pan")
                attr.getAttribute(panIndex).value = (65535 - attr.getAttribute(panIndex).value)
            End If

            If invertTilt Then
                Dim tiltIndex As Integer = AttributeRegistry.getIndex("Tilt")
                attr.getAttribute(tiltIndex).value = (65535 - attr.getAttribute(tiltIndex).value)
            End If

            Return attr
        End SyncLock
    End Function

    ''' <summary>
    ''' Output DMX to universe address
    ''' </summary>
    Public Sub outputDMX()
        If bDisposing Then
            ' VB array bounds are inclusive, so the zero buffer holds channelCount + 1 bytes.
            Dim dmx(channelCount) As Byte
            For Each addr As Output.UniverseAddress In addressList
                If Not IsNothing(dmxOut) Then dmxOut.setDMX(dmx, addr.Address, addr.Universe)
            Next
            Exit Sub
        End If

        If profileFailed Then
            Exit Sub
        End If
        Try
            If isPython Then
                ' In script mode, being unpatched skips both running the script and sending
                ' output; in node mode the nodes still run every frame but nothing is sent.
                If patched Then
                    compiled.Execute(pyScope)

                    For Each addr As Output.UniverseAddress In addressList
                        ' The script is expected to fill channelList with setValue during
                        ' modifyAttributes().
                        dmxOut.setDMX(channelList.getValues, addr.Address, addr.Universe)
                    Next
                End If
            Else
                ProfileNodes.Execute()
                'Output DMX
                If patched Then
                    For Each addr As Output.UniverseAddress In addressList
                        dmxOut.setDMX(ProfileNodes.getValues, addr.Address, addr.Universe)
                    Next
                End If
            End If
        Catch ex As Exception
            ' A failure during output stops all later frames through profileFailed and is logged.
            profileFailed = True
            Log.logError(ex.Message, ex.StackTrace)
        End Try
    End Sub

    'Lock thread
    Private syncObject As New Object

    Public Sub setAttribute(ByVal attr As Integer, ByVal value As Integer)
        SyncLock syncObject
            inAttributes.getAttribute(attr).value = value
        End SyncLock
    End Sub

    ''' <summary>
    ''' Copies by position, so attr must share inAttributes' index order and must not hold more
    ''' entries than it.
    ''' </summary>
    Public Sub setAttributes(ByVal attr As AttributeList)
        SyncLock syncObject
            For i As Integer = 0 To attr.getAttributeCount - 1
                inAttributes.getAttributeByIndex(i).value = attr.getAttributeByIndex(i).value
            Next
        End SyncLock
    End Sub

End Class

''' <summary>
''' Holds the named byte channels that a script adds and sets.
''' </summary>
Public Class ChannelClass
    Public Structure channelPair
        Dim Name As String
        Dim Value As Byte
    End Structure
    Dim channelList As New List(Of channelPair)

    ''' <summary>
    ''' A new channel starts at value 0, which is the default Byte.
    ''' </summary>
    Public Sub add(ByVal name As String)
        Dim ch As channelPair
        ch.Name = name
        channelList.Add(ch)
    End Sub

    ''' <summary>
    ''' channelPair is a structure, so the list returns a copy; it is changed and then written back.
    ''' An index past the end throws, which outputDMX catches and reports as a profile failure.
    ''' </summary>
    Public Sub setValue(ByVal channel As Integer, ByVal value As Integer)
        If channelList.Count > 0 Then
            Dim set1 As channelPair = channelList.Item(channel)
            set1.Value = value
            channelList.Item(channel) = set1
        End If
    End Sub

    Public Function getValues() As Byte()
        ' An empty list gives a zero-length array, because the upper bound is -1.
        Dim a(channelList.Count - 1) As Byte

        For i As Integer = 0 To channelList.Count - 1
            a(i) = channelList.Item(i).Value
        Next

        Return a
    End Function
End Class
