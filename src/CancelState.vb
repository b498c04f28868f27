''' <summary>
''' The cancel flag: Stop raises it and long-running work polls it.
''' </summary>
Friend Module CancelState

    Friend Cancelled As Boolean = False

End Module
