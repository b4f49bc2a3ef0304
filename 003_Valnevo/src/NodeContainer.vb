''' <summary>
''' Holds a graph of nodes that is loaded from and saved to XML text, links the nodes' pins by their
''' stored IDs, and runs the graph by processing its source nodes. Loading clears the list and calls
''' PreLoadNodes. It upgrades old pin names, then builds one concrete node per top-level element
''' from its nodeType text. Every node is added through AddNodeFromFile, which wires selection
''' events and calls the subclass's LoadNodeHandler. After that, ConnectAllPins relinks the pins and
''' processes every node once. PostLoadNodes and NodesLoaded follow. Execute, resetDebug and Dispose
''' take syncObject so they do not overlap each other.
''' </summary>
Public MustInherit Class NodeContainer

    ''' <summary>
    ''' Order matters: loadNode finds the node it just added at the end of this list, and Execute,
    ''' resetDebug and Dispose walk it by index.
    ''' </summary>
    Public Nodes As List(Of Node) = New List(Of Node)
    ''' <summary>
    ''' This one list instance is handed to every Set Variable and Get Variable node, so all
    ''' variable nodes in the container read and write the same collection.
    ''' </summary>
    Protected SharedVariables As List(Of sharedVariable) = New List(Of sharedVariable)
    ''' <summary>
    ''' The path is relative to App_Data() and is set by loadNodes. When it is empty, a format
    ''' upgrade during LoadNodesFromXML is not written back to disk.
    ''' </summary>
    Public FileName As String
    Public syncObject As New Object()

    ''' <summary>
    ''' Attached to every node on load or AddNode, and reset at the start of each Execute.
    ''' </summary>
    Public DebugEngine As New NodeDebugger()

    ''' <summary>
    ''' Kept in step by Nodes_SelectionChanged. The same list instance, not a copy, is passed out
    ''' with each SelectionChanged event.
    ''' </summary>
    Private SelectedNodes As List(Of Node) = New List(Of Node)

    ''' <summary>
    ''' Called for each node added through AddNodeFromFile, after it is in Nodes. On the loadNode
    ''' path, this happens before the node's own Load restores its saved state.
    ''' </summary>
    Protected MustOverride Sub LoadNodeHandler(nodeName As String, nodeObject As Node)

    Public Event SelectionChanged(sender As Object, e As List(Of Node))
    Public Event EditChildNodesEvent(childNodes As NodeContainer)
    Public Event NodesSaved(sender As Object, xml As String)
    Public Event NodesLoaded(sender As Object)

    Public Sub EditChildNodes(childNodes As NodeContainer)
        RaiseEvent EditChildNodesEvent(childNodes)
    End Sub

    Public Property IsIndividuallyProcessed As Boolean

    ''' <summary>
    ''' Runs after Nodes is cleared and before any XML is parsed.
    ''' </summary>
    Protected Overridable Sub PreLoadNodes()

    End Sub

    ''' <summary>
    ''' Runs after pins are linked and every node has been processed once, just before NodesLoaded
    ''' is raised.
    ''' </summary>
    Protected Overridable Sub PostLoadNodes()

    End Sub

    ''' <summary>
    ''' FileName is set even when the file does not exist. In that case the node list is left as it
    ''' was and no load events are raised.
    ''' </summary>
    Public Sub loadNodes(nodePath As String)

        FileName = nodePath

        If My.Computer.FileSystem.FileExists(App_Data() & nodePath) Then
            Dim data As String = My.Computer.FileSystem.ReadAllText(App_Data() & nodePath)
            LoadNodesFromXML(data)
        End If

    End Sub

    Public Sub LoadNodesFromXML(inXML As String)

        Try
            Nodes.Clear()
            PreLoadNodes()

            ' Finds the text between <version> and the next '<'. For example, with
            ' "<nodes><version>1.5</version>", the tag starts at 7, so versionStart is 16, the
            ' next '<' is at 19, and the substring is "1.5". If the tag is absent, IndexOf gives
            ' -1, which is why the guard below is needed.
            Dim versionStart As Integer = inXML.IndexOf("<version>") + 9
            Dim versionEnd As Integer = inXML.IndexOf("<", versionStart)
            Dim nodeVersion As Double

            If (inXML.IndexOf("<version>") > -1) Then
                ' The string is converted to Double implicitly, using the current culture. Without
                ' a version tag, nodeVersion stays 0.0, and convertNodes treats that as the oldest
                ' format.
                nodeVersion = inXML.Substring(versionStart, versionEnd - versionStart)
            End If

            inXML = convertNodes(inXML, nodeVersion)

            Dim reader As New Xml.XmlTextReader(New System.IO.StringReader(inXML))
            reader.WhitespaceHandling = Xml.WhitespaceHandling.None
            ' The two Reads move past the opening of the document so the loop starts among the
            ' root's children. A child with no recognised nodeType, such as the version element,
            ' is passed to loadNode and ignored there.
            reader.Read()

            'skip the header
            reader.Read()

            Do
                If (reader.IsStartElement) Then
                    ' ReadOuterXml returns the whole element and already advances past it, so only
                    ' non-element content needs the explicit Read below.
                    loadNode(reader.ReadOuterXml)
                Else
                    reader.Read()
                End If
            Loop Until reader.EOF

        Catch ex As Exception
            ' Nodes parsed before the error stay in the list. Clearing bConverted stops that
            ' partial graph from being saved over the file. Linking, PostLoadNodes and NodesLoaded
            ' still run.
            Log.logError(ex.Message, ex.StackTrace)
            bConverted = False
        End Try

        ConnectAllPins()
        PostLoadNodes()

        RaiseEvent NodesLoaded(Me)

        ' Writes the upgraded text back at once, so the file carries a version tag and the
        ' renaming is not repeated on the next load.
        If bConverted And Not (FileName = "") Then
            SaveNodes()
        End If

    End Sub

    ''' <summary>
    ''' Scans one node element for the text of its first nodeType child and builds the matching node
    ''' class. The node then restores its own state from the full element XML. The paste flag is
    ''' passed on unchanged to Node.Load.
    ''' </summary>
    Public Sub loadNode(inXML As String, Optional paste As Boolean = False)

        Try
            Dim reader As New Xml.XmlTextReader(New System.IO.StringReader(inXML))
            reader.WhitespaceHandling = Xml.WhitespaceHandling.None

            ' Remembers the most recent start tag, so a text value can be matched to the element
            ' that encloses it.
            Dim lastSItem As String = ""

            While reader.Read
                If reader.IsStartElement Then
                    lastSItem = reader.Name
                End If
                If reader.NodeType = Xml.XmlNodeType.Text AndAlso lastSItem = "nodeType" Then
                    Select Case reader.Value
                        Case "Attributes"
                            ' The nodeType string itself is the name given to LoadNodeHandler.
                            AddNodeFromFile(reader.Value, New AttributeNode(Me))
                        Case "Fixture Output"
                            AddNodeFromFile(reader.Value, New FixtureNode(Me))
                        Case "Fixture Defaults"
                            AddNodeFromFile(reader.Value, New DefaultsNode(Me))
                        Case "Effect Output"
                            AddNodeFromFile(reader.Value, New EffectOutputNode(Me))
                        Case "Effect Settings"
                            AddNodeFromFile(reader.Value, New EffectSettingsNode(Me))
                        Case "Effect Input"
                            AddNodeFromFile(reader.Value, New EffectInputNode(Me))
                        Case "Value"
                            AddNodeFromFile(reader.Value, New ValueNode(Me))
                        Case "Value 8 Bit"
                            AddNodeFromFile(reader.Value, New Value8BitNode(Me))
                        Case "Color"
                            AddNodeFromFile(reader.Value, New ColorNode(Me))
                        Case "Set Variable"
                            ' Variable nodes get the shared list before AddNodeFromFile, so it is
                            ' already set when LoadNodeHandler and Load run.
                            Dim svNode As New SetVariableNode(Me)
                            svNode.setVariables(SharedVariables)
                            AddNodeFromFile(reader.Value, svNode)
                        Case "Get Variable"
                            Dim gvNode As New GetVariableNode(Me)
                            gvNode.setVariables(SharedVariables)
                            AddNodeFromFile(reader.Value, gvNode)
                        Case "Sine Wave"
                            AddNodeFromFile(reader.Value, New SineWaveNode(Me))
                        Case "Circle"
                            AddNodeFromFile(reader.Value, New CircleNode(Me))
                        Case "Square"
                            AddNodeFromFile(reader.Value, New SquareNode(Me))
                        Case "Random"
                            AddNodeFromFile(reader.Value, New RandomNode(Me))
                        Case "Audio Input"
                            AddNodeFromFile(reader.Value, New AudioInputNode(Me))
                        Case "RGB to CMY"
                            AddNodeFromFile(reader.Value, New RGBtoCMYNode(Me))
                        Case "8 Bit"
                            AddNodeFromFile(reader.Value, New EightBitNode(Me))
                        Case "Coarse Fine"
                            AddNodeFromFile(reader.Value, New CoarseFineNode(Me))
                        Case "Invert"
                            AddNodeFromFile(reader.Value, New InvertNode(Me))
                        Case "Separate Colors"
                            AddNodeFromFile(reader.Value, New SeparateColorsNode(Me))
                        Case "Combine Colors"
                            AddNodeFromFile(reader.Value, New CombineColorsNode(Me))
                        Case "Add"
                            AddNodeFromFile(reader.Value, New AddNode(Me))
                        Case "Subtract"
                            AddNodeFromFile(reader.Value, New SubtractNode(Me))
                        Case "Multiply"
                            AddNodeFromFile(reader.Value, New MultiplyNode(Me))
                        Case "Divide"
                            AddNodeFromFile(reader.Value, New DivideNode(Me))
                        Case "Remainder"
                            AddNodeFromFile(reader.Value, New RemainderNode(Me))
                        Case "Round"
                            AddNodeFromFile(reader.Value, New RoundNode(Me))
                        Case "Absolute Value"
                            AddNodeFromFile(reader.Value, New AbsoluteValueNode(Me))
                        Case "Square Root"
                            AddNodeFromFile(reader.Value, New SquareRootNode(Me))
                        Case "Floor"
                            AddNodeFromFile(reader.Value, New FloorNode(Me))
                        Case "Ceiling"
                            AddNodeFromFile(reader.Value, New CeilingNode(Me))
                        Case "Power"
                            AddNodeFromFile(reader.Value, New PowerNode(Me))
                        Case "If Greater"
                            AddNodeFromFile(reader.Value, New IfGreaterNode(Me))
                        Case "If Equal"
                            AddNodeFromFile(reader.Value, New IfEqualNode(Me))
                        Case "Closest Color"
                            AddNodeFromFile(reader.Value, New ClosestColorNode(Me))
                        Case "List Selection"
                            AddNodeFromFile(reader.Value, New ListSelectionNode(Me))
                        Case "Group"
                            AddNodeFromFile(reader.Value, New GroupNode(Me))
                        Case "Group Input"
                            AddNodeFromFile(reader.Value, New GroupInputNode(Me))
                        Case "Group Output"
                            AddNodeFromFile(reader.Value, New GroupOutputNode(Me))
                        Case "Midi In"
                            AddNodeFromFile(reader.Value, New MidiInNode(Me))
                        Case "Midi Out"
                            AddNodeFromFile(reader.Value, New MidiOutNode(Me))
                        Case "Midi Range In"
                            AddNodeFromFile(reader.Value, New MidiRangeInNode(Me))
                        Case "Dynamic Midi In"
                            AddNodeFromFile(reader.Value, New DynamicMidiInNode(Me))
                        Case "Dynamic Midi Out"
                            AddNodeFromFile(reader.Value, New DynamicMidiOutNode(Me))
                        Case "Bindable Control"
                            AddNodeFromFile(reader.Value, New BindableControlNode(Me))
                        Case "Bindable Array"
                            AddNodeFromFile(reader.Value, New BindableArrayNode(Me))
                        Case "Encoder Speed"
                            AddNodeFromFile(reader.Value, New EncoderSpeedNode(Me))
                        Case "Keyboard Output"
                            AddNodeFromFile(reader.Value, New KeyboardOutputNode(Me))
                        Case Else
                            ' An unknown type adds nothing and returns without logging.
                            Exit Sub
                    End Select

                    ' AddNodeFromFile appends, so the last item is the node just created.
                    Nodes(Nodes.Count - 1).Load(inXML, paste)
                    Nodes(Nodes.Count - 1).attachDebugger(DebugEngine)
                    ' Only the first nodeType text found in the element is acted on.
                    Exit Sub
                End If
            End While

        Catch ex As Exception
            ' A node already appended before the failure stays in Nodes.
            Log.logError(ex.Message, ex.StackTrace)
        End Try

    End Sub

    ''' <summary>
    ''' The single entry point for adding to Nodes, used by both file loading and AddNode, so every
    ''' node gets the selection handler and the subclass hook.
    ''' </summary>
    Private Sub AddNodeFromFile(nodeName As String, nodeObject As Node)
        AddHandler nodeObject.SelectionChanged, AddressOf Nodes_SelectionChanged
        Nodes.Add(nodeObject)
        LoadNodeHandler(nodeName, nodeObject)
    End Sub

    ''' <summary>
    ''' A True adds the sender and a False removes it. Because this is a plain List, a second True
    ''' for the same node adds a second entry, and Remove drops only one entry.
    ''' </summary>
    Private Sub Nodes_SelectionChanged(sender As Object, e As Boolean)

        If e = False Then
            SelectedNodes.Remove(sender)
        Else
            SelectedNodes.Add(sender)
        End If

        RaiseEvent SelectionChanged(Me, SelectedNodes)
    End Sub

    ''' <summary>
    ''' Set by convertNodes when an upgrade happened, and cleared when loading throws.
    ''' </summary>
    Dim bConverted As Boolean = False

    Private Function convertNodes(data As String, nodeVersion As Double) As String

        ' Only version 0.0 is rewritten; that covers a missing tag or an explicit 0. The
        ' replacement is plain text over the whole document. For example,
        ' "<pinName>colorWheel_Secondary</pinName>" becomes "<pinName>Color Wheel
        ' Secondary</pinName>". Any other version comes back unchanged.
        If nodeVersion = 0.0 Then
            data = data.Replace("<pinName>intensity</pinName>", "<pinName>Intensity</pinName>")
            data = data.Replace("<pinName>pan</pinName>", "<pinName>Pan</pinName>")
            data = data.Replace("<pinName>tilt</pinName>", "<pinName>Tilt</pinName>")
            data = data.Replace("<pinName>colorRed</pinName>", "<pinName>Color Red</pinName>")
            data = data.Replace("<pinName>colorGreen</pinName>", "<pinName>Color Green</pinName>")
            data = data.Replace("<pinName>colorBlue</pinName>", "<pinName>Color Blue</pinName>")
            data = data.Replace("<pinName>colorWheel_Secondary</pinName>", "<pinName>Color Wheel Secondary</pinName>")
            data = data.Replace("<pinName>strobe</pinName>", "<pinName>Strobe</pinName>")
            data = data.Replace("<pinName>gobo</pinName>", "<pinName>Gobo</pinName>")
            data = data.Replace("<pinName>gobo_Rotate</pinName>", "<pinName>Gobo Rotate</pinName>")
            data = data.Replace("<pinName>gobo_Secondary</pinName>", "<pinName>Gobo Secondary</pinName>")
            data = data.Replace("<pinName>prism</pinName>", "<pinName>Prism</pinName>")
            data = data.Replace("<pinName>prism_Rotate</pinName>", "<pinName>Prism Rotate</pinName>")
            data = data.Replace("<pinName>focus</pinName>", "<pinName>Focus</pinName>")
            data = data.Replace("<pinName>beam</pinName>", "<pinName>Beam</pinName>")
            data = data.Replace("<pinName>zoom</pinName>", "<pinName>Zoom</pinName>")
            data = data.Replace("<pinName>iris</pinName>", "<pinName>Iris</pinName>")
            data = data.Replace("<pinName>frost</pinName>", "<pinName>Frost</pinName>")
            data = data.Replace("<pinName>shutter</pinName>", "<pinName>Shutter</pinName>")
            data = data.Replace("<pinName>pan_Tilt_Speed</pinName>", "<pinName>Pan Tilt Speed</pinName>")
            data = data.Replace("<pinName>lamp</pinName>", "<pinName>Lamp</pinName>")
            data = data.Replace("<pinName>control</pinName>", "<pinName>Control</pinName>")
            data = data.Replace("<pinName>macro</pinName>", "<pinName>Macro</pinName>")

            bConverted = True
        End If

        Return data

    End Function

    Public Sub SaveNodes()
        ' The False argument overwrites the file rather than appending to it.
        My.Computer.FileSystem.WriteAllText(App_Data() & FileName, SaveNodesToString, False)
    End Sub

    Public Overridable Function SaveNodesToString() As String
        Dim output As New System.Text.StringBuilder
        output.AppendLine("<nodes>")
        ' A later load reads this value back as nodeVersion, which decides whether convertNodes
        ' rewrites pin names.
        output.AppendLine("<version>" & versionNum & "</version>")

        For Each n In Nodes
            n.Save(output)
        Next

        output.AppendLine("</nodes>")
        ' Subscribers receive exactly the text that is returned to the caller.
        RaiseEvent NodesSaved(Me, output.ToString)
        Return output.ToString
    End Function

    ''' <summary>
    ''' Rebuilds live pin links from the connection IDs stored in each pin. It then lets group nodes
    ''' rebuild their pairs and processes every node once, marking any node that throws as failed.
    ''' </summary>
    Protected Sub ConnectAllPins()

        Dim allPins As New List(Of NodePin)

        For Each n In Nodes
            n.getPins(allPins)
        Next

        'find corresponding node from old connectedPinID and connect it
        For i = 0 To allPins.Count - 1
            ' Only pins with no links yet and a stored target are handled. Links are added in both
            ' directions. If pins A and B each store the other's ID, handling A also links B, so
            ' B's count is then 1 and it is skipped, which avoids a duplicate link.
            If allPins(i).ConnectedPins.Count = 0 And allPins(i).PinConnectionID <> Guid.Empty Then
                For x = 0 To allPins.Count - 1
                    If allPins(x).Id = allPins(i).PinConnectionID Then
                        allPins(x).ConnectedPins.Add(allPins(i))
                        allPins(i).ConnectedPins.Add(allPins(x))
                        allPins(x).IsConnected = True
                        allPins(i).IsConnected = True
                    End If
                Next
            End If
        Next

        ' Group nodes are found by their Name and rebuild their connection pairs only after all
        ' pin links exist.
        For Each n In Nodes
            If n.Name = "Group" Then
                DirectCast(n, GroupNode).BuildConnectionPairsPostLoad()
            End If
        Next

        'process all nodes in order to break connection loops
        Dim bDisplayError As Boolean = False

        ' Each node is processed in list order. A node that throws is flagged rather than stopping
        ' the others, and one message covers all failures.
        For Each n In Nodes
            Try
                n.process()
            Catch
                n.failed = True
                bDisplayError = True
            End Try
        Next

        If bDisplayError Then
            MsgBox("The node system """ & FileName & """ has one or more malfunctioning nodes. This could be caused by changes to Valnevo, or corrupt files. To fix this, delete any malfunctioning nodes in the node system and replace them with a new instance of the same node.")
        End If

    End Sub

    ''' <summary>
    ''' Used for newly added copies of nodes. The first pass gives every pin a fresh Guid and
    ''' records each old→new pair. The second pass maps each pin's connection ID through those
    ''' pairs. A connection to a pin outside newNodes has no pair and is cleared, so the copies link
    ''' only among themselves.
    ''' </summary>
    Public Sub CreateNewPinIDs(newNodes As List(Of Node))

        Dim newIDs As New List(Of guidPair)

        'create new guid from old guid
        For Each n In newNodes
            Dim pins As New List(Of NodePin)
            n.getPins(pins)

            For Each p In pins
                Dim newGUID As New guidPair
                newGUID.oldGUID = p.Id
                newGUID.newGUID = Guid.NewGuid
                p.Id = newGUID.newGUID
                newIDs.Add(newGUID)
            Next
        Next

        'create new connections based on new connection id
        For Each n In newNodes
            Dim pins As New List(Of NodePin)
            n.getPins(pins)

            For Each p In pins
                Dim hasConnection As Boolean = False

                For i = 0 To newIDs.Count - 1
                    If newIDs(i).oldGUID = p.PinConnectionID Then
                        p.PinConnectionID = newIDs(i).newGUID
                        hasConnection = True
                    End If
                Next

                If hasConnection = False Then
                    ' Guid.Empty makes ConnectAllPins skip this pin.
                    p.PinConnectionID = Guid.Empty
                End If
            Next
        Next

        ' This call relinks and reprocesses the whole container, not only the new nodes.
        ConnectAllPins()

    End Sub

    Public Sub RemoveNode(n As Node)
        ' Links are broken before disposal, so no other pin keeps a reference to a disposed node's
        ' pins.
        n.disconnectAll()
        n.Dispose()
        Nodes.Remove(n)
    End Sub

    Public Sub AddNode(n As Node)
        ' The debugger is attached before AddNodeFromFile, so LoadNodeHandler sees it. Here the
        ' shared variables are set after the handler, unlike on the loadNode path.
        n.attachDebugger(DebugEngine)
        AddNodeFromFile(n.Name, n)

        ' Set shared variables for variable nodes
        If TypeOf n Is SetVariableNode Then
            DirectCast(n, SetVariableNode).setVariables(SharedVariables)
        ElseIf TypeOf n Is GetVariableNode Then
            DirectCast(n, GetVariableNode).setVariables(SharedVariables)
        End If
    End Sub

    ''' <summary>
    ''' Under the lock, the debugger is reset first. Then only nodes reporting isSource are
    ''' processed, in list order.
    ''' </summary>
    Public Overridable Sub Execute()
        SyncLock syncObject
            DebugEngine.Reset()
            For i = 0 To Nodes.Count - 1
                If Nodes(i).isSource Then
                    Nodes(i).process()
                End If
            Next
        End SyncLock
    End Sub

    Public Sub resetDebug()
        SyncLock syncObject
            For i = 0 To Nodes.Count - 1
                Nodes(i).resetDebug()
            Next
        End SyncLock
    End Sub

    Public Sub Dispose()
        SyncLock syncObject
            ' The loop runs backwards because RemoveNode deletes from Nodes. A forward index would
            ' skip the item that shifts into each removed slot.
            For i = Nodes.Count - 1 To 0 Step -1
                RemoveNode(Nodes(i))
            Next
        End SyncLock
    End Sub


End Class
