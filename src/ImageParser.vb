''' <summary>
''' Extent bookkeeping types.
''' </summary>
Friend Module ImageParser

    ''' <summary>
    ''' A run from Start to End; an End of -1 leaves the run open.
    ''' </summary>
    Friend NotInheritable Class SymbolEntry
        Friend Start As Long
        Friend [End] As Long
    End Class

End Module
