''' <summary>
''' Trace output.
''' </summary>
Friend Module TraceLog

    ''' <summary>
    ''' Writes one trace line to the debug log.
    ''' </summary>
    Friend Sub WriteLine(ByVal text As String)
        DebugLog.LogLine(text)
    End Sub

End Module
