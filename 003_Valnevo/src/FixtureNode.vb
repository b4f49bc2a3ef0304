''' <summary>
''' Collects 8-bit channel values on inputs numbered 1, 2, 3 and so on, with one spare input always
''' at the end. getValues returns the values of all inputs except the spare.
''' </summary>
Public Class FixtureNode
    Inherits Valnevo.Node

    Sub New(ByVal container As Valnevo.NodeContainer)
        MyBase.New(container)
        inputFormat = NodePin.ValueType.valInt8
        Name = "Fixture Output"

        addInput("1")

        tooltip = "Map values to the DMX channels used to control fixture attributes."
    End Sub

    ''' <summary>
    ''' Does nothing here; the values are read through getValues.
    ''' </summary>
    Public Overrides Sub process()

    End Sub

    Public Overrides Sub connected(ByVal p As NodePin)
        MyBase.connected(p)

        ' Once the last input is linked, a new spare numbered one higher is appended.
        If inputs(inputs.Count - 1).ConnectedPins.Count > 0 Then
            addInput((inputs.Count + 1).ToString)
        End If
    End Sub

    Public Overrides Sub disconnected(ByVal p As NodePin)
        MyBase.disconnected(p)

        ' Drops trailing idle inputs until the next-to-last one is linked, then renumbers the rest
        ' from 1 so the names stay consecutive.
        While inputs(inputs.Count - 2).ConnectedPins.Count <= 0

            inputs.RemoveAt(inputs.Count - 1)

            Dim i As Integer = 1
            For Each p2 As NodePin In inputs
                p2.Name = i.ToString
                i += 1
            Next

            If inputs.Count = 1 Then
                Exit While
            End If
        End While

    End Sub

    Public Function getValues() As Byte()
        If inputs.Count > 1 Then
            ' Leaves out the last input, which is the spare; 4 inputs give a 3-byte array.
            Dim values(inputs.Count - 2) As Byte
            For i As Integer = 0 To inputs.Count - 2
                values(i) = inputs(i).getValue
            Next

            Return values
        End If
        ' With only the spare present, returns a single zero byte instead of an empty array.
        Return New Byte() {0}
    End Function
End Class
