''' <summary>
''' Counts debugger steps. AdvanceStep raises the permitted hold, and TryAdvanceStep consumes one
''' permit per call until the count reaches that hold. Setting either property zeroes the hold, and
''' a StepIndex change also resets the count.
''' </summary>
Public Class NodeDebugger
   Private _isDebugging As Boolean
   Public Property isDebugging() As Boolean
       Get
           Return _isDebugging
       End Get
       Set(value As Boolean)
           _isDebugging = value
           stepHold = 0
       End Set
   End Property

   Private _StepIndex As Integer
   Public Property StepIndex As Integer
       Get
           Return _StepIndex
       End Get
       Set(value As Integer)
           _StepIndex = value
           stepHold = 0
           Reset()
       End Set
   End Property
   Private advanceable As Boolean

   Private stepCount As Integer = 0
   Public stepHold As Integer = 0

   ''' <summary>
   ''' For example, after two AdvanceStep calls, two tries return True and the third returns False.
   ''' </summary>
   Public Function TryAdvanceStep() As Boolean
       If stepCount < stepHold Then
           stepCount += 1
           Return True
       End If
       Return False
   End Function
   Public Sub AdvanceStep()
       stepHold += 1
   End Sub
   Public Sub Reset()
       stepCount = 0
   End Sub
End Class
