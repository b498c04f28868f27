' Wraps a Win32 handle to a target file or disk that is opened for writing. Subclasses supply the
' path, the preparation step and block writes, using the protected helpers to seek, write, set the
' end and read the size. Writes pass through one unmanaged buffer that starts at 2 MiB and grows
' when needed. Close releases both the handle and the buffer.
Imports System.Runtime.InteropServices

Friend MustInherit Class DiskHandle
   Protected _path As String = String.Empty
   Private _handle As UInteger = UInteger.MaxValue
   Private _buffer As IntPtr = IntPtr.Zero
   Private _bufferSize As Integer = 0

   Friend MustOverride Function GetPath() As String
   Friend MustOverride Sub Prepare()
   Friend MustOverride Sub WriteBlock(ByVal offset As Long, ByVal data As Byte())

   Public Sub New(ByVal path As String, ByVal size As Long)
      _path = path
      ' The arguments ask for write access, share reads with others, and create the file,
      ' replacing any that exists.
      _handle = NativeMethods.CreateFile(path, &H40000000, 1, IntPtr.Zero, 2, 0, IntPtr.Zero)
      ' A failed CreateFile returns all ones, which is UInteger.MaxValue in this 32-bit handle
      ' field.
      If _handle = UInteger.MaxValue Then
         Throw New Exception("Unable to open the target disk: " & CStr(Marshal.GetLastWin32Error()))
      End If
      _bufferSize = 2097152
      _buffer = Marshal.AllocHGlobal(_bufferSize)
   End Sub

   Protected Sub SeekTo(ByVal offset As Long)
      ' The offset is split into 32-bit halves. For example, 5368709120 gives low = 1073741824 and
      ' high = 1.
      Dim low As UInteger = CUInt(offset Mod 4294967296L)
      Dim high As UInteger = CUInt(offset \ 4294967296L)
      Dim result As UInteger = NativeMethods.SetFilePointer(_handle, low, high, NativeMethods.MoveMethod.FileBegin)
      ' On success SetFilePointer returns the new low half, so any other value is treated as a
      ' failed seek.
      If result <> low Then
         Throw New Exception("Unable to seek on the target disk")
      End If
      If high <> offset \ 4294967296L Then
         Throw New Exception("Unable to seek on the target disk")
      End If
   End Sub

   ''' <summary>
   ''' The result is the file's size from GetFileSize, not the current pointer. SeekAndSync makes
   ''' the two agree.
   ''' </summary>
   Protected Function GetPosition() As Long
      Dim high As UInteger
      ' GetFileSize writes the high half where highPtr points, so it needs memory of its own.
      Dim highPtr As IntPtr = Marshal.AllocHGlobal(4)
      Marshal.WriteInt32(highPtr, 0)
      Dim low As UInteger = NativeMethods.GetFileSize(_handle, highPtr)
      high = CUInt(Marshal.ReadInt32(highPtr))
      Marshal.FreeHGlobal(highPtr)
      Dim highPart As Long = high
      Dim lowPart As Long = low
      ' The high and low halves are recombined as high × 2^32 + low.
      Return 4294967296L * highPart + lowPart
   End Function

   ''' <summary>
   ''' Moves to offset and sets the end of the file there, so the file grows to offset and
   ''' GetPosition, which reads the file's size, returns it.
   ''' </summary>
   Protected Sub SeekAndSync(ByVal offset As Long)
      SeekTo(offset)
      NativeMethods.SetEndOfFile(_handle)
      NativeMethods.FlushFileBuffers(_handle)
   End Sub

   Protected Sub WriteBuffer(ByVal data As Byte(), ByVal start As Integer, ByVal count As Integer)
      If data.Length = 0 Then
         Return
      End If
      If count = 0 Then
         Return
      End If
      ' The buffer grows to fit larger writes and is never shrunk.
      If count > _bufferSize Then
         Marshal.FreeHGlobal(_buffer)
         _bufferSize = count
         _buffer = Marshal.AllocHGlobal(_bufferSize)
      End If
      ' WriteFile reads from unmanaged memory, so the bytes are copied there first.
      Marshal.Copy(data, start, _buffer, count)
      Dim written As Integer
      NativeMethods.WriteFile(_handle, _buffer, count, written, IntPtr.Zero)
      If written <> count Then
         Throw New Exception("Unable to write to the target disk: " & CStr(Marshal.GetLastWin32Error()))
      End If
   End Sub

   Protected Sub Close()
      NativeMethods.CloseHandle(_handle)
      ' The handle is reset to the same all-ones value that marks a failed open.
      _handle = UInteger.MaxValue
      Marshal.FreeHGlobal(_buffer)
      _buffer = IntPtr.Zero
   End Sub
End Class
