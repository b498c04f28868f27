Imports System.IO
Imports System.Runtime.InteropServices

''' <summary>
''' Stand-in for the Windows kernel32 file calls, which this machine lacks. It keeps Win32's
''' conventions (an all-ones handle on failure, 64-bit positions split into halves handed back by
''' reference, a seek past the end that grows the file only by a write or SetEndOfFile) over managed
''' streams.
''' A device name \\.\PhysicalDriveN maps to the file PhysicalDriveN in the folder named by the
''' environment variable STORAGE_SPACES_DRIVES; any other device name fails to open.
''' </summary>
Friend Module NativeMethods

    Friend Enum MoveMethod
        FileBegin = 0
        FileCurrent = 1
        FileEnd = 2
    End Enum

    Private Const InvalidHandle As UInteger = UInteger.MaxValue
    Private ReadOnly _streams As New Dictionary(Of UInteger, FileStream)
    Private _nextHandle As UInteger = 100

    Private Function GetStream(ByVal handle As UInteger) As FileStream
        SyncLock _streams
            Dim stream As FileStream = Nothing
            _streams.TryGetValue(handle, stream)
            Return stream
        End SyncLock
    End Function

    ''' <summary>
    ''' The file behind a device or file name, or Nothing when there is none.
    ''' </summary>
    Private Function MapPath(ByVal name As String) As String
        Const DevicePrefix As String = "\\.\"
        If Not name.StartsWith(DevicePrefix) Then
            Return name
        End If
        Dim device As String = name.Substring(DevicePrefix.Length)
        Dim folder As String = Environment.GetEnvironmentVariable("STORAGE_SPACES_DRIVES")
        If Not device.StartsWith("PhysicalDrive") OrElse String.IsNullOrEmpty(folder) Then
            Return Nothing
        End If
        Return Path.Combine(folder, device)
    End Function

    ''' <summary>
    ''' access: GENERIC_READ &amp;H80000000 and GENERIC_WRITE &amp;H40000000; share: 1 read, 2
    ''' write; disposition: 1 create new, 2 create always, 3 open existing, 4 open always, 5
    ''' truncate existing.
    ''' </summary>
    Friend Function CreateFile(ByVal name As String, ByVal access As Integer, ByVal share As Integer, ByVal security As IntPtr, ByVal disposition As Integer, ByVal flags As Integer, ByVal template As IntPtr) As UInteger
        Dim filePath As String = MapPath(name)
        If filePath Is Nothing Then
            Return InvalidHandle
        End If
        Dim fileAccess As FileAccess = CType(0, FileAccess)
        If (access And &H80000000) <> 0 Then fileAccess = fileAccess Or FileAccess.Read
        If (access And &H40000000) <> 0 Then fileAccess = fileAccess Or FileAccess.Write
        Dim mode As FileMode
        Select Case disposition
            Case 1
                mode = FileMode.CreateNew
            Case 2
                mode = FileMode.Create
            Case 4
                mode = FileMode.OpenOrCreate
            Case 5
                mode = FileMode.Truncate
            Case Else
                mode = FileMode.Open
        End Select
        Try
            If Not filePath.StartsWith("\\") AndAlso Directory.Exists(filePath) Then
                Return InvalidHandle
            End If
            Dim stream As New FileStream(filePath, mode, fileAccess, CType(share And 3, FileShare))
            SyncLock _streams
                _nextHandle += 1UI
                _streams.Add(_nextHandle, stream)
                Return _nextHandle
            End SyncLock
        Catch ex As Exception
            Return InvalidHandle
        End Try
    End Function

    ''' <summary>
    ''' Moves the file pointer; returns the new position's low half and hands back its high half.
    ''' </summary>
    Friend Function SetFilePointer(ByVal handle As UInteger, ByVal low As UInteger, ByRef high As UInteger, ByVal method As MoveMethod) As UInteger
        Dim stream As FileStream = GetStream(handle)
        If stream Is Nothing Then
            Return InvalidHandle
        End If
        Dim distance As Long = 4294967296L * high + low
        Select Case method
            Case MoveMethod.FileCurrent
                distance += stream.Position
            Case MoveMethod.FileEnd
                distance += stream.Length
        End Select
        ' Setting Position drops the stream's read buffer even when it does not move, which makes
        ' sector-by-sector reads slow; only a real move sets it.
        If stream.Position <> distance Then
            stream.Position = distance
        End If
        high = CUInt(distance \ 4294967296L)
        Return CUInt(distance Mod 4294967296L)
    End Function

    ''' <summary>
    ''' The file's length: the low half is returned, the high half written where highPtr points.
    ''' </summary>
    Friend Function GetFileSize(ByVal handle As UInteger, ByVal highPtr As IntPtr) As UInteger
        Dim stream As FileStream = GetStream(handle)
        If stream Is Nothing Then
            Return InvalidHandle
        End If
        Dim length As Long = stream.Length
        If highPtr <> IntPtr.Zero Then
            Marshal.WriteInt32(highPtr, CInt(length \ 4294967296L))
        End If
        Return CUInt(length Mod 4294967296L)
    End Function

    Friend Function ReadFile(ByVal handle As UInteger, ByVal buffer As Byte(), ByVal count As Integer, ByRef read As Integer, ByVal overlapped As IntPtr) As Boolean
        Dim stream As FileStream = GetStream(handle)
        read = 0
        If stream Is Nothing Then
            Return False
        End If
        Try
            While read < count
                Dim n As Integer = stream.Read(buffer, read, count - read)
                If n = 0 Then
                    Exit While
                End If
                read += n
            End While
            Return True
        Catch ex As IOException
            Return False
        End Try
    End Function

    Friend Function WriteFile(ByVal handle As UInteger, ByVal buffer As IntPtr, ByVal count As Integer, ByRef written As Integer, ByVal overlapped As IntPtr) As Boolean
        Dim stream As FileStream = GetStream(handle)
        written = 0
        If stream Is Nothing Then
            Return False
        End If
        Dim data(count - 1) As Byte
        Marshal.Copy(buffer, data, 0, count)
        Try
            stream.Write(data, 0, count)
            written = count
            Return True
        Catch ex As IOException
            Return False
        End Try
    End Function

    Friend Function FlushFileBuffers(ByVal handle As UInteger) As Boolean
        Dim stream As FileStream = GetStream(handle)
        If stream Is Nothing Then
            Return False
        End If
        stream.Flush()
        Return True
    End Function

    ''' <summary>
    ''' Makes the file end at the file pointer, growing or cutting it.
    ''' </summary>
    Friend Function SetEndOfFile(ByVal handle As UInteger) As Boolean
        Dim stream As FileStream = GetStream(handle)
        If stream Is Nothing OrElse Not stream.CanWrite Then
            Return False
        End If
        stream.SetLength(stream.Position)
        Return True
    End Function

    Friend Function CloseHandle(ByVal handle As UInteger) As Boolean
        Dim stream As FileStream = GetStream(handle)
        If stream Is Nothing Then
            Return False
        End If
        SyncLock _streams
            _streams.Remove(handle)
        End SyncLock
        stream.Dispose()
        Return True
    End Function

End Module
