''' <summary>
''' Answers what the code shows modally while a test runs: a dialog of an expected type gets the
''' answer the test gave; every message box is closed and its text kept in Messages.
''' </summary>
Public Module Dialogs
    Public ReadOnly Messages As New List(Of String)
    Private ReadOnly answers As New List(Of KeyValuePair(Of Type, Action(Of Form)))
    Private WithEvents poll As Timer

    Public Sub Start()
        poll = New Timer With {.Interval = 50}
        poll.Start()
    End Sub

    ''' <summary>The next dialog of type T that opens gets this answer.</summary>
    Public Sub Answer(Of T As Form)(handle As Action(Of T))
        answers.Add(New KeyValuePair(Of Type, Action(Of Form))(GetType(T), Sub(f) handle(DirectCast(f, T))))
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
                Messages.Add(f.Controls.Cast(Of Control)().Select(Function(c) c.Text).Aggregate("", Function(a, b) a & b & " ") & f.Text)
                f.DialogResult = DialogResult.OK
                f.Close()
            End If
        Next
    End Sub
End Module
