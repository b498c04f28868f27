Imports System.Threading
Imports Sources

Friend Module EntropyAnalyzer

    ''' <summary>
    ''' Results per source and offset, indexed by block size
    ''' </summary>
    Private MFTMap As Dictionary(Of Context, Dictionary(Of Int64, Int32())) = New Dictionary(Of Context, Dictionary(Of Int64, Int32()))

    ''' <summary>
    ''' Measure the byte entropy of each block position for one block size and store the result
    ''' </summary>
    ''' <param name="job"></param>
    ''' <remarks></remarks>
    Private Sub GenerateMFTMapValue(ByVal job As AnalysisJob)

        Const gatherEvery As Long = 262144

        Try
            SyncLock MFTMap
                If MFTMap.ContainsKey(job.Source) Then
                    ' Only a block size already measured at this offset is skipped.
                    If MFTMap(job.Source).ContainsKey(job.Offset) AndAlso MFTMap(job.Source)(job.Offset)(job.BlockSize) <> Int32.MinValue Then
                        Return
                    End If
                End If
            End SyncLock

            ' stays set while only zero bytes have been seen
            Dim MFTAssumedEnded As Boolean = True

            ' sorted by block position
            Dim gatherClusters As SortedList(Of Int32, Double) = New SortedList(Of Int32, Double)

            For runningHint As Int32 = 0 To job.BlockSize - 1
                Dim counters(0 To 255) As Long
                Dim countSum As Int32 = 0
                For fragmentNumber As Int32 = runningHint * gatherEvery To 1023 * gatherEvery Step job.BlockSize * gatherEvery
                    If CancelState.bhz Then Return
                    For [cByte] As Int32 = fragmentNumber To fragmentNumber + gatherEvery - 1
                        Dim testByte As Byte = job.Data([cByte])
                        countSum += 1
                        counters(testByte) += 1
                        If testByte <> 0 Then
                            MFTAssumedEnded = False
                        End If
                    Next
                Next

                ' stop scanning at the first empty area
                If MFTAssumedEnded Then Exit For

                ' Shannon entropy over the byte histogram
                Dim sigmaCounters As Double = 0
                For localOrdinal As Int32 = LBound(counters) To UBound(counters)
                    Dim casePercentFill As Double = counters(localOrdinal) / countSum
                    If casePercentFill = 0.0 Then Continue For
                    sigmaCounters -= (casePercentFill * Math.Log(casePercentFill, 2))
                Next

                gatherClusters.Add(runningHint, sigmaCounters)
            Next

            ' find the block position with the highest entropy
            Dim highestEntropyIndex As Int32 = -1
            Dim averageSigmaCounters As Double = 0.0
            Dim highestEntropy As Double = -1.0

            If Not MFTAssumedEnded Then
                For Each gcl As KeyValuePair(Of Int32, Double) In gatherClusters
                    averageSigmaCounters += gcl.Value

                    If gcl.Value > highestEntropy Then
                        highestEntropy = gcl.Value
                        highestEntropyIndex = gcl.Key
                    End If
                Next
                averageSigmaCounters /= gatherClusters.Count
            End If

            ' log the entropy values
            Dim counterArrayContents As String = String.Empty
            For Each gatherClusterCounter As KeyValuePair(Of Int32, Double) In gatherClusters
                counterArrayContents = counterArrayContents & StringTable.bhh(-1707699112) & gatherClusterCounter.Value.ToString(StringTable.bhh(-1707684215))
            Next
            DebugLog.LogFormat(StringTable.bhh(-1707683372), job.Source.DisplayPath, job.Offset, job.BlockSize, highestEntropyIndex, highestEntropy, counterArrayContents, Nothing, Nothing, Nothing)

            SyncLock MFTMap
                If Not MFTMap.ContainsKey(job.Source) Then
                    MFTMap.Add(job.Source, New Dictionary(Of Int64, Int32())())
                End If
                If Not MFTMap(job.Source).ContainsKey(job.Offset) Then
                    MFTMap(job.Source).Add(job.Offset, New Int32(0 To 8) {Int32.MinValue, Int32.MinValue, Int32.MinValue, Int32.MinValue, Int32.MinValue, Int32.MinValue, Int32.MinValue, Int32.MinValue, Int32.MinValue})
                End If
                If highestEntropyIndex >= 0 Then
                    MFTMap(job.Source)(job.Offset)(job.BlockSize) = job.BlockSize - 1 - highestEntropyIndex
                Else
                    MFTMap(job.Source)(job.Offset)(job.BlockSize) = -1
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
    Private Sub MakeMFTMap(ByVal batch As BatchJob)

        Dim buffer As Byte() = BufferPool.aln()

        For Each hint As Long In batch.Offsets
            Dim readPosition As Long = hint * 524288 + 264192
            batch.Source.ReadBytes(readPosition, 524288, buffer)

            ' one job per block size, all sharing the buffer
            Dim jobs As List(Of AnalysisJob) = New List(Of AnalysisJob)
            For Each period As Int32 In batch.BlockSizes
                Dim job As AnalysisJob = New AnalysisJob
                job.Source = batch.Source
                job.Data = buffer
                job.Offset = hint
                job.BlockSize = period
                jobs.Add(job)
                ThreadPool.QueueUserWorkItem(AddressOf GenerateMFTMapValue, job)
            Next

            For Each pending As AnalysisJob In jobs
                pending.Completed.WaitOne()
            Next
        Next

        BufferPool.alo(buffer)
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
            ThreadPool.QueueUserWorkItem(AddressOf MakeMFTMap, batch)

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
    ''' <param name="period"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function GetCachedSplit(ByVal device As Context, ByVal position As Int64, ByVal period As Int32) As Int32
        Trace.Assert(period > 2)
        Trace.Assert(period < 9)
        Trace.Assert(MFTMap.ContainsKey(device), StringTable.bhh(-1707700469))
        Trace.Assert(MFTMap(device).ContainsKey(position), StringTable.bhh(-1707700505))
        Return MFTMap(device)(position)(period)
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
