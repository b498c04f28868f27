''' <summary>
''' Starts and ends the program's services around the main window.
''' </summary>
Friend Module Session

    Friend Sub StartServices()
        DebugLog.OpenLogFromArgs()
        PersistentStore.Initialize()
        ObjectCache.Initialize()
        Signatures.InitValidTags()
        FileSignatures.RunFromCommandLine()
    End Sub

    Friend Sub StopServices()
        ObjectCache.Shutdown()
        PersistentStore.Save()
        DebugLog.CloseLog()
    End Sub

End Module
