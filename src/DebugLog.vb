' Writes timestamped, thread-tagged debug lines to one shared StreamWriter and formats byte arrays
' as hex dump text. Logging stays off until OpenLogFromArgs finds a log path among the
' command-line arguments and opens the file. Until then, and after CloseLog, each logging call and
' HexDump returns at once. loggerLock guards the writer and the active flag so several threads can
' log at the same time.
#Region " Imports "

Imports System.Text
Imports System.IO
Imports System.Threading


#End Region


''' <summary>
''' Debug logging module.
''' </summary>
Friend Module DebugLog

#Region " Logging "

    ' Thread synchronization object.
    Private loggerLock As Object = New Object()

    ' Some state control variables.
    Private loggingIsActive As Boolean = False
    ''' <summary>
    ''' Used only while loggingIsActive is True; the flag is first read without the lock as a cheap
    ''' early exit and read again under loggerLock before the writer is touched.
    ''' </summary>
    Private swLogger As StreamWriter = Nothing


#Region " Logging functions "


    ''' <summary>
    ''' All nine arguments always reach String.Format, so placeholders {0} to {8} are valid and
    ''' those for omitted arguments format as empty text.
    ''' </summary>
    Friend Sub LogFormat(ByVal format As String, ByVal arg1 As Object, Optional ByVal arg2 As Object = Nothing, Optional ByVal arg3 As Object = Nothing, Optional ByVal arg4 As Object = Nothing, Optional ByVal arg5 As Object = Nothing, Optional ByVal arg6 As Object = Nothing, Optional ByVal arg7 As Object = Nothing, Optional ByVal arg8 As Object = Nothing, Optional ByVal arg9 As Object = Nothing)

        If Not loggingIsActive Then
            Return
        End If

        LogLine(String.Format(format, arg1, arg2, arg3, arg4, arg5, arg6, arg7, arg8, arg9))

    End Sub


    Friend Sub LogLine(ByVal text As String)

        If Not loggingIsActive Then
            Return
        End If

        ' Visual Basic's = treats Nothing as equal to String.Empty, so null text is dropped as
        ' well.
        If text = String.Empty Then
            Return
        End If

        Dim entry As String = String.Empty
        ' Now is read once so every timestamp part comes from the same instant, and the entry is
        ' built before the lock is taken.
        Dim timeStamp As DateTime = Now

        entry = timeStamp.DayOfYear.ToString() & "" & timeStamp.Hour.ToString("") & "" & timeStamp.Minute.ToString("")
        entry = entry & "" & timeStamp.Second.ToString("") & "" & timeStamp.Millisecond.ToString("")
        entry = entry & "" & Thread.CurrentThread.ManagedThreadId.ToString() & ""
        entry &= text

        SyncLock loggerLock
            ' CloseLog may have cleared the flag and closed the writer since the unlocked check
            ' above.
            If Not loggingIsActive Then
                Return
            End If
            Try
                swLogger.WriteLine(entry)
            Catch ex As Exception
            End Try
        End SyncLock

    End Sub


    Friend Sub LogException(ByVal ex As Exception)

        If Not loggingIsActive Then
            Return
        End If

        ' Only the outer exception and its direct InnerException are logged. Each LogLine takes
        ' the lock separately, so lines from other threads may fall between these.
        LogLine("")
        LogLine(ex.Message)
        LogLine(ex.StackTrace.ToString())

        If ex.InnerException IsNot Nothing Then
            LogLine("")
            LogLine(ex.InnerException.Message)
            LogLine(ex.InnerException.StackTrace)
        End If

    End Sub


    Friend Sub OpenLogFromArgs()

        Dim logPath As String = String.Empty
        Dim args() As String = Environment.GetCommandLineArgs()

        For Each arg As String In args
            ' The extracted path ends up lowercased too, since it is cut from this lowered string.
            arg = arg.ToLower()
            ' The first argument whose first five characters match either accepted prefix wins;
            ' everything after those five characters becomes the log path.
            If Left(arg, 5) <> "" And Left(arg, 5) <> "" Then
                Continue For
            End If
            logPath = arg.Remove(0, 5)
            Exit For
        Next

        If logPath = String.Empty Then
            Return
        End If

        SyncLock loggerLock
            Try
                ' False overwrites an existing file, and AutoFlush passes each line on at once
                ' instead of holding it in the writer's buffer.
                swLogger = New StreamWriter(logPath, False, Encoding.Unicode)
                swLogger.AutoFlush = True
                loggingIsActive = True
            Catch ex As Exception
                ' If the file cannot be opened, logging stays off and no error reaches the caller.
                loggingIsActive = False
                swLogger = Nothing
            End Try
        End SyncLock

    End Sub


    Friend Sub CloseLog()

        If Not loggingIsActive Then
            Return
        End If

        SyncLock loggerLock
            loggingIsActive = False
            swLogger.Close()
        End SyncLock

    End Sub


#End Region


#End Region


#Region " Object alloc / dumper "


    Friend Function HexDump(ByVal data() As Byte) As String

        If Not loggingIsActive Then
            Return String.Empty
        End If

        Dim result As String = ""
        ' Length rounds up to whole 16-byte rows. For example, 20 bytes gives 32, which is two
        ' rows, with the last 12 positions past the data. Empty data gives no rows.
        Dim paddedLength As Integer = data.Length

        If paddedLength Mod 16 <> 0 Then
            paddedLength = (paddedLength \ 16 + 1) * 16
        End If

        For row As Integer = 0 To paddedLength \ 16 - 1

            Dim offset As Integer = row * 16
            Dim line As String = offset.ToString("") & ""

            ' Bytes 0–7 and 8–15 form two groups, and positions past the end get padding instead
            ' of a value.
            For i As Integer = 0 To 7
                If offset + i >= data.Length Then
                    line &= ""
                Else
                    line = line & data(offset + i).ToString("") & ""
                End If
            Next

            line &= ""

            For i As Integer = 8 To 15
                If offset + i >= data.Length Then
                    line &= ""
                Else
                    line = line & data(offset + i).ToString("") & ""
                End If
            Next

            line &= ""

            For i As Integer = 0 To 15
                Dim value As Byte = 0
                If offset + i < data.Length Then
                    value = data(offset + i)
                End If
                ' Only bytes 32 through 127 appear as characters. Other bytes get a substitute,
                ' and so do positions past the end, which count as 0.
                If value > 31 And value < 128 Then
                    line &= ChrW(value)
                Else
                    line &= ""
                End If
            Next

            result = result & line & ""

        Next

        Return result

    End Function


#End Region


End Module
