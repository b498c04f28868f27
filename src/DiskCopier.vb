' Copies every block group of a source frame to a target disk in 2 MiB chunks, overlapping reads
' and writes on pool threads. In each step one job reads the current chunk while the other writes
' the previous one. CopyDisk waits for both, then swaps their buffers so the chunk just read
' becomes the next one written. Both jobs live in module fields, so only one copy can run at a
' time.
Imports System.Threading

Module DiskCopier
   Private _readJob As New ReadJob()
   Private _writeJob As New WriteJob()

   Private Sub ReadChunk(ByVal job As ReadJob)
      ' 4096 sectors of 512 bytes fill exactly 2097152 bytes.
      Trace.Assert(job.Buffer.Length = 2097152)
      For i As Integer = 0 To 4095
         Dim sector As SectorModule.Sector = SectorModule.SharedSector
         job.Source.TryGetBlock(job.Offset + i, sector)
         Array.Copy(sector.Bytes, 0, job.Buffer, 512 * i, 512)
      Next
      job.Done.Set()
   End Sub

   Private Sub WriteChunk(ByVal job As WriteJob)
      Trace.Assert(job.Buffer.Length = 2097152)
      job.Disk.WriteBlock(job.Offset, job.Buffer)
      job.Done.Set()
   End Sub

   Friend Sub CopyDisk(ByVal source As LayoutXml.Frame, ByVal target As DiskHandle)
      _readJob.Source = source
      _writeJob.Disk = target
      Dim startTime As DateTime = Now
      DebugLog.LogLine("Starting disk copy to " & target.GetPath())
      ProgressDialog.SetProgressFraction(0.0)
      ProgressDialog.ShowProgress("Copying disk to " & target.GetPath(), True, True)
      Dim readBuffer(2097151) As Byte
      _readJob.Buffer = readBuffer
      Dim writeBuffer(2097151) As Byte
      _writeJob.Buffer = writeBuffer
      Dim lastOffset As Long = -1L
      Try
         Dim groupIndex As Integer = 0
         For Each key As Integer In source._rows.Keys
            ' Progress advances once per group. For example, with 4 keys the third group shows 2 /
            ' 4 = 0.5.
            ProgressDialog.SetProgressFraction(groupIndex / source._rows.Keys.Count)
            groupIndex += 1
            Dim first As Long = source.ScaleBlocks(key)
            ' Each step covers 4096 block units. With first = 0 and 10000 units, the offsets are
            ' 0, 4096 and 8192.
            For offset As Long = first To first + source.GetBlockUnits() - 1 Step 4096
               If ProgressDialog.IsProgressAborted() Then
                  Exit For
               End If
               ' Pumping events here lets the dialog repaint and register an abort between chunks.
               AppHost.ProcessEvents()
               _readJob.Offset = offset
               ThreadPool.QueueUserWorkItem(AddressOf ReadChunk, _readJob)
               ' On the first pass lastOffset is -1, so only a read is queued. After that, the
               ' previous chunk is written while the current one is read.
               _writeJob.Offset = lastOffset
               If lastOffset >= 0 Then
                  ThreadPool.QueueUserWorkItem(AddressOf WriteChunk, _writeJob)
                  _writeJob.Done.WaitOne()
               End If
               ' Both jobs must finish before the swap, because swapping hands each buffer to the
               ' other job.
               _readJob.Done.WaitOne()
               Dim swap As Byte() = _writeJob.Buffer
               _writeJob.Buffer = _readJob.Buffer
               _readJob.Buffer = swap
               lastOffset = offset
            Next
            If ProgressDialog.IsProgressAborted() Then
               Exit For
            End If
         Next
         ' The last chunk read in the loop has not been written yet, so it is written here.
         _writeJob.Offset = lastOffset
         ThreadPool.QueueUserWorkItem(AddressOf WriteChunk, _writeJob)
         _writeJob.Done.WaitOne()
      Finally
         ' The dialog is hidden even if a read or write throws.
         ProgressDialog.HideProgress()
         DebugLog.LogFormat("Disk copy finished in {0} hours", Now.Subtract(startTime).TotalHours, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
      End Try
   End Sub

   Private NotInheritable Class WriteJob
      Friend Disk As DiskHandle
      Friend Offset As Long
      Friend Buffer As Byte()
      Friend Done As New AutoResetEvent(False)
   End Class

   Private NotInheritable Class ReadJob
      Friend Source As LayoutXml.Frame
      Friend Offset As Long
      Friend Buffer As Byte()
      Friend Done As New AutoResetEvent(False)
   End Class
End Module
