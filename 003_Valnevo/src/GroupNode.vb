''' <summary>
''' Wraps a child GroupNodeContainer as a single node and bridges values across its boundary through
''' PinPair lists. When the child container reports a pin added or removed, the group adds or
''' removes a matching outer pin and records the pairing. process copies set outer inputs onto the
''' inner pins and runs the child graph, while inner pins push results back to outer outputs through
''' their Processed event. setState only buffers saved pairs, so BuildConnectionPairsPostLoad must
''' run afterwards to resolve them by pin id. With DisplayPreview on, the node also draws a
''' scaled-down view of the child graph.
''' </summary>
Public Class GroupNode
    Inherits Node
    ''' <summary>
    ''' WithEvents lets the PinAdded and PinRemoved handlers below keep the outer pins in step with
    ''' the child graph.
    ''' </summary>
    Public WithEvents Nodes As New Valnevo.GroupNodeContainer
    ''' <summary>
    ''' Each pair's Source is an outer input of this node and its Destination is the inner pin it
    ''' feeds.
    ''' </summary>
    Public InputPairs As New List(Of PinPair)
    ''' <summary>
    ''' Each pair's Source is an inner pin and its Destination is the outer output it drives.
    ''' </summary>
    Public OutputPairs As New List(Of PinPair)
    ''' <summary>
    ''' Raw "inputPair"/"outputPair" entries from setState, each of the form "sourceId,destId", held
    ''' until BuildConnectionPairsPostLoad resolves them.
    ''' </summary>
    Public ConnectionPairs As New List(Of Container.nameValuePair)
    Public Property DisplayPreview As Boolean
    Private instanceParent As Guid

    Public Sub New(container As NodeContainer)
        MyBase.New(container)
        Name = "Group"
        tooltip = "Group nodes together for easier management."
        Editable = True
        ' Per-pin processing is inherited from the parent container, so both the group and its
        ' child graph run that way.
        If container.IsIndividuallyProcessed Then
            ProcessForEachPin = True
            Nodes.IsIndividuallyProcessed = True
        End If
    End Sub

    Public Overrides Sub modify(loc As PointF)
        ' Editing a group opens its child nodes in the container's editor rather than a settings
        ' dialog.
        Me.Container.EditChildNodes(Me.Nodes)
    End Sub

    Public Overrides Sub connected(p As NodePin)
        MyBase.connected(p)
    End Sub

    Public Overrides Sub disconnected(p As NodePin)
        MyBase.disconnected(p)
    End Sub

    Protected Overrides Function BuildContentBounds() As SizeF
        If DisplayPreview Then
            Return New SizeF(200, 200)
        End If
    End Function

    Protected Overrides Sub DrawContent(contentBounds As RectangleF, offset As PointF, zoom As Single, gr As Graphics)
        If DisplayPreview Then
            Dim defaultOffset As New PointF(0, 0)
            'default zoom is 1
            ' determining actual Bounds of content
            Dim contentActualTopLeft As PointF
            Dim contentActualBottomRight As PointF
            For Each element As Node In Nodes.Nodes
                ' The first pass lays out every child at zoom 1 around the origin only to measure
                ' the combined extent.
                element.buildBounds(defaultOffset, 1, New RectangleF(-500, -500, 1000, 1000))
                ' Both corners start at (0,0), so equal corners mean nothing has been measured yet
                ' and the first node seeds the box.
                If contentActualTopLeft = contentActualBottomRight Then
                    contentActualTopLeft = element.bounds.Location
                    contentActualBottomRight = New PointF(element.bounds.Right, element.bounds.Bottom)
                Else
                    If element.bounds.X < contentActualTopLeft.X Then
                        contentActualTopLeft.X = element.bounds.X
                    End If
                    If element.bounds.Y < contentActualTopLeft.Y Then
                        contentActualTopLeft.Y = element.bounds.Y
                    End If
                    If element.bounds.Right > contentActualBottomRight.X Then
                        contentActualBottomRight.X = element.bounds.Right
                    End If
                    If element.bounds.Bottom > contentActualBottomRight.Y Then
                        contentActualBottomRight.Y = element.bounds.Bottom
                    End If
                End If
            Next

            Dim width As Single = contentActualBottomRight.X - contentActualTopLeft.X
            Dim height As Single = contentActualBottomRight.Y - contentActualTopLeft.Y
            Dim contentActualCenter As New PointF(contentActualTopLeft.X + (width * 0.5!), contentActualTopLeft.Y + (height * 0.5!))

            ' The zoom fits the longer side: content 400 wide by 200 high in a 200 by 200 area
            ' gives a zoom of 0.5.
            If width > height Then
                zoom = contentBounds.Width / width
            Else
                zoom = contentBounds.Height / height
            End If

            ' Offsetting by the negated centre puts the middle of the content at the origin for
            ' the second layout pass.
            defaultOffset = New PointF(-contentActualCenter.X, -contentActualCenter.Y)

            For Each element As Node In Nodes.Nodes
                element.buildBounds(defaultOffset, zoom, contentBounds)
            Next
            For Each element As Node In Nodes.Nodes
                element.drawConnections(gr, defaultOffset, zoom)
            Next
            For Each element As Node In Nodes.Nodes
                element.draw(gr, defaultOffset, zoom)
            Next
        End If
    End Sub

    Public Overrides Sub process()
        ' Only outer inputs that hold a value are copied in. Unset ones leave the inner pin's
        ' previous value untouched before the child graph runs.
        For Each element As PinPair In InputPairs
            If element.Source.IsSet Then
                element.Destination.setValue(element.Source.getValue(), element.Source.pinFormat, False)
            End If
        Next
        Nodes.Execute()
    End Sub

    ''' <summary>
    ''' Handler for Processed on inner pins. p is matched by reference against OutputPairs, so the
    ''' value reaches every outer output paired with it.
    ''' </summary>
    Private Sub OutputProcessed(p As NodePin, v As Double)
        'process the outputs catch and set them
        For Each element As PinPair In OutputPairs
            If element.Source Is p Then
                element.Destination.setValue(v, p.pinFormat, False)
            End If
        Next
    End Sub

    Private Sub Nodes_PinAdded(pin As NodePin) Handles Nodes.PinAdded
        ' Adds Input/Ouput from NodeGroup
        If pin.Direction = NodePin.PinDirection.output Then
            inputFormat = pin.pinFormat
            addInput(pin.Name)
            InputPairs.Add(New PinPair(inputs(inputs.Count - 1), pin))
        Else
            outputFormat = pin.pinFormat
            addOutput(pin.Name)
            OutputPairs.Add(New PinPair(pin, outputs(outputs.Count - 1)))
            ' Removing the handler before adding it keeps a single subscription even if the same
            ' pin is reported twice.
            RemoveHandler pin.Processed, AddressOf OutputProcessed
            AddHandler pin.Processed, AddressOf OutputProcessed
        End If
    End Sub

    Private Sub Nodes_PinRemoved(pin As NodePin) Handles Nodes.PinRemoved
        'removes input/output pins from node
        If pin.Direction = NodePin.PinDirection.output Then
            'remove input
            For Each element As PinPair In InputPairs
                If element.Destination Is pin Then
                    inputs.Remove(element.Source)
                    element.Source.DisconnectAll(False)
                    InputPairs.Remove(element)
                    ' Leaving straight after the removal avoids continuing a For Each over a list
                    ' that was just changed.
                    Exit Sub
                End If
            Next
        Else
            'remove output
            For Each element As PinPair In OutputPairs
                If element.Source Is pin Then
                    outputs.Remove(element.Destination)
                    element.Destination.DisconnectAll(False)
                    RemoveHandler pin.Processed, AddressOf OutputProcessed
                    OutputPairs.Remove(element)
                    Exit Sub
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Must run after setState, once the child graph and the outer pins exist, since it looks pins
    ''' up by Id. Entries whose pins are not found are skipped.
    ''' </summary>
    Public Sub BuildConnectionPairsPostLoad()
        'set the connection pairs
        Dim pList As New List(Of NodePin)
        For Each element As Container.nameValuePair In ConnectionPairs
            ' The value format is "sourceId,destId", as written by getState; Guid.Parse throws on
            ' anything else.
            Dim strGuids As String() = element.value.Split(","c)
            Dim source As Guid = Guid.Parse(strGuids(0))
            Dim dest As Guid = Guid.Parse(strGuids(1))
            Dim x As New PinPair
            For Each node As Node In Nodes.Nodes
                node.getPins(pList)
            Next
            If element.name = "inputPair" Then
                'find the group input node
                For Each ip As NodePin In inputs
                    If ip.Id = source Then x.Source = ip
                Next
                'find the target
                For Each op As NodePin In pList
                    If op.Id = dest Then x.Destination = op
                Next
                If x.Source Is Nothing Or x.Destination Is Nothing Then
                    Continue For
                Else
                    'check for doppleganger
                    Dim dope As Boolean = False
                    For Each testpair As PinPair In InputPairs
                        ' A pair is rejected if either end is already paired, so each outer input
                        ' and each inner pin appears in at most one input pair.
                        If testpair.Source Is x.Source Or testpair.Destination Is x.Destination Then
                            dope = True
                            Exit For
                        End If
                    Next
                    If Not dope Then InputPairs.Add(x)
                End If

            ElseIf element.name = "outputPair" Then
                'find endpoint
                For Each op As NodePin In outputs
                    If op.Id = dest Then x.Destination = op
                Next
                'find startpoint
                For Each ip As NodePin In pList
                    If ip.Id = source Then x.Source = ip
                Next
                If x.Source Is Nothing Or x.Destination Is Nothing Then
                    Continue For
                Else
                    'check for doppleganger
                    Dim dope As Boolean = False
                    For Each testpair As PinPair In OutputPairs
                        If testpair.Source Is x.Source Or testpair.Destination Is x.Destination Then
                            dope = True
                            Exit For
                        End If
                    Next
                    If Not dope Then
                        ' Restored output pairs need the same single Processed subscription that
                        ' Nodes_PinAdded sets up.
                        RemoveHandler x.Source.Processed, AddressOf OutputProcessed
                        AddHandler x.Source.Processed, AddressOf OutputProcessed
                        OutputPairs.Add(x)
                    End If
                End If
            End If
        Next
    End Sub
    ''' <summary>
    ''' Pair entries are only buffered here, and nothing is wired until BuildConnectionPairsPostLoad
    ''' runs.
    ''' </summary>
    Public Overrides Sub setState(state As System.Collections.Generic.List(Of Container.nameValuePair))

        For Each element As Container.nameValuePair In state

            If element.name = "nodes" Then
                Nodes.LoadNodesFromXML(element.value)
            ElseIf element.name = "instance" Then
                instanceParent = Guid.Parse(element.value)
            ElseIf element.name = "preview" Then
                DisplayPreview = Boolean.Parse(element.value)
            ElseIf element.name = "inputPair" Or element.name = "outputPair" Then
                ConnectionPairs.Add(element)
            End If
        Next

    End Sub
    Public Overrides Function getState() As List(Of Container.nameValuePair)
        Dim lsParams As New List(Of Container.nameValuePair)
        Dim rcConfigure As Container.nameValuePair
        rcConfigure.name = "nodes"
        rcConfigure.value = Nodes.SaveNodesToString()
        lsParams.Add(rcConfigure)

        rcConfigure.name = "preview"
        rcConfigure.value = DisplayPreview.ToString()
        lsParams.Add(rcConfigure)

        ' Pairs are written as the Source Id followed by the Destination Id, which is the order
        ' BuildConnectionPairsPostLoad reads back.
        For Each element As PinPair In InputPairs
            rcConfigure.name = "inputPair"
            rcConfigure.value = element.Source.Id.ToString & "," & element.Destination.Id.ToString
            lsParams.Add(rcConfigure)
        Next

        For Each element As PinPair In OutputPairs
            rcConfigure.name = "outputPair"
            rcConfigure.value = element.Source.Id.ToString & "," & element.Destination.Id.ToString
            lsParams.Add(rcConfigure)
        Next

        Return lsParams
    End Function
End Class
''' <summary>
''' A plain holder that links two pins. Which side is the outer one depends on whether it sits in
''' InputPairs or OutputPairs.
''' </summary>
Public Class PinPair
    Public Source As NodePin
    Public Destination As NodePin
    Public Sub New()

    End Sub
    Public Sub New(source As NodePin, destination As NodePin)
        Me.Source = source
        Me.Destination = destination
    End Sub
End Class
