''' <summary>
''' Trace output.
''' </summary>
Friend Module dj

    ''' <summary>
    ''' Writes one trace line to the debug log.
    ''' </summary>
    Friend Sub aij(ByVal text As String)
        DebugLog.LogLine(text)
    End Sub

End Module
