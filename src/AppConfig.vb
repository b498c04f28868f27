''' <summary>
''' The program's start-up settings, set once by Launcher before the splash screen.
''' </summary>
Friend Module AppConfig

    Friend Prompt As String = String.Empty
    Friend Title As String = String.Empty
    Friend Interactive As Boolean = False
    Friend Version As String = String.Empty
    Friend Committed As Boolean = False

    Friend Sub atp(ByVal text As String)
        Prompt = text
    End Sub

    Friend Sub atr(ByVal text As String)
        Title = text
    End Sub

    Friend Sub asr(ByVal flag As Boolean)
        Interactive = flag
    End Sub

    Friend Sub atj(ByVal text As String)
        Version = text
    End Sub

    ''' <summary>
    ''' Marks the settings complete.
    ''' </summary>
    Friend Sub aul()
        Committed = True
    End Sub

End Module
