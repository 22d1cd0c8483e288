Imports System.Reflection

''' <summary>
''' Answers what the code shows modally while a test runs: a dialog of an expected type gets the
''' answer the test gave; a message box is closed with the reply queued for it (else its first
''' button) and its text kept in Messages.
''' </summary>
Public Module Dialogs
    Public ReadOnly Messages As New List(Of String)
    Private ReadOnly answers As New List(Of KeyValuePair(Of Type, Action(Of Form)))
    Private ReadOnly replies As New Queue(Of DialogResult)
    Private WithEvents poll As Timer

    Public Sub Start()
        poll = New Timer With {.Interval = 50}
        poll.Start()
    End Sub

    ''' <summary>The next dialog of type T that opens gets this answer.</summary>
    Public Sub Answer(Of T As Form)(handle As Action(Of T))
        answers.Add(New KeyValuePair(Of Type, Action(Of Form))(GetType(T), Sub(f) handle(DirectCast(f, T))))
    End Sub

    ''' <summary>The next message box is closed with this result.</summary>
    Public Sub Reply(result As DialogResult)
        replies.Enqueue(result)
    End Sub

    Private Sub Tick(sender As Object, e As EventArgs) Handles poll.Tick
        For Each f As Form In Application.OpenForms.Cast(Of Form)().ToList()
            If Not f.Visible OrElse Not f.Modal Then Continue For
            Dim i = answers.FindIndex(Function(a) a.Key Is f.GetType())
            If i >= 0 Then
                Dim handle = answers(i).Value
                answers.RemoveAt(i)
                handle(f)
            ElseIf f.GetType().Name.Contains("MessageBox") Then
                Dim flags = BindingFlags.NonPublic Or BindingFlags.Instance
                Messages.Add(CStr(f.GetType().GetField("msgbox_text", flags).GetValue(f)))
                Dim buttons = DirectCast(f.GetType().GetField("buttons", flags).GetValue(f), Button())
                Dim reply = If(replies.Count > 0, replies.Dequeue().ToString(), buttons(0).Text.Replace("&", ""))
                buttons.First(Function(b) b IsNot Nothing AndAlso b.Text.Replace("&", "") = reply).PerformClick()
            End If
        Next
    End Sub
End Module
