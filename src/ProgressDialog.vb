''' <summary>
''' Shows the modeless ProgressForm while the window's own thread does long work.
''' </summary>
Friend Module ProgressDialog

    Private _form As ProgressForm = Nothing

    ''' <summary>
    ''' Shows message; abortable shows the Abort button and showBar the progress bar.
    ''' </summary>
    Friend Sub ShowProgress(ByVal message As String, ByVal abortable As Boolean, ByVal showBar As Boolean)
        HideProgress()
        _form = New ProgressForm()
        _form.LabelMessage.Text = message
        _form.ButtonCancel.Visible = abortable
        _form.ProgressBar1.Visible = showBar
        _form.LabelProgress.Visible = showBar
        _form.Show()
        _form.Refresh()
    End Sub

    Friend Sub HideProgress()
        If _form IsNot Nothing Then
            _form.Close()
            _form.Dispose()
            _form = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Sets the bar to a fraction from 0 to 1.
    ''' </summary>
    Friend Sub SetProgressFraction(ByVal fraction As Double)
        If _form Is Nothing Then
            Return
        End If
        Dim value As Integer = CInt(Math.Max(0, Math.Min(1, fraction)) * _form.ProgressBar1.Maximum)
        _form.ProgressBar1.Value = value
        _form.LabelProgress.Text = (value \ 10).ToString() & " %"
    End Sub

    ''' <summary>
    ''' True once Abort has been pressed on the shown dialog.
    ''' </summary>
    Friend Function IsProgressAborted() As Boolean
        Return _form IsNot Nothing AndAlso _form._cancelled
    End Function

End Module
