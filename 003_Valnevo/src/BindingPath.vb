Imports System.Text
''' <summary>
''' A BindingPath is a simple hierachical path which points to a specific Bindable.
''' It essentially is one collection of nested Strings, which represents one path.
''' As BindingPaths represent actual paths, they will always have one root, which is the name of specific device driver or device.
''' Below the root follows the MIDI Ports for this MIDI device, if it's a MIDI related driver.
''' Below the MIDI ports the MIDI channels follow, which is followed by its notes or controls.
''' </summary>
''' <remarks></remarks>
Public Class BindingPath

#Region "Public Properties"
  ''' <summary>
  ''' The Path consists of a List of Strings which all together form a path.
  ''' </summary>
  ''' <remarks></remarks>
  Public Path As List(Of String)

#End Region

#Region "Constructors"
  ''' <summary>
  ''' Initializes a new, empty BindingPath.
  ''' </summary>
  ''' <remarks></remarks>
  Public Sub New()
    Path = New List(Of String)
  End Sub

  ''' <summary>
  ''' Initializes a new BindingPath with the given String as root.
  ''' </summary>
  ''' <remarks></remarks>
  Public Sub New(part As String)
    Path = New List(Of String)
    Path.Add(part)
  End Sub

#End Region

#Region "Methods"
  ''' <summary>
  ''' Appends another path part to the path and returns the result.
  ''' This operation does not modify the original path.
  ''' </summary>
  ''' <param name="part"></param>
  ''' <remarks></remarks>
  Public Function Append(part As String) As BindingPath
    ' The parts are copied into a new list, so appending never changes the path it was called on.
    Dim p = New BindingPath
    For Each s In Path
      p.Path.Add(s)
    Next
    p.Path.Add(part)
    Return p
  End Function

  ''' <summary>
  ''' Parses a String which represents a path and returns an object representing that path.
  ''' </summary>
  ''' <param name="path"></param>
  ''' <remarks></remarks>
  Public Shared Function Parse(path As String) As BindingPath
    ' Parse is the inverse of ToString only while no part contains "\". An empty string yields one
    ' empty part.
    Dim spl = path.Split("\")
    Dim p = New BindingPath

    For Each s In spl
      p.Path.Add(s)
    Next

    Return p
  End Function
#End Region

#Region "Overrides"
  ''' <summary>
  ''' Formats the whole path into one String to display it.
  ''' </summary>
  ''' <remarks></remarks>
  Public Overrides Function ToString() As String
    Dim sb = New StringBuilder
    For i = 0 To Path.Count - 1
      ' The separator goes only between parts, so {"Dev", "Input", "Channel 1"} formats as
      ' "Dev\Input\Channel 1".
      If i > 0 Then sb.Append("\")
      sb.Append(Path(i))
    Next
    Return sb.ToString
  End Function

  ''' <summary>
  ''' Compares two BindingPaths to determine wether their part are equals.
  ''' </summary>
  ''' <param name="obj"></param>
  ''' <remarks></remarks>
  Public Overrides Function Equals(obj As Object) As Boolean
    ' obj must be a non-null BindingPath, otherwise the cast or the Path access throws. Paths
    ' match only with equal length and equal parts in the same order.
    Dim bp = DirectCast(obj, BindingPath)
    If bp.Path.Count = Path.Count Then
      For i = 0 To Path.Count - 1
        If Path(i) <> bp.Path(i) Then
          Return False
        End If
      Next
      Return True
    Else
      Return False
    End If
  End Function
#End Region
End Class
