''' <summary>
''' The deep scan's data folder and its saved dataset.
''' </summary>
Friend Module DataCache

    Friend DataDirectory As String = String.Empty

    Friend Sub SaveDataset()
    End Sub

    Friend Function LoadDataset(ByVal folder As String) As Boolean
        Return False
    End Function

End Module
