Imports System.Reflection

''' <summary>
''' Answers the message boxes that the code under test shows: while it lives, a timer on the
''' creating thread finds each open message box, records its text and clicks the button named by
''' the next answer (the first button when no answers are left).
''' </summary>
Friend NotInheritable Class DialogAnswerer
    Implements IDisposable

    Private WithEvents _timer As New Timer()
    Private ReadOnly _answers As Queue(Of String)
    Friend ReadOnly Seen As New List(Of String)
    ''' <summary>Runs before each message box is answered, when set.</summary>
    Friend Answering As Action

    Friend Sub New(ByVal ParamArray answers As String())
        _answers = New Queue(Of String)(answers)
        _timer.Interval = 50
        _timer.Start()
    End Sub

    Private Sub Answer(ByVal sender As Object, ByVal e As EventArgs) Handles _timer.Tick
        For Each form As Form In New List(Of Form)(Application.OpenForms.Cast(Of Form)())
            If form.GetType().Name <> "MessageBoxForm" OrElse Not form.Visible Then
                Continue For
            End If
            Dim flags As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Instance
            Seen.Add(form.Text & ": " & CStr(form.GetType().GetField("msgbox_text", flags).GetValue(form)))
            Dim buttons As Button() = CType(form.GetType().GetField("buttons", flags).GetValue(form), Button())
            If Answering IsNot Nothing Then Answering()
            Dim wanted As String = If(_answers.Count > 0, _answers.Dequeue(), Nothing)
            For Each button As Button In buttons
                If button IsNot Nothing AndAlso (wanted Is Nothing OrElse button.Text.Replace("&", "") = wanted) Then
                    button.PerformClick()
                    Exit For
                End If
            Next
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _timer.Stop()
        _timer.Dispose()
    End Sub

End Class
