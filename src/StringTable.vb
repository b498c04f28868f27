''' <summary>
''' Lookup of the program's hidden strings by id. This build carries
''' no text for the ids: every id gives the same content-free placeholder, "_s" followed by the
''' id's digits without the sign, which is never empty, is a valid lower-case XML name and holds no
''' braces or path characters.
''' </summary>
Friend Module StringTable

    Friend Function GetString(ByVal id As Integer) As String
        Return "_s" & Math.Abs(CLng(id)).ToString()
    End Function

End Module
