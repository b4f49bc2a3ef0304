' Holds one effect as a graph of nodes whose pins are linked by GUIDs, and loads, converts, saves,
' edits and runs that graph. Loading reads an XML file under App_Data, renames old pin names in
' files without a version, and builds each node through loadNode. It then links pins by matching
' each pin's connection id to another pin's id, and test-processes every node. Pasted nodes get
' fresh pin ids from createNewPinIDs before relinking. execute, reset and resetDebug share one
' lock, and every node is given the same debugger.
Imports System.IO

Public Class effectNodeContainer

    Public outputNode As effectOutputNode
    Public settingsNode As effectSettingsNode
    Public effectInputNode As effectInputNode
    ''' <summary>
    ''' Every node in the effect, including the input, output and settings nodes that the three
    ''' fields above also point to.
    ''' </summary>
    Public nodes As New List(Of node)
    Public EffectName As String
    Private showManager As showData
    ''' <summary>
    ''' A single list handed to every Set Variable and Get Variable node, so that setters and
    ''' getters read and write the same variables.
    ''' </summary>
    Private sharedVariables As New List(Of sharedVariable)
    ''' <summary>
    ''' Lock taken by execute, reset and resetDebug, so a run and a reset called from different
    ''' threads never interleave.
    ''' </summary>
    Public syncObject As New Object
    Public DebugEngine As New NodeDebugger
    ''' <summary>
    ''' Set by convertNodes when names were rewritten; loadNodes reads it to decide whether to write
    ''' the upgraded file back.
    ''' </summary>
    Private bConverted As Boolean = False


    ''' <summary>
    ''' Builds a default graph holding just an input node and an output node, each attached to the
    ''' shared debugger.
    ''' </summary>
    Public Sub New(sm As showData)
        showManager = sm
        'Create new instances of the input and output nodes
        nodes.Add(New effectInputNode)
        nodes(nodes.Count - 1).attachDebugger(DebugEngine)
        effectInputNode = nodes(nodes.Count - 1)
        ' Shifts the input node 150 units left and the output node 150 right of their default
        ' location so the two do not overlap on screen.
        effectInputNode.location.X -= 150
        nodes.Add(New effectOutputNode)
        nodes(nodes.Count - 1).attachDebugger(DebugEngine)
        outputNode = nodes(nodes.Count - 1)
        outputNode.location.X += 150

    End Sub

    Public Sub loadNodes(nodePath As String)
        ' The path is kept relative, so saveEffect writes back to the same file under App_Data; if
        ' the file does not exist, the container is left as it was.
        EffectName = nodePath
        'If the effect file exists, read the node file
        If My.Computer.FileSystem.FileExists(App_Data() & nodePath) Then
            'Clear all nodes
            nodes.Clear()
            ' After the clear, the constructor's nodes are gone from the list. The input, output
            ' and settings fields are only reassigned when the file contains nodes of those types.
            Try
                'Read node file
                Dim nodeFile As String = My.Computer.FileSystem.ReadAllText(App_Data() & nodePath)

                'Check version of file, replace old names
                Dim versionNum As Double
                ' With "<version>1.2</version>", versionStart lands just after the tag and
                ' versionEnd on the "<" of the closing tag, giving "1.2". Without the tag,
                ' versionNum stays 0, which convertNodes treats as the oldest format.
                Dim versionStart As Integer = nodeFile.IndexOf("<version>") + "<version>".Length
                Dim versionEnd As Integer = nodeFile.IndexOf("<", versionStart)
                If nodeFile.IndexOf("<version>") > -1 Then
                    versionNum = CDbl(nodeFile.Substring(versionStart, versionEnd - versionStart))
                End If

                ' Conversion works on the raw text before any XML parsing, so renamed pin names
                ' are what each node's Load sees.
                nodeFile = convertNodes(nodeFile, versionNum)

                'Load each node
                Dim tr As New Xml.XmlTextReader(New StringReader(nodeFile))
                tr.WhitespaceHandling = Xml.WhitespaceHandling.None
                tr.XmlResolver = Nothing

                Dim text As String = ""
                ' The first two reads move past the root nodes element to its first child, so the
                ' loop below walks the root's children.
                tr.Read()
                tr.Read()
                ' Each child element is passed whole to loadNode. ReadOuterXml also advances the
                ' reader past that element, so other tokens only need a plain Read. Children with
                ' no recognised nodeType, such as version, add nothing.
                Do
                    If tr.IsStartElement() Then
                        loadNode(tr.ReadOuterXml, False)
                    Else
                        tr.Read()
                    End If
                    If tr.EOF Then Exit Do
                Loop
            Catch ex As Exception
                ' An error part way through is logged and the nodes loaded so far are kept; pins
                ' are still connected below.
                logError(ex.Message, ex.StackTrace)
            End Try
            'Connect pin id's and initialize node values
            connectAllPins()

            'Save the effect if it was converted from an older version
            getValues()
            ' A file converted from version 0 is saved at once, so later loads carry a version tag
            ' and skip the renaming.
            If bConverted Then
                saveEffect()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Creates one node from its XML. The first text found inside a nodeType element picks the
    ''' class, and the whole XML is then handed to that node's Load along with the paste flag.
    ''' </summary>
    Public Sub loadNode(inXML As String, Optional paste As Boolean = False)
        Try

            'create a text reader for the node xml
            Dim tr As New Xml.XmlTextReader(New StringReader(inXML))
            tr.WhitespaceHandling = Xml.WhitespaceHandling.None
            tr.XmlResolver = Nothing

            Dim text As String = ""
            'read node elements
            Do While tr.Read()
                ' Remembers the most recent element name, so a text token can be matched to the
                ' element that encloses it.
                If tr.IsStartElement Then
                    'get the element name
                    text = tr.Name
                End If

                If tr.NodeType <> Xml.XmlNodeType.Text Then
                    If tr.IsStartElement = False Then
                    End If
                Else
                    ' Only the nodeType text matters here; the method returns after handling it,
                    ' so any later nodeType in the same XML is ignored.
                    If text = "nodeType" Then

                        'procedural list for new node type
                        Select Case tr.Value
                            Case "Effect Output"
                                nodes.Add(New effectOutputNode)
                                outputNode = nodes(nodes.Count - 1)
                            Case "Effect Settings"
                                nodes.Add(New effectSettingsNode)
                                settingsNode = nodes(nodes.Count - 1)
                            Case "Effect Input"
                                nodes.Add(New effectInputNode)
                                effectInputNode = nodes(nodes.Count - 1)
                            Case "Value"
                                nodes.Add(New valueNode)
                            Case "Value 8 Bit"
                                nodes.Add(New value8BitNode)
                            Case "Color"
                                nodes.Add(New colorNode)
                            ' Variable nodes get the shared list before Load runs, matching what
                            ' addNode does for nodes added later.
                            Case "Set Variable"
                                Dim n As New setVariableNode
                                n.setVariables(sharedVariables)
                                nodes.Add(n)
                            Case "Get Variable"
                                Dim n As New getVariableNode
                                n.setVariables(sharedVariables)
                                nodes.Add(n)
                            Case "Sine Wave"
                                nodes.Add(New sineWaveNode)
                            Case "Circle"
                                nodes.Add(New circleNode)
                            Case "Square"
                                nodes.Add(New squareNode)
                            Case "Random"
                                nodes.Add(New randomNode)
                            ' The audio input node is given the show's audio source rather than
                            ' creating its own.
                            Case "Audio Input"
                                Dim audioNode As New audioInputNode
                                audioNode.AudioIn = showManager.AudioIn
                                nodes.Add(audioNode)
                            Case "RGB to CMY"
                                nodes.Add(New RGBtoCMYNode)
                            Case "8 Bit"
                                nodes.Add(New EightBitNode)
                            Case "Coarse Fine"
                                nodes.Add(New coarseFineNode)
                            Case "Invert"
                                nodes.Add(New invertNode)
                            Case "Separate Colors"
                                nodes.Add(New separateColorsNode)
                            Case "Combine Colors"
                                nodes.Add(New combineColorsNode)
                            Case "Add"
                                nodes.Add(New addNode)
                            Case "Subtract"
                                nodes.Add(New subtractNode)
                            Case "Multiply"
                                nodes.Add(New multiplyNode)
                            Case "Divide"
                                nodes.Add(New divideNode)
                            Case "Remainder"
                                nodes.Add(New remainderNode)
                            Case "Round"
                                nodes.Add(New roundNode)
                            Case "Absolute Value"
                                nodes.Add(New absoluteValueNode)
                            Case "Square Root"
                                nodes.Add(New squareRootNode)
                            Case "Floor"
                                nodes.Add(New floorNode)
                            Case "Ceiling"
                                nodes.Add(New ceilingNode)
                            Case "Power"
                                nodes.Add(New powerNode)
                            Case "If Greater"
                                nodes.Add(New ifGreaterNode)
                            Case "If Equal"
                                nodes.Add(New ifEqualNode)
                            Case "Closest Color"
                                nodes.Add(New closestColorNode)
                            Case "List Selection"
                                nodes.Add(New listSelectionNode)
                            ' An unknown type name adds no node and ends the method silently.
                            Case Else
                                Return
                        End Select
                        'load node data
                        nodes(nodes.Count - 1).Load(inXML, paste)
                        nodes(nodes.Count - 1).attachDebugger(DebugEngine)
                        Return
                    End If
                End If

            Loop
        Catch ex As Exception
            logError(ex.Message, ex.StackTrace)
        End Try
    End Sub

    ''' <summary>
    ''' Only version 0 is rewritten, turning pin names such as colorRed into Color Red. Any other
    ''' version number returns the text unchanged and leaves bConverted as it was.
    ''' </summary>
    Private Function convertNodes(data As String, nodeVersion As Double) As String
        Select Case nodeVersion
            Case 0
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
        End Select
        Return data
    End Function

    ''' <summary>
    ''' Collects every pin from every node and links pins whose stored connection id equals another
    ''' pin's id. It then processes each node once to find nodes that throw.
    ''' </summary>
    Private Sub connectAllPins()
        'get list of all pins
        Dim allPins As New List(Of nodePin)
        For Each n As node In nodes
            n.getPins(allPins)
        Next
        'check pin connection id's and find any connected pins
        For i = 0 To allPins.Count - 1
            Try
                ' A pin already holding connections is skipped. Once a pair has been linked from
                ' one side, the partner's matching id is not linked a second time. The inner
                ' search scans all pins, so the cost grows with the square of the pin count.
                If allPins(i).connectedPins.Count = 0 And allPins(i).pinConnectionID <> Guid.Empty Then
                    For x = 0 To allPins.Count - 1
                        If allPins(x).id = allPins(i).pinConnectionID Then
                            allPins(x).connectedPins.Add(allPins(i))
                            allPins(i).connectedPins.Add(allPins(x))
                            allPins(x).isConnected = True
                            allPins(i).isConnected = True
                        End If
                    Next
                End If
            Catch
            End Try
        Next
        ' A node that throws while processing is marked failed instead of stopping the load. One
        ' message covers all such nodes.
        Dim bMalfunctions As Boolean = False
        'Check if nodes are malfunctioning
        For Each n As node In nodes
            Try
                n.process()
            Catch
                n.failed = True
                bMalfunctions = True
            End Try
        Next
        If bMalfunctions Then
            MsgBox("This effect has one or more malfunctioning nodes. This could be caused by changes to Valnevo, or corrupt effect files. To fix this, delete any malfunctioning nodes in this effect and replace them with a new instance of the same node.")
        End If
    End Sub

    ''' <summary>
    ''' Runs in two passes. The first gives each pin in newNodes a new id and records the old-to-new
    ''' pair; the second remaps each pin's connection id through those pairs.
    ''' </summary>
    Public Sub createNewPinIDs(newNodes As List(Of node))
        'If this function is called after copy/pasting, create new pin id's for the new nodes
        Dim idList As New List(Of guidPair)
        For Each n As node In newNodes
            Dim pins As New List(Of nodePin)
            Dim idPair As guidPair
            n.getPins(pins)
            For Each p As nodePin In pins
                idPair = New guidPair
                idPair.oldGUID = p.id
                idPair.newGUID = Guid.NewGuid
                p.id = idPair.newGUID
                idList.Add(idPair)
            Next
        Next
        ' The second pass only starts after every new id is known, so a connection to a pin
        ' handled later in the first pass still resolves.
        For Each n As node In newNodes
            Dim pins As New List(Of nodePin)
            Dim bSuccess As Boolean
            n.getPins(pins)
            For Each p As nodePin In pins
                bSuccess = False
                For i = 0 To idList.Count - 1
                    If idList(i).oldGUID = p.pinConnectionID Then
                        p.pinConnectionID = idList(i).newGUID
                        bSuccess = True
                    End If
                Next
                ' A link to a pin outside the pasted set is cleared. For example, if pasted pin 1
                ' becomes 11, a pasted pin pointing at 1 now points at 11. A pasted pin pointing
                ' at an unpasted pin 5 gets Guid.Empty and stays unlinked.
                If Not bSuccess Then
                    p.pinConnectionID = Guid.Empty
                End If
            Next
        Next
        ' Relinks and re-processes the whole graph, not only the new nodes, so the malfunction
        ' message can appear here as well.
        connectAllPins()
    End Sub

    ''' <summary>
    ''' Writes a nodes root holding a version element and then each node's own XML. loadNodes reads
    ''' that version element back to choose conversions.
    ''' </summary>
    Public Sub saveEffect()
        Dim Data As New System.Text.StringBuilder
        Data.AppendLine("<nodes>")
        'store the file version
        Data.AppendLine("<version>" & versionNum & "</version>")
        'save all nodes
        For Each n As node In nodes
            n.Save(Data)
        Next
        Data.AppendLine("</nodes>")
        'save the file
        My.Computer.FileSystem.WriteAllText(common.App_Data() & EffectName, Data.ToString, False)
    End Sub

    ''' <summary>
    ''' Pins are disconnected before the node leaves the list, so other nodes are not left linked to
    ''' it.
    ''' </summary>
    Public Sub removeNode(n As node)
        'disconnect all pins
        n.disconnectAll()
        'remove the node
        nodes.Remove(n)
    End Sub

    ''' <summary>
    ''' Nodes added here are not relinked by pin id; their connections are whatever the caller set
    ''' up.
    ''' </summary>
    Public Sub addNode(n As node)
        n.attachDebugger(DebugEngine)
        'add node to node list
        nodes.Add(n)

        'special cases
        If TypeOf n Is setVariableNode Then
            CType(n, setVariableNode).setVariables(sharedVariables)
        ElseIf TypeOf n Is getVariableNode Then
            CType(n, getVariableNode).setVariables(sharedVariables)
        End If
    End Sub

    ''' <summary>
    ''' The input node is processed first. Every other node flagged as a source is then processed in
    ''' list order, all under the shared lock and after the debugger is cleared.
    ''' </summary>
    Public Sub execute()
        SyncLock syncObject
            DebugEngine.Reset()
            'Start processing nodes, starting by triggering the effect input node
            effectInputNode.process()

            'Process all source nodes
            For i = 0 To nodes.Count - 1
                'skip the input node, never source a node if it is connected to something
                If nodes(i) IsNot effectInputNode Then
                    ' Nodes that are not sources are not started here.
                    If nodes(i).isSource Then nodes(i).process()
                End If
            Next

        End SyncLock
    End Sub

    ''' <summary>
    ''' Resets every node except the input node, under the same lock as execute.
    ''' </summary>
    Public Sub reset()
        SyncLock syncObject
            For i = 0 To nodes.Count - 1
                If nodes(i) IsNot effectInputNode Then
                    nodes(i).reset()
                End If
            Next
        End SyncLock
    End Sub

    ''' <summary>
    ''' Unlike reset, this includes the input node.
    ''' </summary>
    Public Sub resetDebug()
        SyncLock syncObject
            For i = 0 To nodes.Count - 1
                nodes(i).resetDebug()
            Next
        End SyncLock
    End Sub

    ''' <summary>
    ''' Reads from whichever node outputNode currently points at, which loadNode may have replaced.
    ''' </summary>
    Public Function getValues() As effectOutputNode.NodeValueOutput()
        Return outputNode.getValues
    End Function


End Class
