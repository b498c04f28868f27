Partial Friend Module CombinationSearch

    Private Sub RunSearch(ByVal job As SearchJob)
    End Sub

    Private Sub ReportStatus(ByVal text As String, ByVal first As Object, ByVal second As Object, ByVal third As Object)
    End Sub

End Module
