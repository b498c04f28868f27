''' <summary>
''' Turns the frames' description into the lines the disk search reads.
''' </summary>
Friend Module Tokenizer

    Friend Function Transform(ByVal mode As Integer, ByVal text As String) As String
        Return String.Empty
    End Function

End Module
