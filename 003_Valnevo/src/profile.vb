' A profile turns one fixture's attribute values into DMX channel data and writes that data to
' each address it is patched to. It is built either from a ".prf" file, which runs as an
' IronPython script in its own scope, or from a profileNodeContainer, which is loaded from a file
' or passed in. Callers write raw values into the pre-effect set through setAttribute,
' setAttributes or setOverride. setModifier or clearModifier then copies those values into the
' public Attributes, blending in an effect and inverting pan and tilt, and outputDMX runs the
' script or nodes and sends the channels. An exception while building or outputting sets
' profileFailed, after which outputDMX stops running the profile.
Imports Microsoft.Scripting.Hosting
Imports IronPython.Hosting
Imports System.Threading.SynchronizationLockException
''' <summary>
''' An object containing all information needed to execute a single DMX profile for a single fixture/group/effect.
''' Profiles have two different types.
''' 1. Pascal - Older, hard-written profiles. Fast, efficient, and predictable. No longer developed.
''' 2. Python -  Script-based profiles. Scripted with IronPython, slower but MUCH more powerful than older profiles.  Pleasant to work with.
''' </summary>
''' <remarks></remarks>
Public Class profile

    ''' <summary>
    ''' Pre-effect values, written under syncObject. setModifier and clearModifier read it by
    ''' position, so it must list attributes in the same order as Attributes, which is why both
    ''' constructors rebuild it from typeList.
    ''' </summary>
    Private inAttributes As New effectAttributes(New List(Of Integer))
    ''' <summary>
    ''' Output values after modifiers. The script sees this object as "attributes", and node
    ''' profiles bind it through setAttributes, so its type list defines typeList.
    ''' </summary>
    Public Attributes As New effectAttributes(New List(Of Integer))
    Public defaults As New effectAttributes(New List(Of Integer))
    Public typeList As New List(Of Integer)

    ''' <summary>
    ''' Set only when a node output exists. It sizes the zero buffer that outputDMX sends while
    ''' disposing, so it stays 0 for script profiles.
    ''' </summary>
    Public channelCount As Integer

    Public dmxOut As output

    Private startAddress As Integer

    ''' <summary>
    ''' The first entry is what getAddress and getUniverse report. Every entry receives a full copy
    ''' of the channel data.
    ''' </summary>
    Private addressList As New List(Of output.UniverseAddress)

    Private path As String

    Public Name As String
    Public channelList As New ChannelClass


    ''' <summary>
    ''' While true, outputDMX sends zeros instead of running the profile.
    ''' </summary>
    Public bDisposing As Boolean = False

    Private count As Integer

    Public isPython As Boolean = False
    Private pyEngine As ScriptEngine = Nothing
    Private pyRuntime As ScriptRuntime = Nothing
    Private pyScope As ScriptScope = Nothing

    ''' <summary>
    ''' Holds the last code compiled by CompileSourceAndExecute. After construction this is the
    ''' modifyAttributes() call, which outputDMX re-executes every frame.
    ''' </summary>
    Public compiled As CompiledCode

    ' A profile to be run by the profile interpreter.

    Public invertPan As Boolean
    Public invertTilt As Boolean
    Public ProfileNodes As profileNodeContainer

    ''' <summary>
    ''' Once true, outputDMX skips both the script and the nodes; only the constructors set it back
    ''' to False.
    ''' </summary>
    Public profileFailed As Boolean = False

    Public Const PrimaryCategory As AttributeRegistry.AttributeCategory = AttributeRegistry.AttributeCategory.Primary
    Public Const ShapeCategory As AttributeRegistry.AttributeCategory = AttributeRegistry.AttributeCategory.Shape
    Public Const ImageCategory As AttributeRegistry.AttributeCategory = AttributeRegistry.AttributeCategory.Image
    Public Const SystemCategory As AttributeRegistry.AttributeCategory = AttributeRegistry.AttributeCategory.System


    ' If the profile is patched. If not, don't write to universes.
    Private patched As Boolean = True
    ''' <summary>
    ''' When false, script profiles are not executed at all, while node profiles still execute but
    ''' send nothing.
    ''' </summary>
    Public Property isPatched() As Boolean
        Set(ByVal value As Boolean)
            patched = value
        End Set
        Get
            Return patched
        End Get
    End Property

    ' Returns attribute data before modifiers
    Public Function getPreEffectValue(ByVal attr As Integer) As Integer
        ' The lock keeps this read from overlapping the setters that write inAttributes.
        SyncLock syncObject

            Return inAttributes.getAttribute(attr).value
        End SyncLock
    End Function

    ' Adds an address to the address list. 
    Public Sub addAddress(ByVal addr As output.UniverseAddress)
        addressList.Add(addr)
    End Sub

    ' Returns the fixture's start address, for now.
    Public Function getAddress() As Integer

        ' An unpatched profile, with an empty list, reports address 0, and getUniverse likewise
        ' reports universe 0.
        If (addressList.Count > 0) Then
            Return addressList.Item(0).Address
        Else
            Return 0
        End If

    End Function

    Public Function getUniverse() As Integer
        If addressList.Count > 0 Then
            Return addressList.Item(0).Universe
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Keeps the caller's list itself rather than a copy, so later changes to that list affect the
    ''' addresses outputDMX writes to.
    ''' </summary>
    Public Sub setAddressList(ByVal lst As List(Of output.UniverseAddress))
        addressList = lst
    End Sub

    Public Function getAddressList() As List(Of output.UniverseAddress)
        Return addressList
    End Function

    ' Sets submaster levels
    Public Sub setSubmasters(ByVal subs As List(Of Integer))
        ' lev starts at 0, so an empty list never raises the intensity.
        Dim lev As Integer = 0
        Dim outAtr = Attributes

        ' Choose highest level submaster
        For i = 0 To subs.Count - 1
            ' For example, submasters {10, 200, 50} give lev 200.
            If subs.Item(i) > lev Then lev = subs.Item(i)
        Next

        ' If we have a level, choose it if it's greater than the profile's current level
        If outAtr.getAttribute(AttributeRegistry.getIndex("Intensity")).value < lev Then
            ' Raises the intensity only. With lev 200, an intensity of 120 becomes 200, while 250
            ' stays 250.
            Attributes.getAttribute(AttributeRegistry.getIndex("Intensity")).value = lev
        End If
    End Sub

    ' Apply modifiers to the effect before output
    Public Sub setModifier(ByVal attr As effectAttributes)

        Dim temp As Boolean
        ' attrOut is the same object as Attributes, so these writes go straight to output.
        Dim attrOut = Attributes

        ' Iterate through all attributes to write
        For i = 0 To Attributes.getAttributeCount - 1

            ' temp records whether any effect attribute matched the output attribute at position
            ' i.
            temp = False

            ' For every member of the effect's attributes
            For i2 = 0 To attr.getAttributeCount - 1
                ' If the types of attributes match, modifiy,
                If attrOut.getAttributeByIndex(i).type = attr.getAttributeByIndex(i2).type Then

                    ' Modify by blending mode
                    If attr.getAttributeByIndex(i2).blendingMode = effectAttributeData.blendMode.add Then
                        ' Add mode sums the pre-effect and effect values, clamped by intSafe;
                        ' 60000 + 10000 gives 65535.
                        attrOut.getAttributeByIndex(i).value = Me.intSafe(inAttributes.getAttributeByIndex(i).value + attr.getAttributeByIndex(i2).value)
                    Else

                        ' If it's a highest-takes-precedence attribute, act accordingly
                        If inAttributes.getAttributeByIndex(i).value > attr.getAttributeByIndex(i2).value Then
                            ' Otherwise the higher value wins: a pre-effect 300 against an effect
                            ' 500 yields 500.
                            attrOut.getAttributeByIndex(i).value = inAttributes.getAttributeByIndex(i).value
                        Else
                            attrOut.getAttributeByIndex(i).value = attr.getAttributeByIndex(i2).value
                        End If

                    End If

                    temp = True
                    ' Only the first effect attribute of a matching type is applied.
                    Exit For

                End If
            Next

            ' If attribute was not modified with an attribute from this effect, use its unmodified value.
            If Not temp Then
                ' Attributes the effect lacks fall back to their pre-effect value, so a previous
                ' effect's result does not linger.
                attrOut.getAttributeByIndex(i).value = inAttributes.getAttributeByIndex(i).value
            End If

        Next

        If invertPan Then
            Dim temp1 = attrOut.getAttribute(AttributeRegistry.getIndex("Pan"))
            ' Maps 0 to 65535 and 32767 to 32768. Because values are recopied from inAttributes on
            ' each call, the inversion never accumulates.
            temp1.value = 65535 - temp1.value
        End If

        If invertTilt Then
            Dim temp2 = attrOut.getAttribute(AttributeRegistry.getIndex("Tilt"))
            temp2.value = 65535 - temp2.value
        End If

    End Sub

    ' clears effect antimators
    Dim modifierCleared As Boolean = False
    ''' <summary>
    ''' Restores every output value from inAttributes by position, applying the same pan and tilt
    ''' inversion as setModifier.
    ''' </summary>
    Public Sub clearModifier()

        Dim effOut = Attributes
        For i = 0 To effOut.getAttributeCount - 1
            effOut.getAttributeByIndex(i).value = inAttributes.getAttributeByIndex(i).value
        Next

        If invertPan Then
            Dim temp1 = effOut.getAttribute(AttributeRegistry.getIndex("Pan"))
            temp1.value = 65535 - temp1.value
        End If

        If invertTilt Then
            Dim temp2 = effOut.getAttribute(AttributeRegistry.getIndex("Tilt"))
            temp2.value = 65535 - temp2.value
        End If

    End Sub

    ''' <summary>
    ''' Copies only entries with overrideEnabled, pairing position i in attr with position i in
    ''' inAttributes.
    ''' </summary>
    Public Sub setOverride(ByVal attr As AttributeList)
        SyncLock syncObject
            Dim ein = inAttributes
            For i = 0 To attr.getAttributeCount - 1
                If attr.getAttributeByIndex(i).overrideEnabled Then
                    ein.getAttributeByIndex(i).value = attr.getAttributeByIndex(i).value
                End If
            Next
        End SyncLock

    End Sub

    ''' <summary>
    ''' Clamps to the 16-bit range 0..65535, so -5 becomes 0 and 70000 becomes 65535.
    ''' </summary>
    Private Function intSafe(ByVal value As Integer) As Integer
        If value > 65535 Then value = 65535 : Return value
        If value < 0 Then value = 0 : Return value
        Return value
    End Function

    Public Sub New(ByVal out As output, ByVal strPath As String)
        Try
        Dim strType As String = ""
        ' The path counts as a script profile if ".prf" appears anywhere in it, not only at the
        ' end.
        If strPath.Contains(".prf") Then
            strType = "prf"
        End If

        ' Name is the last backslash segment up to its first dot, so "fixtures\Spot.v2.prf" gives
        ' "Spot".
        Name = strPath.Split("\")(strPath.Split("\").Count - 1).Split(".")(0)
        dmxOut = out
        path = strPath

        ' A missing file sets profileFailed and returns without throwing.
        If Not My.Computer.FileSystem.FileExists(common.App_Data & strPath) Then
            profileFailed = True
            Exit Sub
        End If

        If strType = "prf" Then

            isPython = True

            ' pyEngine is always Nothing in a new object, so this block always runs for script
            ' profiles.
            If pyEngine Is Nothing Then
                pyEngine = Python.CreateEngine()
                pyScope = pyEngine.CreateScope()

                ' These variables are bound before the script runs, so its top-level code and
                ' initialize() can fill channels and attributes.
                pyScope.SetVariable("channels", channelList)
                pyScope.SetVariable("Profile", Me)
                pyScope.SetVariable("attributes", Attributes)
                pyScope.SetVariable("defaults", defaults)
                pyScope.SetVariable("primaryCategory", AttributeRegistry.AttributeCategory.Primary)
                pyScope.SetVariable("shapeCategory", AttributeRegistry.AttributeCategory.Shape)
                pyScope.SetVariable("imageCategory", AttributeRegistry.AttributeCategory.Image)
                pyScope.SetVariable("systemCategory", AttributeRegistry.AttributeCategory.System)


                ' Load profile:
                ' Set variables...
                ' Execute profile (which should add attributes and channels.
                ' do stuff.

                Dim code As String = My.Computer.FileSystem.ReadAllText(common.App_Data & strPath)
                ' The source must run first so that it defines initialize().
                ' CompileSourceAndExecute rethrows on error, and the outer Catch then marks the
                ' profile failed.
                CompileSourceAndExecute(code)

                CompileSourceAndExecute("initialize()")

                ' The type list is read only after initialize(), so inAttributes and defaults
                ' match the attributes the script added.
                typeList = Attributes.getTypeList
                inAttributes = New effectAttributes(typeList)
                defaults = New effectAttributes(typeList)
                ' defaults is now a new object, so the scope is rebound; otherwise the script
                ' would keep seeing the earlier empty one.
                pyScope.SetVariable("defaults", defaults)

                ' Set defaults for common attributes.
                defaults.getAttribute(AttributeRegistry.getIndex("Intensity")).value = 0
                defaults.getAttribute(AttributeRegistry.getIndex("Color Red")).value = 65535
                defaults.getAttribute(AttributeRegistry.getIndex("Color Green")).value = 65535
                defaults.getAttribute(AttributeRegistry.getIndex("Color Blue")).value = 65535
                defaults.getAttribute(AttributeRegistry.getIndex("Pan")).value = 32767
                ' After these defaults, modifyAttributes() runs once. That leaves it in compiled,
                ' where outputDMX re-executes it.
                defaults.getAttribute(AttributeRegistry.getIndex("Tilt")).value = 32767

                ' Do this once, then call it to make sure it's OK.
                CompileSourceAndExecute("modifyAttributes()")

            End If

        Else
            ProfileNodes = New profileNodeContainer()
            ProfileNodes.loadNodes(strPath)
            ProfileNodes.setAttributes(Attributes)

            typeList = Attributes.getTypeList

            inAttributes = New effectAttributes(typeList)
            defaults = New effectAttributes(typeList)

            ' The channel count is taken from the output node's values before the first execute.
            channelCount = ProfileNodes.outputNode.getValues().Count

            ' This first execute can throw, and the outer Catch then marks the profile failed.
            ProfileNodes.execute()

            Dim defaultvalues() As defaultsNode.NameValue = ProfileNodes.getDefaults

            defaults.getAttribute(AttributeRegistry.getIndex("Intensity")).value = 0
            defaults.getAttribute(AttributeRegistry.getIndex("Color Red")).value = 65535
            defaults.getAttribute(AttributeRegistry.getIndex("Color Green")).value = 65535
            defaults.getAttribute(AttributeRegistry.getIndex("Color Blue")).value = 65535
            defaults.getAttribute(AttributeRegistry.getIndex("Pan")).value = 32767
            defaults.getAttribute(AttributeRegistry.getIndex("Tilt")).value = 32767

            ' Defaults read from the profile are applied after the fixed ones, so they override
            ' them by attribute name.
            If Not IsNothing(defaultvalues) Then
                For i = 0 To defaultvalues.Count - 1
                    defaults.getAttribute(AttributeRegistry.getIndex(defaultvalues(i).name)).value = defaultvalues(i).value
                Next
            End If

        End If

            profileFailed = False


        Catch ex As Exception
            profileFailed = True
        End Try
    End Sub

    ''' <summary>
    ''' This constructor takes no path, so Name and path stay unset. With no outputNode,
    ''' channelCount stays 0 and the nodes are not executed here.
    ''' </summary>
    Public Sub New(ByVal out As output, ByVal ProfileNodes As profileNodeContainer)
        Me.ProfileNodes = ProfileNodes
        dmxOut = out
        Try
            ProfileNodes.setAttributes(Attributes)

            typeList = Attributes.getTypeList

            inAttributes = New effectAttributes(typeList)
            defaults = New effectAttributes(typeList)

            If Not IsNothing(ProfileNodes.outputNode) Then

                channelCount = ProfileNodes.outputNode.getValues().Count

                ProfileNodes.execute()
            End If


            Dim defaultvalues() As defaultsNode.NameValue = ProfileNodes.getDefaults

            defaults.getAttribute(AttributeRegistry.getIndex("Intensity")).value = 0
            defaults.getAttribute(AttributeRegistry.getIndex("Color Red")).value = 65535
            defaults.getAttribute(AttributeRegistry.getIndex("Color Green")).value = 65535
            defaults.getAttribute(AttributeRegistry.getIndex("Color Blue")).value = 65535
            defaults.getAttribute(AttributeRegistry.getIndex("Pan")).value = 32767
            defaults.getAttribute(AttributeRegistry.getIndex("Tilt")).value = 32767

            If Not IsNothing(defaultvalues) Then
                For i = 0 To defaultvalues.Count - 1
                    defaults.getAttribute(AttributeRegistry.getIndex(defaultvalues(i).name)).value = defaultvalues(i).value
                Next
            End If

            profileFailed = False

        Catch ex As Exception
            profileFailed = True
        End Try

    End Sub

    Private Sub CompileSourceAndExecute(ByVal code As String)
        Try
            ' AutoDetect lets the same method run both whole source files and single calls such as
            ' "initialize()".
            Dim src As ScriptSource = pyEngine.CreateScriptSourceFromString(code, Microsoft.Scripting.SourceCodeKind.AutoDetect)
            compiled = src.Compile()
            compiled.Execute(pyScope)
        Catch e As Exception
            Dim x = IronPython.Runtime.Operations.PythonOps.GetDynamicStackFrames(e)
            Console.WriteLine(e.Message)
            Console.WriteLine(x(0))
            ' The failure is marked before rethrowing, so callers that catch the exception still
            ' see profileFailed.
            profileFailed = True
            Throw
        End Try
    End Sub

    Public Sub setPath(ByVal strPath As String)
        path = strPath
    End Sub

    Public Function getPath() As String
        Return path
    End Function

    ' Returns the profile's attribute data
    Public Function getAttributeData() As effectAttributes
        ' Cloning under the lock gives the caller a snapshot that later writes do not change.
        SyncLock syncObject

            getAttributeData = Attributes.Clone()

            ' This is a workaround
            If invertPan Then
                Dim temp1 = AttributeRegistry.getIndex("Pan")
                ' The clone undoes the inversion applied by setModifier, so callers get the
                ' uninverted value. A stored 15535 is returned as 50000.
                getAttributeData.getAttribute(temp1).value = 65535 - getAttributeData.getAttribute(temp1).value
            End If

            If invertTilt Then
                Dim temp2 = AttributeRegistry.getIndex("Tilt")
                getAttributeData.getAttribute(temp2).value = 65535 - getAttributeData.getAttribute(temp2).value
            End If

        End SyncLock
        Return getAttributeData

    End Function

    ' Outputs the dmx profile to the assigned universe.
    Public Sub outputDMX()

        If bDisposing Then

            ' A VB array bound of channelCount yields channelCount + 1 zero bytes. These are sent
            ' to each address even when the profile is unpatched or has failed.
            Dim data(channelCount) As Byte

            For Each addr As output.UniverseAddress In addressList
                If Not IsNothing(dmxOut) Then
                    dmxOut.setDMX(data, addr.Address, addr.Universe)
                End If
            Next

        Else
            If Not profileFailed Then

                Try
                    ' Updates values, runs code, etc etc
                    If isPython Then
                        If patched Then
                            ' Re-runs the last compiled code, modifyAttributes(), and then sends
                            ' the values in channelList to each address.
                            Me.compiled.Execute(Me.pyScope)

                            For Each addr As output.UniverseAddress In addressList
                                dmxOut.setDMX(channelList.getValues, addr.Address, addr.Universe)
                            Next

                        End If

                    Else

                        ' The node graph executes whether or not the profile is patched; only the
                        ' sending depends on patched.
                        ProfileNodes.execute()

                        If patched Then
                            For Each addr As output.UniverseAddress In addressList
                                dmxOut.setDMX(ProfileNodes.getValues, addr.Address, addr.Universe)
                            Next
                        End If
                    End If

                    ' Handle exceptions.
                Catch e As Exception
                    ' A single error stops all later output from this profile until it is rebuilt;
                    ' the error is logged once.
                    profileFailed = True
                    log.logError(e.Message, e.StackTrace())
                    Exit Sub

                End Try
            End If

        End If

    End Sub

    ''' <summary>
    ''' Writes the pre-effect value. Output reflects it only after setModifier or clearModifier
    ''' copies it into Attributes.
    ''' </summary>
    Public Sub setAttribute(ByVal attr As Integer, ByVal value As Integer)
        SyncLock syncObject
            inAttributes.getAttribute(attr).value = value
        End SyncLock

    End Sub

    ''' <summary>
    ''' Copies by position, so attr must list attributes in the same order as inAttributes and must
    ''' not be longer.
    ''' </summary>
    Public Sub setAttributes(ByVal attr As AttributeList)
        SyncLock syncObject
            For i = 0 To attr.getAttributeCount - 1
                inAttributes.getAttributeByIndex(i).value = attr.getAttributeByIndex(i).value
            Next
        End SyncLock

    End Sub
    ''' <summary>
    ''' Guards writes to inAttributes and the cloning of Attributes in getAttributeData.
    ''' </summary>
    Private syncObject As New Object
End Class
