''' <summary>
''' Selects the item in the list at the given index.
''' </summary>
Public Class ListSelectionNode
    Inherits Node

    Public Sub New(ByVal container As NodeContainer)
        MyBase.New(container)

        inputFormat = NodePin.ValueType.valDynamic
        outputFormat = NodePin.ValueType.valDynamic
        Name = "List Selection"

        ' Input 0 is the index and the inputs after it are list items. connected and disconnected
        ' keep one unconnected input at the end as a spare for the next item.
        addInput("Index")
        addInput("1")
        ' Because the index pin is Int16, NodePin.setValue converts values arriving in other
        ' formats. For example, an Int8 value of 1 arrives here as 256.
        inputs(0).pinFormat = NodePin.ValueType.valInt16
        addOutput("Value")
        tooltip = "Select the item in the list at the given index."
    End Sub

    Public Overrides Sub process()
        If inputs.Count > 1 Then
            ' The Double from getValue is converted to Integer here.
            Dim index As Integer = inputs(0).getValue
            ' The upper bound leaves out the trailing spare input. With the inputs Index, 1, 2 and
            ' a spare 3, the accepted indices are 0 to 2.
            If index >= 0 AndAlso index < (inputs.Count - 1) Then
                ' The output takes the selected pin's format, so downstream pins convert the value
                ' according to the item's own type.
                outputs(0).setValue(inputs(index).getValue, inputs(index).pinFormat)
            End If
        End If
    End Sub

    Public Overrides Sub connected(ByVal p As NodePin)
        MyBase.connected(p)

        ' Connecting the last input adds a new spare named after its position. For example,
        ' connecting "1" when the inputs are Index and 1 adds "2".
        If inputs(inputs.Count - 1).ConnectedPins.Count > 0 Then
            addInput(inputs.Count.ToString())
        End If
    End Sub

    Public Overrides Sub disconnected(ByVal p As NodePin)
        MyBase.disconnected(p)

        ' The pin goes back to dynamic so that its next connection adopts the source's format,
        ' because setValue copies the format into a dynamic pin.
        p.pinFormat = NodePin.ValueType.valDynamic
        If inputs.Count > 2 Then
            ' While the second-to-last input is unconnected, the last input is removed and the
            ' remaining pins are renumbered. For example, Index, 1 (connected), 2, 3 becomes
            ' Index, 1, 2.
            While inputs(inputs.Count - 2).ConnectedPins.Count <= 0
                inputs.RemoveAt(inputs.Count - 1)
                Dim c As Integer = 0
                For Each pin As NodePin In inputs
                    If c > 0 Then
                        pin.Name = c.ToString()
                    Else
                        pin.Name = "Index"
                    End If
                    c += 1
                Next
                ' The loop stops at two inputs, so the first input and one item slot always
                ' remain.
                If inputs.Count = 2 Then Exit While
            End While
        End If
    End Sub
End Class

''' <summary>
''' Outputs the color in the list closest to the reference color input.
''' </summary>
Public Class ClosestColorNode
    Inherits Node

    Public Sub New(ByVal container As NodeContainer)
        MyBase.New(container)

        inputFormat = NodePin.ValueType.valColor
        outputFormat = NodePin.ValueType.valInt16
        Name = "Closest Color"
        addInput("Ref Color")
        addInput("1")
        addOutput("Index")
        tooltip = "Outputs the color in the list closest to the reference color input."
    End Sub

    Public Overrides Sub process()
        ' The search starts at candidate 1, so that candidate is reported when no later candidate
        ' is closer.
        Dim min_index As Integer = 1
        Dim min_r_diff As Integer
        Dim min_g_diff As Integer
        Dim min_b_diff As Integer
        Dim refColor As Color = Color.FromArgb(inputs(0).getValue())
        Dim testColor As Color
        Dim r_diff As Integer
        Dim g_diff As Integer
        Dim b_diff As Integer

        'Find the input color closest to the reference color by comparing the summed absolute R, G and B differences.
        If inputs.Count > 1 Then
            ' The loop stops before the trailing spare input. The best candidate's distance is
            ' recomputed from its pin on each pass.
            For c As Integer = 1 To inputs.Count - 2
                testColor = Color.FromArgb(inputs(c).getValue())
                r_diff = refColor.R - testColor.R
                g_diff = refColor.G - testColor.G
                b_diff = refColor.B - testColor.B

                Dim minColor As Color = Color.FromArgb(inputs(min_index).getValue())
                min_r_diff = refColor.R - minColor.R
                min_g_diff = refColor.G - minColor.G
                min_b_diff = refColor.B - minColor.B
                ' Because the comparison is strict, ties keep the lower index. With a reference of
                ' (100,100,100), candidate 1 at (90,100,100) and candidate 2 at (100,110,100) are
                ' both 10 away, so 1 is kept.
                If Math.Abs(r_diff) + Math.Abs(g_diff) + Math.Abs(b_diff) < Math.Abs(min_r_diff) + Math.Abs(min_g_diff) + Math.Abs(min_b_diff) Then min_index = c
            Next
        End If

        'Set the output to the color index with the smallest difference.
        outputs(0).setValue(min_index, outputFormat)
    End Sub

    Public Overrides Sub connected(ByVal p As NodePin)
        MyBase.connected(p)

        If inputs(inputs.Count - 1).ConnectedPins.Count > 0 Then
            addInput(inputs.Count.ToString())
        End If
    End Sub

    Public Overrides Sub disconnected(ByVal p As NodePin)
        MyBase.disconnected(p)

        ' This is the same trimming as in the list selection node, but here the pin formats are
        ' left unchanged.
        If inputs.Count > 2 Then
            While inputs(inputs.Count - 2).ConnectedPins.Count <= 0
                inputs.RemoveAt(inputs.Count - 1)
                Dim c As Integer = 0
                For Each pin As NodePin In inputs
                    If c > 0 Then
                        pin.Name = c.ToString()
                    Else
                        pin.Name = "Ref Color"
                    End If
                    c += 1
                Next
                If inputs.Count = 2 Then Exit While
            End While
        End If
    End Sub
End Class

''' <summary>
''' Combines red, green, and blue values into a single color. Each value represents a 0-255 color level.
''' </summary>
Public Class CombineColorsNode
    Inherits Node

    Public Sub New(ByVal container As NodeContainer)
        MyBase.New(container)

        Name = "Combine Colors"

        ' Because the inputs are Int8, NodePin.setValue divides Int16 sources by 256, which scales
        ' them toward the 0 to 255 range that Color.FromArgb requires.
        inputFormat = NodePin.ValueType.valInt8
        outputFormat = NodePin.ValueType.valColor
        addOutput("Color")
        addInput("R")
        addInput("G")
        addInput("B")

        tooltip = "Combine red green and blue values into a single color."
    End Sub

    Public Overrides Sub process()
        Dim c As Color = Color.FromArgb(inputs(0).getValue, inputs(1).getValue, inputs(2).getValue)
        ' The color is stored as its packed ARGB integer with alpha 255, so color pins can rebuild
        ' it with Color.FromArgb.
        outputs(0).setValue(c.ToArgb, NodePin.ValueType.valColor)
    End Sub
End Class
