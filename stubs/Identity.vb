''' <summary>
''' Stand-in for the product-key validation, which cannot be had here. It refuses every key with a
''' reason and stores nothing, so no licensed action passes CheckLicense.
''' </summary>
Friend Module Identity

    Private Const Refusal As String = "Product keys cannot be validated in this build."

    ''' <summary>
    ''' The stored key for an image set's checksum: there is none.
    ''' </summary>
    Friend Function anm(ByVal checksum As String) As String
        Return String.Empty
    End Function

    Friend Function CheckKey(ByVal key As String, ByRef message As String) As Boolean
        message = Refusal
        Return False
    End Function

    Friend Sub SaveKey(ByVal key As String)
    End Sub

    Friend Sub anl(ByVal checksum As String, ByVal key As String)
    End Sub

    ''' <summary>
    ''' The current key: there is none.
    ''' </summary>
    Friend Function ano() As String
        Return String.Empty
    End Function

End Module
