' Defines the nodes that describe a fixture: attributeNode holds named attribute outputs with a
' parallel category list, defaultsNode offers those attribute names as default-value inputs,
' fixtureNode gathers channel values, and closestColorNode picks the nearest color in a list. Each
' node keeps one trailing unlinked pin: connected appends a new one once the last pin gains a
' link, and disconnected trims unlinked pins from the end. defaultsNode searches the shared node
' list given to its constructor for the first attributeNode. attributeNode.process only writes
' outputs after setValues has supplied attributes, whose entries line up with the outputs by
' index.
Imports Valnevo.nodePin

''' <summary>
''' Inputs are numbered from 1, and their rounded values form the channel byte array returned by
''' getValues; process does nothing.
''' </summary>
Public Class fixtureNode
    Inherits node

    Public Sub New()
        MyBase.New()

        inputFormat = valueType.valInt8

        Name = "Fixture Output"

        addInput("1")
        Me.tooltip() = "Map values to the DMX channels used to control fixture attributes."

    End Sub

    Public Overrides Sub process()

    End Sub

    Public Overrides Sub connected(p As nodePin)
        MyBase.connected(p)
        ' Pin names here are one-based, so the new pin is named Count+1: with pins 1 and 2
        ' present, linking 2 adds pin 3.
        If inputs(inputs.Count - 1).connectedPins.Count > 0 Then addInput((inputs.Count + 1).ToString)
    End Sub

    Public Overrides Sub disconnected(p As nodePin)
        MyBase.disconnected(p)

        ' Removes trailing pins while the one before last is unlinked and renumbers from 1 after
        ' each removal, ending with at least one pin.
        Do While inputs(inputs.Count - 2).connectedPins.Count <= 0 'stop at the last connected index before the "add input" input
            inputs.RemoveAt(inputs.Count - 1)

            Dim i As Integer = 1
            Dim p2 As nodePin
            For Each p2 In inputs
                p2.Name = i.ToString
                i += 1
            Next

            'cleanup last index
            If inputs.Count = 1 Then Exit Do
        Loop
    End Sub

    Public Function getValues() As Byte()
        'if something is connected to the extra pin then always return at least one value
        If inputs.Count > 1 Then
            ' The array covers every pin except the trailing free one; with pins 1, 2 and an empty
            ' 3, it holds two bytes.
            Dim tempVals(inputs.Count - 2) As Byte

            For x = 0 To inputs.Count - 2
                ' Math.Round rounds halves to even, so 2.5 becomes 2 and 3.5 becomes 4; a result
                ' outside 0 to 255 raises an OverflowException on the conversion to Byte.
                tempVals(x) = Math.Round(inputs(x).getValue)
            Next

            Return tempVals
        Else 'the last input is unconnected, return 0
            Dim tempVals(0) As Byte
            tempVals(0) = 0
            Return tempVals
        End If

    End Function
End Class

''' <summary>
''' Pin 0 is the reference color and pins 1 onward are candidates ending in a free pin; the output
''' is the pin number of the candidate nearest the reference.
''' </summary>
Public Class closestColorNode
    Inherits node


    Public Sub New()
        MyBase.New()

        inputFormat = valueType.valColor
        outputFormat = valueType.valInt16
        Name = "Closest Color"

        addInput("Ref Color")
        addInput("1")
        addOutput("Index")


        Me.tooltip = "Outputs the color in the list closest to the reference color input."

    End Sub

    Public Overrides Sub process()

        ' x holds the best candidate so far and starts at pin 1, which is also the output when
        ' there are no candidate pins beyond the free one.
        Dim x As Integer = 1

        Dim rDiff, gDiff, bDiff, rChallenge, gChallenge, bChallenge As Integer

        Dim refColor As Color = Color.FromArgb(inputs(0).getValue)

        If inputs.Count > 1 Then

            ' Each candidate is scored by the sum of absolute red, green and blue differences,
            ' ignoring alpha, and replaces x only when its score is strictly lower, so ties keep
            ' the earlier pin. Example: with reference (100,100,100), pin 1 (90,100,100) scores 10
            ' and pin 2 (100,105,100) scores 5, so the output is 2.
            For testIndex = 1 To inputs.Count - 2
                Dim testColor As Color = Color.FromArgb(inputs(testIndex).getValue)

                rDiff = CInt(refColor.R) - testColor.R
                gDiff = CInt(refColor.G) - testColor.G
                bDiff = CInt(refColor.B) - testColor.B

                Dim indexColor As Color = Color.FromArgb(inputs(x).getValue)

                rChallenge = CInt(refColor.R) - indexColor.R
                gChallenge = CInt(refColor.G) - indexColor.G
                bChallenge = CInt(refColor.B) - indexColor.B

                If Math.Abs(rDiff) + Math.Abs(gDiff) + Math.Abs(bDiff) < Math.Abs(rChallenge) + Math.Abs(gChallenge) + Math.Abs(bChallenge) Then x = testIndex

            Next

        End If

        outputs(0).setValue(x, outputFormat)

    End Sub


    Public Overrides Sub connected(p As nodePin)
        MyBase.connected(p)
        ' Pin 0 is the reference, so the new candidate pin is named by Count: with Ref Color and 1
        ' present, linking 1 adds pin 2.
        If inputs(inputs.Count - 1).connectedPins.Count > 0 Then addInput((inputs.Count).ToString)
    End Sub

    Public Overrides Sub disconnected(p As nodePin)
        MyBase.disconnected(p)

        ' Trims trailing unlinked candidates, renames pin 0 back to Ref Color and renumbers the
        ' rest, keeping at least the reference and one candidate.
        If inputs.Count > 2 Then
            Do While inputs(inputs.Count - 2).connectedPins.Count <= 0 'stop at the last connected index before the "add input" input
                inputs.RemoveAt(inputs.Count - 1)

                Dim i As Integer = 0
                Dim p2 As nodePin
                For Each p2 In inputs
                    If i > 0 Then
                        p2.Name = i.ToString
                    Else
                        p2.Name = "Ref Color"
                    End If
                    i += 1
                Next

                'cleanup last index
                If inputs.Count = 2 Then Exit Do
            Loop
        End If
    End Sub

End Class

''' <summary>
''' Each output except the last is a named attribute, and categories(x) holds the category for
''' outputs(x); the last output, Add Attribute, is the free pin that creates a new attribute when
''' linked.
''' </summary>
Public Class attributeNode
    Inherits node

    ''' <summary>
    ''' Set by setValues; process copies its attribute values onto the outputs by index.
    ''' </summary>
    Dim attributes As effectAttributes

    Dim categories As New List(Of AttributeRegistry.AttributeCategory)

    Public Sub New()
        MyBase.New()

        Name = "Attributes"
        addOutput("Add Attribute")

        Me.tooltip = "Add attributes that are  available for Valnevo to control on this fixture."

    End Sub

    Public Overrides Sub process()
        If Not IsNothing(attributes) Then
            'update outputs
            Try
                ' If the attribute and output counts don't match, the exception is caught and
                ' ignored, which stops the loop and leaves the later outputs unchanged.
                For x = 0 To attributes.getAttributeCount - 1

                    outputs(x).setValue(attributes.getAttributeByIndex(x).value, valueType.valInt16)

                Next

            Catch
                'attribute output collection error
            End Try
        End If

    End Sub

    Public Overrides Sub connected(p As nodePin)
        MyBase.connected(p)

        ' The dialog opens only on a pin's first link; later links to an attribute that already
        ' has a name pass through unchanged.
        If p.connectedPins.Count < 2 Then
            Dim tempDialog As New nodeAttributeDialog(p.Name)
            If tempDialog.ShowDialog = System.Windows.Forms.DialogResult.OK Then
                'is this attribute already being used?
                If tempDialog.Attribute <> p.Name Then
                    For x = 0 To outputs.Count - 1
                        If outputs(x).Name = tempDialog.Attribute Then
                            MsgBox("An attribute can only be used once in a profile, please select a different attribute.", vbExclamation)
                            connected(p)
                            Return
                        End If
                    Next

                End If

                ' A new attribute appends its category, which keeps categories aligned with
                ' outputs; renaming an existing attribute replaces the category at that pin's
                ' index.
                If p.Name = "Add Attribute" Then
                    categories.Add(tempDialog.Category)
                Else
                    For x = 0 To outputs.Count - 1
                        If outputs(x) Is p Then categories(x) = tempDialog.Category
                    Next
                End If


                p.Name = tempDialog.Attribute

                If outputs(outputs.Count - 1).connectedPins.Count > 0 Then addOutput("Add Attribute")
            Else
                ' Cancelling removes every link from the pin, walking from the end so that
                ' removals don't shift indexes still to be visited.
                For x = p.connectedPins.Count - 1 To 0 Step -1 'max index to min index
                    p.connectedPins(x).disconnect(p)
                Next
            End If
        End If
    End Sub

    Public Overrides Sub disconnected(p As nodePin)
        MyBase.disconnected(p)

        'reset changes
        p.pinFormat = valueType.valInt16

        ' Trailing unlinked outputs are removed until the one before last is linked; then
        ' categories is cut to one per attribute output and the last output is renamed Add
        ' Attribute. Example: for A, B, Add with two categories, unlinking B removes Add, B
        ' becomes Add Attribute, and categories shrinks to one.
        If outputs.Count > 1 Then
            Do While outputs(outputs.Count - 2).connectedPins.Count <= 0 'stop at the last connected index before the "add input" input
                outputs.RemoveAt(outputs.Count - 1)

                'cleanup last index
                If outputs.Count = 1 Then Exit Do
            Loop
        End If

        'cleanup any extra output categories
        If categories.Count > outputs.Count - 1 Then
            Do While categories.Count >= outputs.Count
                categories.RemoveAt(categories.Count - 1)
            Loop
        End If

        outputs(outputs.Count - 1).Name = "Add Attribute"


    End Sub

    ''' <summary>
    ''' Rebuilds the given effectAttributes from scratch: unlinked outputs are dropped, an Add
    ''' Attribute output is ensured, categories are rebuilt if their count is off, and each
    ''' remaining attribute output is added with its category in pin order.
    ''' </summary>
    Public Sub setValues(ByVal attributes As effectAttributes)
        Me.attributes = attributes

        attributes.Clear()

        'remove unconnected output nodes from existing outputs
        If outputs.Count > 1 Then
            For x = outputs.Count - 1 To 0 Step -1
                If outputs(x).connectedPins.Count = 0 Then outputs.RemoveAt(x)
            Next
        End If

        'is there an add node existing?

        Dim hasAddNode As Boolean = False

        For x = 0 To outputs.Count - 1
            If outputs(x).Name = "Add Attribute" Then hasAddNode = True
        Next

        If Not hasAddNode Then
            addOutput("Add Attribute")
        End If

        'do we have the correct number of categories?
        If categories.Count <> outputs.Count - 1 Then

            fixCategories()
        End If

        If outputs.Count > 1 Then
            For a = 0 To outputs.Count - 2 'last item is not a value, it's an "add" node
                attributes.addAttribute(outputs(a).Name, categories(a))
            Next
        End If


    End Sub


    ''' <summary>
    ''' Categories are appended in saved order so they pair with outputs by position; each value
    ''' string is converted implicitly to the category enum.
    ''' </summary>
    Public Overrides Sub setState(ByVal state As List(Of container.nameValuePair))
        For Each pair In state
            If pair.name = "category" Then categories.Add(pair.value)
        Next

    End Sub

    Public Overrides Function getState() As List(Of container.nameValuePair)
        Dim lst As New List(Of container.nameValuePair)

        For x = 0 To categories.Count - 1
            Dim pair As New container.nameValuePair
            pair.name = "category"
            ' Saved as the enum's integer value, which setState converts back.
            pair.value = CInt(categories(x)).ToString
            lst.Add(pair)
        Next

        Return lst
    End Function

    ''' <summary>
    ''' Builds one category per attribute output by looking up its name in
    ''' AttributeRegistry.DefaultAttributeCategories and taking the first match; names that aren't
    ''' listed fall back to Shape.
    ''' </summary>
    Private Sub fixCategories()

        categories.Clear()

        For x = 0 To outputs.Count - 2
            Dim found As Boolean = False
            For y = 0 To AttributeRegistry.DefaultAttributeCategories.Count - 1
                If outputs(x).Name = AttributeRegistry.DefaultAttributeCategories(y).Attribute Then
                    categories.Add(AttributeRegistry.DefaultAttributeCategories(y).Category)
                    found = True
                    Exit For
                End If
            Next

            If Not found Then categories.Add(AttributeRegistry.AttributeCategory.Shape)

        Next

    End Sub

End Class

''' <summary>
''' Each input except the trailing Add Attribute pin is named after an attribute of the first
''' attributeNode in the shared node list, and getValues pairs those names with their input values.
''' </summary>
Public Class defaultsNode
    Inherits node

    Structure NameValue
        Dim name As String
        Dim value As Integer
    End Structure

    ''' <summary>
    ''' The node list given to the constructor, searched on every connection; the reference is kept,
    ''' not copied.
    ''' </summary>
    Private nodes As List(Of node)

    Dim bInit As Boolean = False

    Public Sub New(ByVal nodes As List(Of node))
        MyBase.New()

        Me.nodes = nodes

        Name = "Fixture Defaults"
        addInput("Add Attribute")

        Me.tooltip = "Define what attibutes for this fixture will default to."


    End Sub

    Public Overrides Sub process()

    End Sub

    Public Overrides Sub connected(p As nodePin)
        MyBase.connected(p)

        'populate list
        Dim attributeList As New List(Of String)
        Dim attribs As attributeNode = Nothing
        For x = 0 To nodes.Count - 1
            If TypeOf nodes(x) Is attributeNode Then
                attribs = nodes(x)
                Exit For
            End If
        Next

        Dim pins As New List(Of nodePin)
        attribs.getPins(pins)
        ' The last pin returned by getPins is left out, and only output pins contribute names.
        If pins.Count > 1 Then
            For y = 0 To pins.Count - 2
                If pins(y).direction = nodePin.pinDirection.output Then attributeList.Add(pins(y).Name)
            Next
        End If

        If attributeList.Count > 0 Then
            Dim tempDialog As New listDialog(attributeList)
            If tempDialog.ShowDialog = System.Windows.Forms.DialogResult.OK Then
                p.Name = tempDialog.value

                If inputs(inputs.Count - 1).connectedPins.Count > 0 Then addInput("Add Attribute")
            End If
        Else
            MsgBox("Adding a default attribute requires at least one fixture attribute")
            ' With no attribute to choose, the newest link on this pin is removed again.
            p.disconnect(p.connectedPins(p.connectedPins.Count - 1))

        End If
    End Sub

    Public Overrides Sub disconnected(p As nodePin)

        MyBase.disconnected(p)

        ' Resets the released pin to valInt16.
        p.pinFormat = nodePin.valueType.valInt16

        ' Trims trailing unlinked inputs down to at least one, then renames the last input Add
        ' Attribute so that a renamed pin left at the end becomes the free pin again.
        If inputs.Count > 1 Then
            Do While inputs(inputs.Count - 2).connectedPins.Count <= 0 'stop at the last connected index before the "add input" input
                inputs.RemoveAt(inputs.Count - 1)

                'cleanup last index
                If inputs.Count = 1 Then Exit Do
            Loop
        End If

        inputs(inputs.Count - 1).Name = "Add Attribute"

    End Sub

    Public Function getValues() As NameValue()

        ' When bInit is set, every unlinked input is removed once before reading, and the flag is
        ' cleared.
        If bInit Then
            'cleanup unconnected inputs
            If inputs.Count > 1 Then
                For x = inputs.Count - 1 To 0 Step -1
                    If inputs(x).connectedPins.Count = 0 Then inputs.RemoveAt(x)
                Next
            End If

            bInit = False
        End If

        ' The array has one slot per input except the trailing unconnected one, which the
        ' loop also leaves out.
        Dim values(inputs.Count - 2) As NameValue
        Dim tempStruct As NameValue

        For x = 0 To inputs.Count - 2
            tempStruct = Nothing
            tempStruct.name = inputs(x).Name
            ' getValue is converted implicitly to Integer, which rounds halves to even, so 2.5
            ' becomes 2.
            tempStruct.value = inputs(x).getValue
            values(x) = tempStruct
        Next

        Return values


    End Function

End Class
