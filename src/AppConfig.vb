''' <summary>
''' The program's start-up settings, set once by Launcher before the splash screen.
''' </summary>
Friend Module AppConfig

    Friend Prompt As String = String.Empty
    Friend Title As String = String.Empty
    Friend Interactive As Boolean = False
    Friend Version As String = String.Empty
    Friend Committed As Boolean = False

    Friend Sub SetPrompt(ByVal text As String)
        Prompt = text
    End Sub

    Friend Sub SetTitle(ByVal text As String)
        Title = text
    End Sub

    Friend Sub SetInteractive(ByVal flag As Boolean)
        Interactive = flag
    End Sub

    Friend Sub SetVersion(ByVal text As String)
        Version = text
    End Sub

    ''' <summary>
    ''' Marks the settings complete.
    ''' </summary>
    Friend Sub Commit()
        Committed = True
    End Sub

End Module
