''' <summary>
''' Progress of the three deep-scan phases, each from 0 to PhaseDone, written by the scan and read
''' by the window's timer.
''' </summary>
Friend Module ProgressReporter

    ''' <summary>
    ''' The value that marks a phase done; it fits the bars' maximum.
    ''' </summary>
    Friend Const PhaseDone As Integer = 1000

    Private ReadOnly _phases(2) As Integer

    ''' <summary>
    ''' Reads the three phases.
    ''' </summary>
    Friend Sub ReadPhases(ByRef phase1 As Integer, ByRef phase2 As Integer, ByRef phase3 As Integer)
        SyncLock _phases
            phase1 = _phases(0)
            phase2 = _phases(1)
            phase3 = _phases(2)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Sets phase 1, 2 or 3 to a fraction of the work done, from 0 to 1.
    ''' </summary>
    Friend Sub SetPhase(ByVal phase As Integer, ByVal subPhase As Integer, ByVal fraction As Double)
        SyncLock _phases
            _phases(phase - 1) = CInt(Math.Max(0, Math.Min(1, fraction)) * PhaseDone)
        End SyncLock
    End Sub

End Module
