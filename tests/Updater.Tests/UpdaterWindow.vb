Imports System.Reflection
Imports System.Threading

''' <summary>
''' What frmUpdater showed: the notes box, whether Update was enabled, the message boxes it put up,
''' and whether it closed.
''' </summary>
<Serializable>
Public Class Outcome
    Public Notes As String
    Public UpdateEnabled As Boolean
    Public Messages As New List(Of String)
    Public Closed As Boolean
End Class

''' <summary>
''' Runs frmUpdater inside the program folder's application domain, on a thread of its own as the
''' program does: Show runs frmUpdater_Load, then the named button (if any) is clicked and the
''' form's messages are pumped until it closes. Each message box is read and closed (OK) as it
''' appears, so nothing waits for a user.
''' </summary>
Public Class UpdaterWindow
    Inherits MarshalByRefObject

    Public Function Run(ByVal button As String) As Outcome
        Dim outcome As New Outcome
        Dim window As New Thread(
            Sub()
                Dim form As New frmUpdater
                Dim boxes As New Windows.Forms.Timer With {.Interval = 50}
                AddHandler boxes.Tick, Sub() CloseMessageBoxes(form, outcome)
                boxes.Start()
                form.Show()
                If Not form.IsDisposed Then
                    outcome.Notes = form.Controls("txtNotes").Text
                    outcome.UpdateEnabled = form.Controls("btnUpdate").Enabled
                    If button IsNot Nothing Then
                        CType(form.Controls(button), Button).PerformClick()
                        Dim deadline As Date = Date.Now.AddSeconds(30)
                        Do Until form.IsDisposed OrElse Date.Now > deadline
                            Application.DoEvents()
                            Thread.Sleep(10)
                        Loop
                    End If
                End If
                outcome.Closed = form.IsDisposed
                boxes.Dispose()
                form.Dispose()
            End Sub)
        window.SetApartmentState(ApartmentState.STA)
        window.Start()
        window.Join()
        Return outcome
    End Function

    Private Shared Sub CloseMessageBoxes(ByVal form As Form, ByVal outcome As Outcome)
        For Each box In Application.OpenForms.Cast(Of Form)().Where(Function(open) open IsNot form).ToList()
            ' Mono's message box keeps its text in the field msgbox_text.
            outcome.Messages.Add(CStr(box.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(box)))
            box.Close()
        Next
    End Sub
End Class
