''' <summary>
''' Services of the hosting application: the message pump, opening addresses, restarting.
''' </summary>
Friend Module AppHost

    ''' <summary>
    ''' Lets the window process its pending messages inside a long loop.
    ''' </summary>
    Friend Sub ProcessEvents()
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Formats a duration in seconds for the remaining-time estimate, for example "2 hours 5
    ''' minutes", "3 minutes" or "40 seconds".
    ''' </summary>
    Friend Function FormatDuration(ByVal seconds As Double) As String
        Dim span As TimeSpan = TimeSpan.FromSeconds(Math.Max(0, Math.Round(seconds)))
        If span.TotalHours >= 1 Then
            Return CInt(Math.Floor(span.TotalHours)).ToString() & " hours " & span.Minutes.ToString() & " minutes"
        End If
        If span.TotalMinutes >= 1 Then
            Return span.Minutes.ToString() & " minutes"
        End If
        Return span.Seconds.ToString() & " seconds"
    End Function

    ''' <summary>
    ''' True for a physical drive path, \\.\PhysicalDriveN.
    ''' </summary>
    Friend Function IsPhysicalDrivePath(ByVal path As String) As Boolean
        Return path.StartsWith("\\.\PhysicalDrive", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Opens an address with the system's handler, and says so when nothing can open it.
    ''' </summary>
    Friend Sub StartProcess(ByVal owner As Form, ByVal target As String)
        Try
            Process.Start(target)
        Catch ex As Exception
            MessageBox.Show(owner, "Cannot open " & target & ": " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Brings a newly loaded window to the front.
    ''' </summary>
    Friend Sub ShowWindowXP(ByVal form As Form)
        form.BringToFront()
    End Sub

    ''' <summary>
    ''' Starts the program again with the same arguments, then ends this instance.
    ''' </summary>
    Friend Sub RestartApplication(ByVal owner As Form, ByVal message As String)
        TraceLog.WriteLine(message)
        Dim args As String() = Environment.GetCommandLineArgs()
        Dim host As String = Process.GetCurrentProcess().MainModule.FileName
        Dim first As Integer = 0
        If String.Equals(IO.Path.GetFullPath(host), IO.Path.GetFullPath(args(0)), StringComparison.OrdinalIgnoreCase) Then
            first = 1
        End If
        Dim arguments As String = String.Empty
        For i As Integer = first To args.Length - 1
            arguments &= """" & args(i) & """ "
        Next
        Try
            Process.Start(host, arguments.Trim())
        Catch ex As Exception
            MessageBox.Show(owner, "Cannot restart: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End Try
        Application.Exit()
    End Sub

End Module
