' Bridges a serial control surface to a user-supplied IronPython script. SerialOutput opens the
' port, exposes the button, encoder, LCD, group, cue and tool objects to one script scope, and
' runs the script once so it can define its functions. Each incoming serial line updates button
' and encoder state and then calls the script's input(); outputSerial calls output() and sends the
' LCD slots back. Script runs and state updates share one lock, so the serial event thread and the
' caller of outputSerial do not run script code at the same time. Encoder movement is
' read-and-clear, so each delta is seen only during the input() call that follows it.
Imports IronPython.Hosting
Imports Microsoft.Scripting
Imports Microsoft.Scripting.Hosting

Public Class SerialOutput
    ''' <summary>
    ''' WithEvents lets Receiver handle the port's DataReceived event, which SerialPort raises on a
    ''' secondary thread rather than on the caller's thread.
    ''' </summary>
    Private WithEvents COMPort As New System.IO.Ports.SerialPort
    Private code As String
    ''' <summary>
    ''' The counts passed to these classes are highest indices, not sizes: each class creates one
    ''' more entry, giving 23 buttons, 12 encoders and 16 LCD slots. The 16 slots match the sixteen
    ''' pairs that outputSerial sends.
    ''' </summary>
    Public Buttons As New ButtonClass(22)
    Public Encoders As New EncoderClass(11)
    Public LCDSlots As New LCDClass(15)

    Public Groups As GroupManager
    Public SelectedGroups As GroupManager
    Public Palettes As PaletteManager
    Public Effects As effectContainer
    Public Tools As New WingTools
    Public BaseCalls As New Base

    ''' <summary>
    ''' Reused buffer for the LCD frame; it is only touched inside the syncRoot lock in
    ''' outputSerial.
    ''' </summary>
    Dim str As New Text.StringBuilder

    Dim pyEngine As ScriptEngine = Nothing
    Dim pyRuntime As ScriptRuntime = Nothing
    Dim pyScope As ScriptScope = Nothing
    Dim compiled As CompiledCode
    ''' <summary>
    ''' Guards script execution and device state. Monitor locks are re-entrant, so
    ''' CompileSourceAndExecute can take the lock again while Receiver or outputSerial already hold
    ''' it.
    ''' </summary>
    Private ReadOnly syncRoot As New Object

#Region "Full Serial Commands"
    Sub New(strCode As String, grps As Group, sel As List(Of Group))
        Me.code = strCode
        Groups = New GroupManager(grps)
        SelectedGroups = New GroupManager(sel)
        ' Only a port named COM6 is used. Without it the port stays closed and the script is still
        ' compiled, but endSerial and outputSerial do nothing.
        If System.IO.Ports.SerialPort.GetPortNames().Contains("COM6") Then
            COMPort.PortName = "COM6"
            COMPort.BaudRate = 9600
            COMPort.ReadTimeout = 200
            Try
                COMPort.Open()
            Catch ex As Exception
                Log.logError(ex.Message, ex.StackTrace)
                ' Leaving here skips the script engine setup, so pyEngine stays Nothing and every
                ' later CompileSourceAndExecute call does nothing.
                Exit Sub
            End Try
            ' Writes '*' once after opening; endSerial writes '^' before closing.
            COMPort.Write("*")
        End If

        If pyEngine Is Nothing Then
            pyEngine = Python.CreateEngine()
            pyScope = pyEngine.CreateScope()
            ' Each object is bound by reference, so whatever the script changes (LCD text, group
            ' attributes) is what outputSerial and the host read afterwards.
            pyScope.SetVariable("lcd", LCDSlots)
            pyScope.SetVariable("encoders", Encoders)
            pyScope.SetVariable("buttons", Buttons)
            pyScope.SetVariable("groups", Groups)
            pyScope.SetVariable("selectedGroups", SelectedGroups)
            pyScope.SetVariable("base", BaseCalls)
            pyScope.SetVariable("tools", Tools)
            Try
                ' Running the whole script defines its functions in pyScope, and the later input()
                ' and output() calls resolve against that scope. On a script error the port is
                ' closed before the exception propagates, so a failed construction leaves no open
                ' port.
                CompileSourceAndExecute(code)
            Catch
                endSerial()
                Throw
            End Try
        End If
    End Sub

    Private Sub CompileSourceAndExecute(code As String)
        SyncLock syncRoot
            If Not IsNothing(pyEngine) Then
                ' AutoDetect lets the same method run both the full script and single expressions
                ' such as input(). Compilation happens on every call, including once for each
                ' serial line.
                Dim source As ScriptSource = pyEngine.CreateScriptSourceFromString(code, SourceCodeKind.AutoDetect)
                compiled = source.Compile()
                compiled.Execute(pyScope)
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Only stores the text. In this class the stored script is compiled only by the constructor.
    ''' </summary>
    Public Sub setCode(strCode As String)
        Me.code = strCode
    End Sub

    Public Sub setTime(strTime As String)
        BaseCalls.setTime(strTime)
    End Sub

    Public Sub endSerial()
        If COMPort.IsOpen Then
            COMPort.Write("^")
            COMPort.Close()
        End If
    End Sub

    Private Sub Receiver(sender As Object, e As System.IO.Ports.SerialDataReceivedEventArgs) Handles COMPort.DataReceived
        Try
            ' ReadLine waits up to the 200 ms ReadTimeout for a newline. A timeout is swallowed by
            ' the empty TimeoutException handler below, which drops that event.
            Dim str As String = COMPort.ReadLine()
            Dim val As Integer

            SyncLock syncRoot
                Try
                    ' Searches from the highest index down because a line for e10 also contains
                    ' e1. Descending order matches e10 first, and Exit For stops there.
                    For v As Integer = Encoders.getCount() - 1 To 0 Step -1
                        If str.Contains("e" & v) Then
                            ' The last character is joined with "1" and converted to Integer. A
                            ' line ending in '-' yields -1, and one ending in '+' yields 1.
                            val = (str.Substring(str.Length - 1, 1) + "1")
                            Encoders.setValue(v, val)
                            Exit For
                        End If
                    Next

                    For v As Integer = 0 To Buttons.getCount() - 1
                        ' The trailing underscore keeps b1_ from matching b10_. The last
                        ' character, e.g. '1' or '0', becomes an Integer and then the Boolean
                        ' parameter, where nonzero means True.
                        If str.Contains("b" & v & "_") Then
                            val = (str.Substring(str.Length - 1, 1))
                            Buttons.setValue(v, val)
                        End If
                    Next

                    ' Runs after the state update, so the script's input() sees this line's button
                    ' and encoder values.
                    CompileSourceAndExecute("input()")
                Finally
                    ' Reading each encoder clears it, so a delta lives for only this one input()
                    ' call, even when the script throws.
                    For v As Integer = 0 To Encoders.getCount() - 1
                        Encoders.getValue(v)
                    Next
                End Try
            End SyncLock
        Catch ex As TimeoutException
        Catch ex As Exception
            Log.logError(ex.Message, ex.StackTrace)
        End Try
    End Sub

    Public Sub outputSerial()
        If COMPort.IsOpen Then
            SyncLock syncRoot
            ' output() runs first so the script can fill the LCD slots before they are framed.
            CompileSourceAndExecute("output()")

            'Write LCD
            str.Clear()
            str.Append(LCDSlots.getLabel(0))
            str.Append(LCDSlots.getValue(0))
            str.Append(LCDSlots.getLabel(1))
            str.Append(LCDSlots.getValue(1))
            str.Append(LCDSlots.getLabel(2))
            str.Append(LCDSlots.getValue(2))
            str.Append(LCDSlots.getLabel(3))
            str.Append(LCDSlots.getValue(3))
            str.Append(LCDSlots.getLabel(4))
            str.Append(LCDSlots.getValue(4))
            str.Append(LCDSlots.getLabel(5))
            str.Append(LCDSlots.getValue(5))
            str.Append(LCDSlots.getLabel(6))
            str.Append(LCDSlots.getValue(6))
            str.Append(LCDSlots.getLabel(7))
            str.Append(LCDSlots.getValue(7))
            str.Append(LCDSlots.getLabel(8))
            str.Append(LCDSlots.getValue(8))
            str.Append(LCDSlots.getLabel(9))
            str.Append(LCDSlots.getValue(9))
            str.Append(LCDSlots.getLabel(10))
            str.Append(LCDSlots.getValue(10))
            str.Append(LCDSlots.getLabel(11))
            str.Append(LCDSlots.getValue(11))
            str.Append(LCDSlots.getLabel(12))
            str.Append(LCDSlots.getValue(12))
            str.Append(LCDSlots.getLabel(13))
            str.Append(LCDSlots.getValue(13))
            str.Append(LCDSlots.getLabel(14))
            str.Append(LCDSlots.getValue(14))
            str.Append(LCDSlots.getLabel(15))
            str.Append(LCDSlots.getValue(15))
            COMPort.Write(str.ToString())
            End SyncLock

        End If
    End Sub
#End Region

End Class
''' <summary>
''' Holds one pending scaled movement per encoder, plus the tick time of that encoder's last nonzero
''' movement.
''' </summary>
Public Class EncoderClass
    Private EncoderList As List(Of Integer) = New List(Of Integer)()
    Private EncoderDelay As List(Of Long) = New List(Of Long)()

    Public Sub New(count As Integer)
        ' 0 To count is inclusive, so count + 1 entries are created.
        For i As Integer = 0 To count
            EncoderList.Add(0)
            EncoderDelay.Add(0)
        Next i
    End Sub

    Public Sub setValue(index As Integer, value As Integer)
        ' DateTime ticks are 100 ns, so 1,000,000 ticks is 100 ms. The initial timestamp of 0
        ' makes the first movement count as slow.
        Dim delay As Long = DateTime.Now.Ticks - EncoderDelay(index)
        ' A zero step is ignored and does not refresh the timestamp.
        If value <> 0 Then
            ' Acceleration: a step more than 100 ms after the previous one is scaled by 10, a
            ' faster one by 1024, so -1 becomes -10 or -1024. The result replaces any unread
            ' movement rather than adding to it.
            If delay > 1000000 Then
                EncoderList(index) = value * 10
            Else
                EncoderList(index) = value * 1024
            End If
            EncoderDelay(index) = DateTime.Now.Ticks
        End If
    End Sub

    Public Function getValue(index As Integer) As Integer
        ' Read-and-clear: a second read without a new setValue returns 0.
        Dim ret As Integer = EncoderList(index)
        EncoderList(index) = 0
        Return ret
    End Function

    Public Function getCount() As Integer
        Return EncoderList.Count
    End Function
End Class

Public Class ButtonClass
    Private ButtonList As List(Of Boolean) = New List(Of Boolean)()

    Public Sub New(count As Integer)
        ' Creates count + 1 buttons, all False.
        For i As Integer = 0 To count
            ButtonList.Add(False)
        Next i
    End Sub

    Public Sub setValue(index As Integer, value As Boolean)
        ButtonList(index) = value
    End Sub

    Public Function getValue(index As Integer) As Boolean
        Return ButtonList(index)
    End Function

    Public Function getCount() As Integer
        Return ButtonList.Count
    End Function
End Class

Public Class LCDClass
    Private Structure block
        Dim label As String
        Dim value As String
    End Structure

    ''' <summary>
    ''' block is a value type, so the setters copy an element out, change it and store it back with
    ''' blocks(index) = bl.
    ''' </summary>
    Private blocks As List(Of block) = New List(Of block)()

    Public Sub New(numSlots As Integer)
        ' 0 To numSlots makes numSlots + 1 slots. Centring a single space leaves each label and
        ' value as eight spaces.
        For i As Integer = 0 To numSlots
            blocks.Add(New block)
            setLabel(i, " ")
            setValue(i, " ")
        Next
    End Sub

    Public Sub setLabel(index As Integer, strLabel As String)
        Dim bl As block = blocks(index)
        ' Text of eight or more characters is cut to its first eight. Shorter text is centred in
        ' eight characters. Math.Round rounds halves to even, so "abc" gets round(2.5) = 2 leading
        ' spaces and three trailing ("  abc   "). An empty string becomes eight spaces.
        If strLabel.Length > 7 Then
            bl.label = strLabel.Substring(0, 8)
        Else
            Dim rtn As New Text.StringBuilder
            Dim offset As Integer = Math.Round((8 - strLabel.Length) / 2)
            rtn.Append(strLabel)
            For a As Integer = 0 To offset - 1
                rtn.Insert(0, " ")
            Next

            While rtn.Length <> 8
                rtn.Append(" ")
            End While

            bl.label = rtn.ToString()
        End If
        blocks(index) = bl
    End Sub

    ''' <summary>
    ''' Same centring rule as setLabel, applied to the value half of the slot.
    ''' </summary>
    Public Sub setValue(index As Integer, strValue As String)
        Dim bl As block = blocks(index)
        If strValue.Length > 7 Then
            bl.value = strValue.Substring(0, 8)
        Else
            Dim rtn As New Text.StringBuilder
            Dim offset As Integer = Math.Round((8 - strValue.Length) / 2)
            rtn.Append(strValue)
            For a As Integer = 0 To offset - 1
                rtn.Insert(0, " ")
            Next

            While rtn.Length <> 8
                rtn.Append(" ")
            End While

            bl.value = rtn.ToString()
        End If
        blocks(index) = bl
    End Sub

    Public Sub setValue(index As Integer, value As Integer)
        ' The Integer is converted implicitly to String and centred the same way; e.g. 42 becomes
        ' "   42   ".
        Dim str_value As String = value
        Dim bl As block = blocks(index)
        If str_value.Length > 7 Then
            bl.value = str_value.Substring(0, 8)
        Else
            Dim rtn As New Text.StringBuilder
            Dim offset As Integer = Math.Round((8 - str_value.Length) / 2)
            rtn.Append(str_value)
            For a As Integer = 0 To offset - 1
                rtn.Insert(0, " ")
            Next

            While rtn.Length <> 8
                rtn.Append(" ")
            End While

            bl.value = rtn.ToString()
        End If
        blocks(index) = bl
    End Sub

    Public Function getLabel(index As Integer) As String
        Return blocks(index).label
    End Function

    Public Function getValue(index As Integer) As String
        Return blocks(index).value
    End Function
End Class

''' <summary>
''' Gives the script a view of a list of groups. With no ID, reads use the last group while writes
''' go to every group.
''' </summary>
Public Class GroupManager
    Private groups As List(Of Group) = New List(Of Group)
    Public Sub New(grp As Group)
        groups.Add(grp)
    End Sub

    Public Sub New(grp As List(Of Group))
        ' Keeps the caller's list itself, not a copy, so later changes to that list are visible
        ' here.
        groups = grp
    End Sub

    Public Function getName() As String
        If groups.Count > 0 Then
            Return groups(groups.Count - 1).getName()
        Else
            Return "No Group"
        End If
    End Function

    ''' <summary>
    ''' An ID is parsed as a Guid and resolved through findByID on the first group; an empty list or
    ''' an unknown ID returns 0. The loop returns on its first pass, so the result is the attribute
    ''' at index attribute when the shadow list has any attributes, and 0 otherwise.
    ''' </summary>
    Public Function getAttribute(attribute As Integer, Optional groupID As String = "") As Integer
        If groups.Count > 0 Then
            Dim grp As Group
            If groupID = "" Then
                grp = groups.Item(groups.Count - 1)
            Else
                grp = groups.Item(0).findByID(New Guid(groupID))
                If IsNothing(grp) Then Return 0
            End If
            Dim [shadows] As AttributeList = grp.getShadows()

            For i As Integer = 0 To [shadows].getAttributeCount() - 1
                Return [shadows].getAttributeByIndex(attribute).value
            Next
            [shadows] = Nothing
        End If
        Return 0
    End Function

    Public Sub setAttribute(attr As Integer, value As Integer, Optional groupID As String = "")
        ' Clamps to 0..65535 before writing; e.g. 70000 is written as 65535 and -5 as 0.
        If value > 65535 Then value = 65535
        If value < 0 Then value = 0
        If groups.Count > 0 Then
            If groupID = "" Then
                For Each g As Group In groups
                    g.setSingleAttribute(attr, value, True, False)
                Next
            Else
                Dim grp As Group = groups.Item(0).findByID(New Guid(groupID))
                If Not IsNothing(grp) Then
                    grp.setSingleAttribute(attr, value, True, False)
                End If
            End If

        End If
    End Sub
End Class

''' <summary>
''' Holds the clock and cue-name strings for the script, and turns the script's play/next/previous
''' calls into evCueControls events for whoever handles them.
''' </summary>
Public Class Base
    Dim CurrentTime As String = "00:00:00"
    Dim CueName As String = " "

    Public Event evCueControls(b As CueControlsPanel.buttonType)

    Public Sub setTime(strTime As String)
        CurrentTime = strTime
    End Sub

    Public Function getTime() As String
        Return CurrentTime
    End Function

    Public Sub setCueName(strName As String)
        CueName = strName
    End Sub

    Public Function getCueName() As String
        Return CueName
    End Function

    Public Sub play()
        RaiseEvent evCueControls(CueControlsPanel.buttonType.PlayButton)
    End Sub

    Public Sub nextCue()
        RaiseEvent evCueControls(CueControlsPanel.buttonType.NextCue)
    End Sub

    Public Sub previousCue()
        RaiseEvent evCueControls(CueControlsPanel.buttonType.PreviousCue)
    End Sub
End Class

Public Class WingTools
    Public Function toPercent(i As Integer) As String
        Dim sb As New Text.StringBuilder
        ' Maps 0..65535 to 0..100 and pads to at least two digits. For example, 32768 gives "50",
        ' 300 gives "00" and 65535 gives "100", and anything above 65535 is capped at "100".
        Dim result As Integer = Math.Round(i / 65535 * 100)
        If result > 100 Then result = 100
        sb.Append(CStr(result))
        If sb.Length <= 2 Then
            While sb.Length <> 2
                sb.Insert(0, "0")
            End While
        End If
        Return sb.ToString()
    End Function
End Class
