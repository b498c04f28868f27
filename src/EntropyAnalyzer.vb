Imports System.Threading
Imports Sources

Friend Module EntropyAnalyzer

    ''' <summary>
    ''' Results per source and offset, indexed by block size
    ''' </summary>
    Private _splits As Dictionary(Of Context, Dictionary(Of Int64, Int32())) = New Dictionary(Of Context, Dictionary(Of Int64, Int32()))

    ''' <summary>
    ''' Measure the byte entropy of each block position for one block size and store the result
    ''' </summary>
    ''' <param name="job"></param>
    ''' <remarks></remarks>
    Private Sub AnalyzeBlockSize(ByVal job As AnalysisJob)

        Const fragmentSize As Long = 262144

        Try
            SyncLock _splits
                If _splits.ContainsKey(job.Source) Then
                    ' Only a block size already measured at this offset is skipped.
                    If _splits(job.Source).ContainsKey(job.Offset) AndAlso _splits(job.Source)(job.Offset)(job.BlockSize) <> Int32.MinValue Then
                        Return
                    End If
                End If
            End SyncLock

            ' stays set while only zero bytes have been seen
            Dim onlyZeros As Boolean = True

            ' sorted by block position
            Dim entropies As SortedList(Of Int32, Double) = New SortedList(Of Int32, Double)

            For blockPosition As Int32 = 0 To job.BlockSize - 1
                Dim counters(0 To 255) As Long
                Dim countSum As Int32 = 0
                For fragmentStart As Int32 = blockPosition * fragmentSize To 1023 * fragmentSize Step job.BlockSize * fragmentSize
                    If CancelState.Cancelled Then Return
                    For byteIndex As Int32 = fragmentStart To fragmentStart + fragmentSize - 1
                        Dim testByte As Byte = job.Data(byteIndex)
                        countSum += 1
                        counters(testByte) += 1
                        If testByte <> 0 Then
                            onlyZeros = False
                        End If
                    Next
                Next

                ' stop scanning at the first empty area
                If onlyZeros Then Exit For

                ' Shannon entropy over the byte histogram
                Dim entropy As Double = 0
                For byteValue As Int32 = LBound(counters) To UBound(counters)
                    Dim probability As Double = counters(byteValue) / countSum
                    If probability = 0.0 Then Continue For
                    entropy -= (probability * Math.Log(probability, 2))
                Next

                entropies.Add(blockPosition, entropy)
            Next

            ' find the block position with the highest entropy
            Dim highestEntropyIndex As Int32 = -1
            Dim averageEntropy As Double = 0.0
            Dim highestEntropy As Double = -1.0

            If Not onlyZeros Then
                For Each entry As KeyValuePair(Of Int32, Double) In entropies
                    averageEntropy += entry.Value

                    If entry.Value > highestEntropy Then
                        highestEntropy = entry.Value
                        highestEntropyIndex = entry.Key
                    End If
                Next
                averageEntropy /= entropies.Count
            End If

            ' log the entropy values
            Dim entropyText As String = String.Empty
            For Each entry As KeyValuePair(Of Int32, Double) In entropies
                entropyText = entropyText & StringTable.GetString(-1707699112) & entry.Value.ToString(StringTable.GetString(-1707684215))
            Next
            DebugLog.LogFormat(StringTable.GetString(-1707683372), job.Source.DisplayPath, job.Offset, job.BlockSize, highestEntropyIndex, highestEntropy, entropyText, Nothing, Nothing, Nothing)

            SyncLock _splits
                If Not _splits.ContainsKey(job.Source) Then
                    _splits.Add(job.Source, New Dictionary(Of Int64, Int32())())
                End If
                If Not _splits(job.Source).ContainsKey(job.Offset) Then
                    _splits(job.Source).Add(job.Offset, New Int32(0 To 8) {Int32.MinValue, Int32.MinValue, Int32.MinValue, Int32.MinValue, Int32.MinValue, Int32.MinValue, Int32.MinValue, Int32.MinValue, Int32.MinValue})
                End If
                If highestEntropyIndex >= 0 Then
                    _splits(job.Source)(job.Offset)(job.BlockSize) = job.BlockSize - 1 - highestEntropyIndex
                Else
                    _splits(job.Source)(job.Offset)(job.BlockSize) = -1
                End If
            End SyncLock

        Finally
            job.Completed.Set()
        End Try

    End Sub

    ''' <summary>
    ''' Read each offset of one source and analyze it for every block size
    ''' </summary>
    ''' <param name="batch"></param>
    ''' <remarks></remarks>
    Private Sub AnalyzeSource(ByVal batch As BatchJob)

        Dim buffer As Byte() = BufferPool.Rent()

        For Each offset As Long In batch.Offsets
            Dim readPosition As Long = offset * 524288 + 264192
            batch.Source.ReadBytes(readPosition, 524288, buffer)

            ' one job per block size, all sharing the buffer
            Dim jobs As List(Of AnalysisJob) = New List(Of AnalysisJob)
            For Each blockSize As Int32 In batch.BlockSizes
                Dim job As AnalysisJob = New AnalysisJob
                job.Source = batch.Source
                job.Data = buffer
                job.Offset = offset
                job.BlockSize = blockSize
                jobs.Add(job)
                ThreadPool.QueueUserWorkItem(AddressOf AnalyzeBlockSize, job)
            Next

            For Each pending As AnalysisJob In jobs
                pending.Completed.WaitOne()
            Next
        Next

        BufferPool.Release(buffer)
        batch.Completed.Set()

    End Sub

    ''' <summary>
    ''' Analyze all sources in parallel and wait until all are done
    ''' </summary>
    ''' <param name="devices"></param>
    ''' <param name="offsets"></param>
    ''' <param name="blockSizes"></param>
    ''' <remarks></remarks>
    Friend Sub AnalyzeAll(ByVal devices As List(Of Context), ByVal offsets As List(Of Long), ByVal blockSizes As List(Of Int32))
        Dim batches As List(Of BatchJob) = New List(Of BatchJob)

        For Each device As Context In devices

            Dim batch As BatchJob = New BatchJob
            batch.Source = device
            batch.Offsets = offsets
            batch.BlockSizes = blockSizes

            batches.Add(batch)
            ThreadPool.QueueUserWorkItem(AddressOf AnalyzeSource, batch)

        Next

        For Each pending As BatchJob In batches
            pending.Completed.WaitOne()
        Next

    End Sub

    ''' <summary>
    ''' Fetch a stored result
    ''' </summary>
    ''' <param name="device"></param>
    ''' <param name="position"></param>
    ''' <param name="blockSize"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function GetCachedSplit(ByVal device As Context, ByVal position As Int64, ByVal blockSize As Int32) As Int32
        Trace.Assert(blockSize > 2)
        Trace.Assert(blockSize < 9)
        Trace.Assert(_splits.ContainsKey(device), StringTable.GetString(-1707700469))
        Trace.Assert(_splits(device).ContainsKey(position), StringTable.GetString(-1707700505))
        Return _splits(device)(position)(blockSize)
    End Function

    ''' <summary>
    ''' Work item for one offset and block size
    ''' </summary>
    ''' <remarks></remarks>
    Private NotInheritable Class AnalysisJob
        Friend Source As Context
        Friend Data As Byte()
        Friend Offset As Int64
        Friend BlockSize As Int32
        Friend Completed As AutoResetEvent = New AutoResetEvent(False)
    End Class

    ''' <summary>
    ''' Work item for one source
    ''' </summary>
    ''' <remarks></remarks>
    Private NotInheritable Class BatchJob
        Friend Source As Context
        Friend Offsets As List(Of Int64)
        Friend BlockSizes As List(Of Int32)
        Friend Completed As AutoResetEvent = New AutoResetEvent(False)
    End Class

End Module
