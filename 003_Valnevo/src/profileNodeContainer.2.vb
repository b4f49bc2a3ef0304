''' <summary>
''' Holds one profile's node graph: the list of nodes, references to the attribute input, fixture
''' output and defaults nodes, and one list of shared variables handed to every set and get variable
''' node. loadNodes reads the profile XML from App_Data and upgrades version 0 pin names. It then
''' creates each node through loadNode from its nodeType text and lets the node load its own XML.
''' connectAllPins then links pins by their stored ids and processes every node. execute runs the
''' input node first and then each source node, and saveProfile writes the nodes back with the
''' current version number.
''' </summary>
Public Class profileNodeContainer
    Public inputNode As attributeNode
    Public outputNode As fixtureNode
    Public defaultsNode As defaultsNode
    Public nodes As New List(Of Valnevo.node)
    ''' <summary>
    ''' Passed by reference to set and get variable nodes in loadNode and addNode, so they all read
    ''' and write the same entries.
    ''' </summary>
    Private sharedVariables As New List(Of sharedVariable)
    Public ProfileName As String
    ''' <summary>
    ''' Set only by convertNodes and cleared on a read error; when it is still set after loading,
    ''' the upgraded file is saved back.
    ''' </summary>
    Private bConverted As Boolean = False

    ''' <summary>
    ''' Forwards the attributes to the input node; with no input node the call does nothing.
    ''' </summary>
    Public Sub setAttributes(ByVal attributes As effectAttributes)
        If inputNode IsNot Nothing Then
            inputNode.setValues(attributes)
        End If
    End Sub

    Public Sub loadNodes(ByVal nodePath As String)
        ' Stored before the existence check, so saveProfile writes to the same relative path even
        ' when the file was not found.
        ProfileName = nodePath
        If My.Computer.FileSystem.FileExists(common.App_Data & nodePath) Then
            Try
                ' Discards the input and output nodes created by the constructor so that the
                ' file's nodes replace them.
                nodes.Clear()
                inputNode = Nothing
                outputNode = Nothing
                Dim s As String = My.Computer.FileSystem.ReadAllText(common.App_Data & nodePath)
                ' Computed before the tag is known to exist; when the tag is missing, version
                ' stays 0, so an untagged file is treated as version 0. For
                ' "<version>2</version>", startIndex lands just after the nine-character tag and
                ' endIndex at the closing tag's "<", giving "2".
                Dim startIndex As Integer = s.IndexOf("<version>") + 9
                Dim endIndex = s.IndexOf("<", startIndex)
                Dim version As Double
                If s.IndexOf("<version>") > -1 Then
                    version = s.Substring(startIndex, endIndex - startIndex)
                End If
                s = convertNodes(s, version)
                ' Whitespace nodes are skipped and no external resources are resolved while
                ' parsing.
                Dim r As New Xml.XmlTextReader(New IO.StringReader(s)) With {.WhitespaceHandling = Xml.WhitespaceHandling.None, .XmlResolver = Nothing}
                Dim c As String = ""
                ' The first read lands on the root element and the second on its first child,
                ' which saveProfile writes as the version element; that element goes to loadNode
                ' like any other but has no nodeType, so no node is made from it.
                r.Read()
                r.Read()
                Do
                    If r.IsStartElement Then
                        ' ReadOuterXml returns the whole element and moves past it, so each
                        ' top-level element is handed to loadNode once; anything else, such as the
                        ' root's end tag, is stepped over with Read until end of file.
                        Me.loadNode(r.ReadOuterXml, False)
                    Else
                        r.Read()
                    End If
                    If r.EOF Then Exit Do
                Loop
            Catch ex As Exception
                ' A read error stops parsing, but nodes already loaded are kept and still
                ' connected below. The partial graph is not saved over the file.
                bConverted = False
                log.logError(ex.Message, ex.StackTrace)
            End Try
            ' Runs even after a failed read, linking and processing whatever nodes were loaded.
            connectAllPins()
            ' An empty attribute list gives the input node values before the first execute.
            setAttributes(New effectAttributes(New List(Of Integer)))
            ' Rewrites an upgraded version 0 file once in its new form, so later loads see the
            ' version written by saveProfile.
            If bConverted Then saveProfile()
        End If
    End Sub

    ''' <summary>
    ''' Builds one node from its XML: the latest start element name is kept in n, and the first text
    ''' found under a nodeType element selects the class to create. The new node is added, recorded
    ''' as input, output or defaults node where that role applies, and then given the full XML
    ''' through Load, after which the method returns. XML with no nodeType adds nothing, and any
    ''' exception is logged rather than thrown.
    ''' </summary>
    Public Sub loadNode(ByVal inXML As String, Optional ByVal paste As Boolean = False)
        Try
            Dim r As New Xml.XmlTextReader(New IO.StringReader(inXML)) With {.WhitespaceHandling = Xml.WhitespaceHandling.None, .XmlResolver = Nothing}
            Dim n As String = ""
            Do While r.Read
                If r.IsStartElement Then
                    n = r.Name
                End If
                If r.NodeType <> Xml.XmlNodeType.Text Then
                    If (Not r.IsStartElement) Then
                    End If
                Else
                    If n = "nodeType" Then
                        Dim v = r.Value
                        Select Case v
                            Case "Attributes"
                                nodes.Add(New attributeNode)
                                ' If a file holds more than one node of this type, the last one
                                ' read becomes the input node; the same holds for the output and
                                ' defaults nodes below.
                                inputNode = nodes(nodes.Count - 1)
                            Case "Fixture Output"
                                nodes.Add(New fixtureNode)
                                outputNode = nodes(nodes.Count - 1)
                            Case "Fixture Defaults"
                                nodes.Add(New defaultsNode(nodes))
                                defaultsNode = nodes(nodes.Count - 1)
                            Case "Value"
                                nodes.Add(New valueNode)
                            Case "Value 8 Bit"
                                nodes.Add(New value8BitNode)
                            Case "Color"
                                nodes.Add(New colorNode)
                            Case "Set Variable"
                                Dim sv As New setVariableNode
                                ' Given the shared list before Load, so a variable name restored
                                ' from the XML is added to or found in the profile-wide list.
                                sv.setVariables(sharedVariables)
                                nodes.Add(sv)
                            Case "Get Variable"
                                Dim gv As New getVariableNode
                                gv.setVariables(sharedVariables)
                                nodes.Add(gv)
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
                            Case Else
                                ' Returns before anything is added, so a node of unknown type is
                                ' dropped from the loaded profile.
                                log.logError("Unknown node type: " & v, "")
                                Exit Sub
                        End Select
                        ' The last list entry is the node just created; if Load throws, that node
                        ' stays in the list and the error is logged below.
                        nodes(nodes.Count - 1).Load(inXML, paste)
                        Exit Sub
                    End If
                End If
            Loop
        Catch ex As Exception
            log.logError(ex.Message, ex.StackTrace)
        End Try
    End Sub

    ''' <summary>
    ''' Upgrades only version 0 data, replacing exact old pin-name tags with their spaced,
    ''' capitalised forms, and marks the profile for resaving; data of any other version is returned
    ''' unchanged. Names written with different case or spacing inside the tags are not matched.
    ''' </summary>
    Private Function convertNodes(ByVal data As String, ByVal nodeVersion As Double) As String
        'version 0 to version 1 conversion
        If nodeVersion = 0 Then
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

    ''' <summary>
    ''' Gathers every pin of every node, then links each pin that has no links yet and has a stored
    ''' connection id, both ways, to every pin whose id matches. A pin already linked is skipped:
    ''' when pin A names B and B names A, A links to B first, and B, now holding one link, is not
    ''' linked again. Every node is then processed in list order; a node that throws is marked
    ''' failed, and one message box reports all failures.
    ''' </summary>
    Private Sub connectAllPins()
        Dim pins As New List(Of nodePin)
        For Each n In nodes
            n.getPins(pins)
        Next
        For i = 0 To pins.Count - 1
            If pins(i).connectedPins.Count = 0 And pins(i).pinConnectionID <> Nothing Then
                For j = 0 To pins.Count - 1
                    If pins(j).id = pins(i).pinConnectionID Then
                        pins(j).connectedPins.Add(pins(i))
                        pins(i).connectedPins.Add(pins(j))
                        pins(j).isConnected = True
                        pins(i).isConnected = True
                    End If
                Next
            End If
        Next
        Dim failure As Boolean = False
        For Each n In nodes
            Try
                n.process()
            Catch
                n.failed = True
                failure = True
            End Try
        Next
        If failure Then MsgBox("The profile """ & ProfileName & """ has one or more malfunctioning nodes. This could be caused by changes to Valnevo, or corrupt profile files. " & _
                                "To fix this, delete any malfunctioning nodes in the profile and replace them with a new instance of the same node.")
    End Sub

    ''' <summary>
    ''' Gives pasted nodes fresh pin ids while keeping their links among themselves. The first pass
    ''' assigns each pin a new id and records the old one; it must finish before the second, because
    ''' a pin may name a partner in a later node. The second pass rewrites each connection id to its
    ''' partner's new id, or clears it when the partner was not pasted, so copies never link to the
    ''' originals. connectAllPins only sees nodes already in the list, so the new nodes must be
    ''' added before this call for their links to form.
    ''' </summary>
    Public Sub createNewPinIDs(ByVal newNodes As System.Collections.Generic.List(Of Valnevo.node))
        Dim pairs As New List(Of guidPair)
        For Each n In newNodes
            Dim pins As New List(Of nodePin)
            n.getPins(pins)
            For Each p In pins
                Dim pair As New guidPair
                pair.oldGUID = p.id
                pair.newGUID = System.Guid.NewGuid
                p.id = pair.newGUID
                pairs.Add(pair)
            Next
        Next
        For Each n In newNodes
            Dim pins As New List(Of nodePin)
            n.getPins(pins)
            For Each p In pins
                Dim found As Boolean = False
                For i = 0 To pairs.Count - 1
                    If pairs(i).oldGUID = p.pinConnectionID Then
                        p.pinConnectionID = pairs(i).newGUID
                        found = True
                    End If
                Next
                If Not found Then
                    p.pinConnectionID = Nothing
                End If
            Next
        Next
        connectAllPins()
    End Sub

    ''' <summary>
    ''' Overwrites the profile file with a nodes root that holds the version element first, as
    ''' loadNodes expects, followed by each node's own XML in list order.
    ''' </summary>
    Public Sub saveProfile()
        Dim s As New System.Text.StringBuilder
        s.AppendLine("<nodes>")
        s.AppendLine("<version>" & common.versionNum & "</version>")
        For Each n In nodes
            n.Save(s)
        Next
        s.AppendLine("</nodes>")
        My.Computer.FileSystem.WriteAllText(common.App_Data & ProfileName, s.ToString, False)
    End Sub

    ''' <summary>
    ''' Unlinks the node's pins before removing it and clears any role reference that pointed to it.
    ''' </summary>
    Public Sub removeNode(ByVal n As node)
        n.disconnectAll()
        nodes.Remove(n)
        If n Is Me.defaultsNode Then Me.defaultsNode = Nothing
        If n Is Me.inputNode Then Me.inputNode = Nothing
    End Sub

    ''' <summary>
    ''' Mirrors loadNode for nodes created elsewhere by giving variable nodes the shared list.
    ''' </summary>
    Public Sub addNode(ByVal n As node)
        nodes.Add(n)
        If TypeOf n Is setVariableNode Then
            CType(n, setVariableNode).setVariables(sharedVariables)
        ElseIf TypeOf n Is getVariableNode Then
            CType(n, getVariableNode).setVariables(sharedVariables)
        End If
    End Sub

    ''' <summary>
    ''' Processes the input node first, then every other node flagged as a source, in list order.
    ''' </summary>
    Public Sub execute()
        If inputNode IsNot Nothing Then inputNode.process()
        For i = 0 To nodes.Count - 1
            If nodes(i) IsNot Me.inputNode Then
                If nodes(i).isSource Then
                    nodes(i).process()
                End If
            End If
        Next
    End Sub

    Public Function getValues() As Byte()
        Return outputNode.getValues
    End Function

    ''' <summary>
    ''' Returns Nothing when the profile has no defaults node.
    ''' </summary>
    Public Function getDefaults() As Valnevo.defaultsNode.NameValue()
        If (Not IsNothing(Me.defaultsNode)) Then
            Return Me.defaultsNode.getValues
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' A new profile starts with an input node shifted 150 units left and an output node shifted
    ''' 150 units right of their initial location.
    ''' </summary>
    Sub New()
        nodes.Add(New attributeNode)
        inputNode = nodes(nodes.Count - 1)
        inputNode.location.X -= 150
        nodes.Add(New fixtureNode)
        outputNode = nodes(nodes.Count - 1)
        outputNode.location.X += 150
    End Sub
End Class
