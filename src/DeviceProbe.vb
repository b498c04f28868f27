''' <summary>
''' Facts about the program and the machine it runs on.
''' </summary>
Friend Module DeviceProbe

    ''' <summary>
    ''' The program's version number shown in the window title.
    ''' </summary>
    Friend Function GetMajorVersion() As Integer
        Return GetType(DeviceProbe).Assembly.GetName().Version.Major
    End Function

    ''' <summary>
    ''' A plain description of the machine, safe inside an XML comment.
    ''' </summary>
    Friend Function DescribeSystem() As String
        Dim text As String = " " & Environment.OSVersion.ToString() & ", " & Environment.ProcessorCount.ToString() & " processors, " & (My.Computer.Info.TotalPhysicalMemory \ 1048576UL).ToString() & " MiB memory, runtime " & Environment.Version.ToString() & " "
        Return text.Replace("--", "- -")
    End Function

    ''' <summary>
    ''' The host system's version as major in the high and minor in the low 16 bits, as the VHD
    ''' footer's creator version takes it.
    ''' </summary>
    Friend Function GetHostVersion() As UInteger
        Dim version As Version = Environment.OSVersion.Version
        Return CUInt((version.Major And &HFFFF) << 16 Or (version.Minor And &HFFFF))
    End Function

End Module
