' Samples twelve 512-byte blocks from each volume at fixed offsets, using thread-pool work items,
' and keeps the low byte of each volume's CRC32 over those samples. ComputeAll queues one HashJob
' per volume and waits on each job's event. It then sorts the bytes and formats them into
' Checksum. FrequencyCounter counts how often keys occur, tracks the most frequent key as counts
' rise, and can periodically prune keys whose counts are at or below a threshold.
Imports System.Threading

Friend Module BlockHasher
    Friend Checksum As String = StringTable.GetString(-1707696976)
    ''' <summary>
    ''' There are twelve offsets, so SampleBufferSize is 12 * 512 = 6144 bytes, one 512-byte slot
    ''' per offset.
    ''' </summary>
    Private SampleOffsets As Long() = New Long() {&H1, 2, 10, 16, 18, 50, 100, 197, 333, 813, &H6AF, &H960}
    Private SampleBufferSize As Integer = SampleOffsets.Length * 512

    Private Sub HashVolume(ByVal job As HashJob)
        Dim samples As Byte() = New Byte(SampleBufferSize - 1) {}
        Dim sampleIndex As Integer = 0

        While sampleIndex <= SampleOffsets.Length - 1
            ' Each offset is scaled by 2048 * 1024; for example, offset 10 gives 20,971,520.
            Dim mediaCoordinate As Long = SampleOffsets(sampleIndex) * 2048 * 1024
            Dim sector As SectorModule.Sector = SectorModule.SharedSector
            job.Volume.TryReadSector(mediaCoordinate, sector)

            Dim retries As Integer = 0

            ' While IsAllZeros flags the buffer, reread 6144 further on, at most three times; after
            ' that the last read is used anyway.
            While retries < 3 And BufferUtil.IsAllZeros(sector.Bytes)
                mediaCoordinate += 6144L
                job.Volume.TryReadSector(mediaCoordinate, sector)
                retries += 1
            End While

            ' Only the first 512 bytes of the sector are kept, placed in the slot for this offset;
            ' for example, sampleIndex 3 writes at byte 1536.
            Array.Copy(sector.Bytes, 0, samples, sampleIndex * 512, 512)
            sampleIndex += 1
        End While

        ' The And 255 keeps only the low eight bits of the CRC, so each volume contributes one
        ' value from 0 to 255.
        job.Hash = CByte(Crc32Helper.ComputeCrc32(samples) And 255UL)
        ' Setting the event releases the matching WaitOne in ComputeAll once Hash has been
        ' written.
        job.Completed.Set()
    End Sub

    Friend Sub ComputeAll(ByVal volumes As Sources.Context())
        Dim jobs As List(Of HashJob) = New List(Of HashJob)()
        Dim hashes As List(Of Byte)
        hashes = New List(Of Byte)()

        For i As Integer = 0 To volumes.Length - 1
            Dim job As HashJob = New HashJob()
            job.Volume = volumes(i)
            ' Each volume is hashed independently on the pool, so jobs can finish in any order.
            System.Threading.ThreadPool.QueueUserWorkItem(AddressOf HashVolume, job)
            jobs.Add(job)
        Next

        ' Waiting in submission order still collects every hash before sorting, whatever order the
        ' jobs finished in.
        For Each finishedJob As HashJob In jobs
            finishedJob.Completed.WaitOne()
            hashes.Add(finishedJob.Hash)
        Next

        ' Sorting makes the result independent of the order of volumes in the array.
        hashes.Sort()
        Dim text = String.Empty

        For j As Integer = 0 To hashes.Count - 1
            text += hashes(j).ToString(StringTable.GetString(-1707696991))
        Next

        Checksum = text
    End Sub

    ''' <summary>
    ''' Carries the input volume to a worker and the result back, with Completed signalling that
    ''' Hash is ready.
    ''' </summary>
    Private NotInheritable Class HashJob
        Friend Volume As Sources.Context
        Friend Hash As Byte
        Friend Completed As AutoResetEvent = New AutoResetEvent(False)
    End Class
End Module

Friend NotInheritable Class FrequencyCounter(Of T0)
    Public Sub New(Optional ByVal name As String = "", Optional ByVal interval As Integer = 0, Optional ByVal threshold As Integer = 0)
        cleanupInterval = interval
        ageThreshold = threshold
        counterName = name
    End Sub

    ''' <summary>
    ''' Returns -1 when pruning is disabled or not yet due; with interval 5, calls one to four
    ''' return -1 and the fifth prunes.
    ''' </summary>
    Friend Function PruneRareKeys() As Long
        If cleanupInterval = 0 Then
            Return -1
        End If

        callsSinceCleanup += 1
        pruneCalls += 1
        If callsSinceCleanup < cleanupInterval Then
            Return -1
        End If

        callsSinceCleanup = 0
        Dim countBefore As Long = Counts.Keys.Count
        If Counts.Count = 0 Then
            Return 0
        End If

        Dim removed As Integer

        ' Keys are gathered first and removed after the scan, because a Dictionary cannot change
        ' while it is being enumerated. A batch stops after 10,001 keys, so the loop repeats until
        ' a pass removes nothing.
        Do
            removed = 0
            Dim queue As Queue(Of T0) = New Queue(Of T0)()

            For Each key As T0 In Counts.Keys
                If Counts(key) <= ageThreshold Then
                    queue.Enqueue(key)

                    If queue.Count > &H2710 Then
                        Exit For
                    End If
                End If
            Next

            While queue.Count > 0
                Counts.Remove(queue.Dequeue())
                removed += 1
            End While
        Loop While removed <> 0

        Dim countAfter As Long = Counts.Keys.Count
        ' Dividing by countBefore is safe because an empty dictionary returned above.
        DebugLog.LogFormat(StringTable.GetString(-1707677157), counterName, pruneCalls, countBefore, countAfter, 100.0# * (countBefore - countAfter) / countBefore, Nothing, Nothing, Nothing, Nothing)
        ' The result is the number of keys left after pruning.
        Return countAfter
    End Function

    Friend Sub RemoveKey(ByVal key As T0)
        Counts.Remove(key)
    End Sub

    Friend Sub RecordKey(ByVal key As T0)
        Dim count As Long = 0

        If Counts.ContainsKey(key) Then
            count = Counts.Item(key)
        End If

        count += 1
        Counts.Item(key) = count

        ' Because the comparison is strict, a tie leaves the key that reached the count first as
        ' the top key.
        If count > topCount Then
            topKey = key
            topCount = count
        End If
    End Sub

    Friend Function GetMaxFrequency() As Long
        Return topCount
    End Function

    Friend Function GetMostFrequentKey(ByRef frequency As Long) As T0
        frequency = topCount
        Return topKey
    End Function

    Friend Function GetTopKey() As T0
        Dim value As Long = 0
        Return GetMostFrequentKey(value)
    End Function

    ''' <summary>
    ''' Scans every key except the top one; if there is no other key, it returns Nothing with
    ''' frequency 0.
    ''' </summary>
    Friend Function GetSecondMostFrequentKey(ByRef frequency As Long) As T0
        Dim firstFrequency As Long
        Dim firstKey As T0 = GetMostFrequentKey(firstFrequency)
        Dim secondKey As T0 = Nothing
        frequency = 0

        For Each candidate As T0 In Counts.Keys
            If candidate.Equals(firstKey) Then
                Continue For
            End If

            If Counts.Item(candidate) > frequency Then
                frequency = Counts.Item(candidate)
                secondKey = candidate
            End If
        Next

        Return secondKey
    End Function

    Public Counts As Dictionary(Of T0, Long) = New Dictionary(Of T0, Long)()
    Private cleanupInterval As Integer = 0
    Private ageThreshold As Integer = 0
    Private pruneCalls As Long = 0
    Private counterName As String = String.Empty
    Private callsSinceCleanup As Integer = 0
    Private topKey As T0 = Nothing
    Private topCount As Long = 0
End Class
