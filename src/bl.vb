''' <summary>
''' The deep scan engine.
''' </summary>
Friend Module bl

    Friend Sub xu()
    End Sub

    Friend Function xt() As Boolean
        Return True
    End Function

End Module
