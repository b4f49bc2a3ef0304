''' <summary>
''' Keeps one output pin per fixture attribute that can be controlled, plus a last spare pin named
''' "Add Attribute". Connecting the spare opens a picker, renames the pin and appends a new spare.
''' Disconnecting trims unused pins back to one spare. The categories list parallels the named pins
''' and is persisted as state. setValues must run before process: it registers each named pin into
''' the effectAttributes object, and process copies those values back out index for index.
''' </summary>
Public Class AttributeNode
    Inherits Valnevo.Node

    Sub New(ByVal container As Valnevo.NodeContainer)

        MyBase.New(container)
        Name = "Attributes"
        addOutput("Add Attribute")
        tooltip = "Add attributes that are  available for Valnevo to control on this fixture."
    End Sub

    ''' <summary>
    ''' Set by setValues; until then process writes nothing.
    ''' </summary>
    Dim attributes As effectAttributes

    ''' <summary>
    ''' Entry i belongs to outputs(i); it should hold one entry fewer than outputs, because the last
    ''' pin is the spare.
    ''' </summary>
    Dim categories As New List(Of AttributeRegistry.AttributeCategory)

    Public Overrides Sub process()

        If Not IsNothing(attributes) Then
            Try
                For i As Integer = 0 To attributes.getAttributeCount - 1
                    ' Indexes line up because setValues added the attributes in output order. Any
                    ' exception ends the loop silently and leaves later outputs unchanged.
                    outputs(i).setValue(attributes.getAttributeByIndex(i).value, NodePin.ValueType.valInt16, False)
                Next
            Catch
            End Try
        End If
    End Sub

    Public Overrides Sub connected(ByVal p As NodePin)
        MyBase.connected(p)

        ' A count below 2 means this is the pin's first link, so extra links from an already named
        ' pin do not reopen the dialog.
        If p.ConnectedPins.Count < 2 Then
            Dim ns As New NodeAttributeDialog(p.Name)

            If ns.ShowDialog = Windows.Forms.DialogResult.OK Then

                If Not ns.Attribute = p.Name Then

                    'Check all outputs for a repeation
                    For i As Integer = 0 To outputs.Count - 1
                        If outputs(i).Name = ns.Attribute Then
                            MsgBox("An attribute can only be used once in a profile, please select a different attribute.", vbExclamation)
                            ns.Dispose()
                            ' Reopens the picker for the same pin after the warning, so the user
                            ' chooses again until the attribute is unique or the dialog is
                            ' cancelled.
                            Me.connected(p)
                            Exit Sub
                        End If
                    Next

                End If

                ' The spare has no category yet, so it appends one; a renamed existing pin
                ' replaces its entry at the same index.
                If p.Name = "Add Attribute" Then
                    categories.Add(ns.category)
                Else
                    For i As Integer = 0 To outputs.Count - 1
                        If outputs(i) Is p Then
                            categories(i) = ns.category
                        End If
                    Next
                End If

                p.Name = ns.Attribute

                ' Filling the spare appends a new one, so a free pin stays at the end.
                If outputs(outputs.Count - 1).ConnectedPins.Count > 0 Then
                    addOutput("Add Attribute")
                End If
            Else
                ' Cancel undoes every connection made to this pin.
                For i As Integer = p.ConnectedPins.Count - 1 To 0 Step -1
                    p.ConnectedPins(i).Disconnect(p, False)
                Next
            End If
            ns.Dispose()

        End If
    End Sub

    Public Overrides Sub disconnected(ByVal p As NodePin)
        MyBase.disconnected(p)
        p.pinFormat = NodePin.ValueType.valInt16

        If outputs.Count > 1 Then
            ' Trims from the end while the next-to-last pin is idle. For example [A linked, B, C,
            ' spare] drops spare, then C, and stops at A, leaving [A, B].
            While outputs(outputs.Count - 2).ConnectedPins.Count <= 0
                outputs.RemoveAt(outputs.Count - 1)
                If outputs.Count = 1 Then Exit While
            End While
        End If

        If categories.Count > outputs.Count - 1 Then
            ' Drops category entries past the named pins; 4 entries with 2 outputs are cut down to
            ' 1.
            While categories.Count >= outputs.Count
                categories.RemoveAt(categories.Count - 1)
            End While
        End If


        ' After trimming, the last pin becomes the spare again, whatever name it had.
        outputs(outputs.Count - 1).Name = "Add Attribute"

    End Sub


    Public Sub setValues(ByVal attributes As effectAttributes)

        Me.attributes = attributes

        ' The attribute set is rebuilt from the pins on every call.
        attributes.Clear()

        If outputs.Count > 1 Then
            ' Removes every unconnected pin, spare included, walking downward so removals do not
            ' shift indexes not yet visited.
            For i As Integer = outputs.Count - 1 To 0 Step -1
                If outputs(i).ConnectedPins.Count = 0 Then
                    outputs.RemoveAt(i)
                End If
            Next

        End If

        'Check all outputs for add attribute
        Dim aa As Boolean = False

        For i As Integer = 0 To outputs.Count - 1
            If outputs(i).Name = "Add Attribute" Then
                aa = True
            End If
        Next
        ' A spare is added only when no pin carries the Add Attribute name.
        If Not aa Then
            'Add another as the last is connected
            addOutput("Add Attribute")
        End If


        ' A count mismatch, such as after loading state, rebuilds the categories from the defaults
        ' by name.
        If categories.Count <> outputs.Count - 1 Then fixCategories()
        If outputs.Count > 1 Then
            For i As Integer = 0 To outputs.Count - 2
                attributes.addAttribute(outputs(i).Name, categories(i))
            Next
        End If

    End Sub

    Public Overrides Sub setState(ByVal state As System.Collections.Generic.List(Of Container.nameValuePair))
        For Each p As Container.nameValuePair In state
            If p.name = "category" Then
                ' Appends in saved order, which matches pin order; the list is not cleared first.
                categories.Add(CInt(p.value))
            End If
        Next
    End Sub

    Public Overrides Function getState() As System.Collections.Generic.List(Of Container.nameValuePair)
        Dim result As New List(Of Container.nameValuePair)

        Dim c As Container.nameValuePair

        For i As Integer = 0 To categories.Count - 1
            c.name = "category"
            ' Saves the enum's integer value as text, which setState reads back with CInt.
            c.value = CInt(categories(i)).ToString
            result.Add(c)
        Next

        Return result

    End Function

    ''' <summary>
    ''' Looks up each named pin in the default registry; a name with no match gets Shape.
    ''' </summary>
    Private Sub fixCategories()
        categories.Clear()

        For i As Integer = 0 To outputs.Count - 2

            Dim found As Boolean = False

            For j As Integer = 0 To AttributeRegistry.DefaultAttributeCategories.Count - 1
                If outputs(i).Name = AttributeRegistry.DefaultAttributeCategories(j).Attribute Then
                    categories.Add(AttributeRegistry.DefaultAttributeCategories(j).Category)
                    found = True
                    Exit For
                End If
            Next

            If Not found Then
                categories.Add(AttributeRegistry.AttributeCategory.Shape)
            End If
        Next

    End Sub

End Class
