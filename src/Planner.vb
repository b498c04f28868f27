''' <summary>
''' Turns observed sector positions into ranked layout candidates. Callers call ResetIndexes first,
''' then fill the primary and secondary entry indexes and the per-container hit counts; adds take a
''' SyncLock on the dictionary they change. RunAnalysis pairs matching entries and expands every
''' observed sector into weighted (offset, period, kind) hypotheses in the shared sampleCounter,
''' then calls BuildPlan. BuildPlan keeps hypotheses that stand out within their period and kind,
''' merges runs of neighbouring offsets, keeps the strongest few, and appends the survivors to
''' SimpleCandidates or ParityCandidates.
''' </summary>
Module Planner

    ''' <summary>
    ''' BuildPlan appends to these lists without clearing them, so each run adds to the results of
    ''' earlier runs.
    ''' </summary>
    Friend SimpleCandidates As New List(Of Candidate)
    Friend ParityCandidates As New List(Of Candidate)

    ' candidate flow simple

    ' new algorithm:
    ' 1) analysis phase:
    '   a) find out border sectors that are set and filter those with low reads  X
    '   b) split candidates into simple/parity X
    ' 2) prediction phase:
    '    a) walk
    Private sampleCounter As New FrequencyCounter(Of Long)(String.Empty, 0, 0)

    ''' <summary>
    ''' One surviving hypothesis: Period is the m used by CollectSamples (1 to 8), and Score is the
    ''' merged score from BuildPlan, or 100 for an added entry at offset 264192.
    ''' </summary>
    Friend Class Candidate
        Friend Offset As Int64
        Friend Period As Int64
        Friend Kind As LayoutTypes.BoundKind
        Friend Score As Int64
    End Class

    ''' <summary>
    ''' Packs a hypothesis into one Long, with kind in the low four bits, period in the next four
    ''' and offset above them, so it only round-trips through DecodeKey while kind and period stay
    ''' below 16. Example: offset 3, period 5, kind 1 gives 3*256 + 80 + 1 = 849.
    ''' </summary>
    Function EncodeKey(ByVal offset As Int64, ByVal period As Int64, ByVal kind As LayoutTypes.BoundKind) As Int64
        Return offset * 256 + period * 16 + kind
    End Function

    ''' <summary>
    ''' Reverses EncodeKey with a mask and integer division: 849 And 15 = 1 for kind, (849 \ 16) And
    ''' 15 = 53 And 15 = 5 for period, and 849 \ 256 = 3 for offset.
    ''' </summary>
    Sub DecodeKey(ByVal key As Integer, ByRef offset As Int64, ByRef period As Int64, ByRef kind As LayoutTypes.BoundKind)
        kind = CType(key And &HF, LayoutTypes.BoundKind)
        period = key \ 16L And 15L
        offset = key \ 256L
    End Sub
    ''' <summary>
    ''' Weights a hypothesis by recording its key count times, so a count of zero or less records
    ''' nothing.
    ''' </summary>
    Sub AddSample(ByVal offset As Int64, ByVal period As Int64, ByVal kind As LayoutTypes.BoundKind, Optional ByVal count As Int64 = 1)
        For i As Int64 = 1 To count
            sampleCounter.RecordKey(EncodeKey(offset, period, kind))
        Next
    End Sub

    ''' <summary>
    ''' Reduces the counted hypotheses in stages: a per-group threshold, a local-peak filter,
    ''' merging of adjacent offsets, the top three per group, a global cut-off, and companion
    ''' entries at offset 264192. The assertion means samples must have been recorded first.
    ''' </summary>
    Sub BuildPlan()

        ' count adjacents of sectors with higher values than 2 * average value
        ' collect all sectors with value > 2 * average value

        Trace.Assert(sampleCounter.Counts.Count > 0)
        Dim total As Double = 0

        DebugLog.LogLine(StringTable.GetString(-1707699719))
        For Each kvp As KeyValuePair(Of Long, Long) In sampleCounter.Counts
            DebugLog.LogFormat(StringTable.GetString(-1707699959), kvp.Key, kvp.Value)
            total += kvp.Value
        Next
        DebugLog.LogLine(StringTable.GetString(-1707699905))
        ' Period, then kind, then offset to score, with offsets kept sorted for the neighbour
        ' walks below.
        Dim winners As New Dictionary(Of Integer, Dictionary(Of LayoutTypes.BoundKind, SortedDictionary(Of Long, Long)))
        Dim groupTotals As New Dictionary(Of Integer, Dictionary(Of LayoutTypes.BoundKind, Long))
        Dim groupCounts As New Dictionary(Of Integer, Dictionary(Of LayoutTypes.BoundKind, Long))

        Dim sampleOffset As Long
        Dim samplePeriod As Long
        Dim sampleKind As LayoutTypes.BoundKind

        ' First pass: for each (period, kind) group, sum the counts and count the distinct keys,
        ' so the next pass can compare each key with its group mean.
        For Each kvp As KeyValuePair(Of Long, Long) In sampleCounter.Counts
            DecodeKey(kvp.Key, sampleOffset, samplePeriod, sampleKind)
            If Not groupTotals.ContainsKey(samplePeriod) Then
                groupTotals.Add(samplePeriod, New Dictionary(Of LayoutTypes.BoundKind, Long))
            End If
            If Not groupCounts.ContainsKey(samplePeriod) Then
                groupCounts.Add(samplePeriod, New Dictionary(Of LayoutTypes.BoundKind, Long))
            End If
            Dim groupTotal As Long = 0
            Dim groupCount As Long = 0
            groupTotals(samplePeriod).TryGetValue(sampleKind, groupTotal)
            groupCounts(samplePeriod).TryGetValue(sampleKind, groupCount)
            groupCount = groupCount + 1
            groupTotal = groupTotal + kvp.Value
            groupTotals(samplePeriod)(sampleKind) = groupTotal
            groupCounts(samplePeriod)(sampleKind) = groupCount
        Next
        For Each kvp As KeyValuePair(Of Long, Long) In sampleCounter.Counts
            Dim offset, period As Long
            Dim kind As LayoutTypes.BoundKind
            DecodeKey(kvp.Key, offset, period, kind)
            Dim groupMean As Double = groupTotals(period)(kind) / groupCounts(period)(kind)
            ' Keys below twice their group mean are dropped. Example: counts 10, 2 and 3 in one
            ' group give a mean of 5, so only the key with 10 stays, with score 10 - 2*5 = 0.
            If kvp.Value < 2 * groupMean Then
            Else
                ' in case there is a group set reserve space for it
                If Not winners.ContainsKey(period) Then
                    winners.Add(period, New Dictionary(Of LayoutTypes.BoundKind, SortedDictionary(Of Long, Long)))
                End If
                If Not winners(period).ContainsKey(kind) Then
                    winners(period).Add(kind, New SortedDictionary(Of Long, Long))
                End If
                ' Assigning the Double difference to Int64 rounds it; Max keeps the score
                ' non-negative, and the merge step below treats 0 as nothing to pick or absorb.
                Dim score As Int64 = kvp.Value - 2 * groupMean
                score = Math.Max(score, 0)
                winners(period)(kind).Add(offset, score)
            End If
        Next

        ' filter out candidates with low adjacent values 
        Dim removeQueue As New Queue(Of Long)
        ' Drops an offset when both neighbours one 512-sector step away exist and score at least
        ' as high. Removals are queued and applied after each group is enumerated, because a
        ' SortedDictionary cannot change during enumeration.
        For Each period As Integer In winners.Keys
            For Each kind As LayoutTypes.BoundKind In winners(period).Keys
                For Each offset As Long In winners(period)(kind).Keys
                    If winners(period)(kind).ContainsKey(offset + 512) AndAlso winners(period)(kind).ContainsKey(offset - 512) Then
                        ' found higher value around in both directions
                        If winners(period)(kind)(offset + 512) >= winners(period)(kind)(offset) AndAlso winners(period)(kind)(offset - 512) >= winners(period)(kind)(offset) Then
                            removeQueue.Enqueue(offset)
                        End If
                    End If
                Next
                Do While removeQueue.Count > 0
                    winners(period)(kind).Remove(removeQueue.Dequeue)
                Loop
            Next
        Next

        ' remove all but one sector to avoid conflicting results within same container sector group
        ' trying to remove all but best member
        For Each period As Integer In winners.Keys
            For Each kind As LayoutTypes.BoundKind In winners(period).Keys
                Dim groupChecked As New HashSet(Of Long)
                Dim sortedSector As SortedDictionary(Of Long, Long) = winners(period)(kind)
                ' Repeatedly takes the highest-scoring offset not yet used as a centre and folds
                ' its contiguous run of positive neighbours into it. Ties go to the lowest offset,
                ' since the scan is ascending and the comparison strict. The loop ends when no
                ' unused offset has a positive score. Example: 0:5, 512:9, 1024:3 becomes 512:17.
                Do While True
                    Dim bestValue As Long = 0
                    Dim bestSector As Long = -1

                    ' search for best sector
                    For Each sectorKvp As KeyValuePair(Of Long, Long) In sortedSector
                        If groupChecked.Contains(sectorKvp.Key) Then
                            Continue For
                        ElseIf bestValue < sectorKvp.Value Then
                            bestSector = sectorKvp.Key
                            bestValue = sectorKvp.Value
                        End If
                    Next

                    ' check for end of loop 
                    If bestValue = 0 Then
                        Exit Do
                    End If

                    ' add all sectors with half block or one block spacing lower value to its value
                    groupChecked.Add(bestSector)

                    For modifier As Integer = -1 To 1 Step 2
                        Dim findSector As Long = bestSector + modifier * 1 * 512 ' * blocksize
                        ' Walks outward one 512-sector step at a time and stops at the first gap
                        ' or zero score; absorbed entries are removed, so they cannot become a
                        ' centre later.
                        Do While sortedSector.ContainsKey(findSector) AndAlso sortedSector(findSector) > 0
                            sortedSector(bestSector) += sortedSector(findSector)
                            sortedSector.Remove(findSector)

                            findSector += modifier * 1 * 512 ' * blocksize
                        Loop
                    Next
                Loop
            Next
        Next

        'stripeidx, location, value
        Dim sortedWinners As New Dictionary(Of Long, Long)
        For Each period As Integer In winners.Keys
            For Each kind As LayoutTypes.BoundKind In winners(period).Keys
                Dim theseWinners As SortedDictionary(Of Long, Long) = winners(period)(kind)
                ' Inverting to score-to-offset orders by score; when two offsets share a score,
                ' the higher offset overwrites the lower, so only one of them can be picked.
                Dim swappedWinners As New SortedDictionary(Of Long, Long)
                For Each kvp As KeyValuePair(Of Long, Long) In theseWinners
                    swappedWinners(kvp.Value) = kvp.Key
                Next
                Dim sortedKeys() As Long = New Long(swappedWinners.Count - 1) {}
                swappedWinners.Keys.CopyTo(sortedKeys, 0)
                Array.Sort(sortedKeys)

                ' sort biggest stripes to a dictionary which allows to sort the biggest stripes out
                For counter As Integer = 0 To 2 ' search for 3 biggest winners per location
                    ' Reads up to three scores backwards from the end of the ascending array; a
                    ' group with fewer entries contributes what it has.
                    If sortedKeys.Length > counter Then ' found one more winner

                        Dim topValue As Long = sortedKeys(UBound(sortedKeys) - counter)
                        Dim winnerKey As Int64 = EncodeKey(swappedWinners(topValue), period, kind)
                        sortedWinners.Add(winnerKey, topValue)
                    End If
                Next
            Next
        Next

        ' sort by biggest winners to find winner distance (aka container size currently configured winner size)
        Dim winnerScores(sortedWinners.Count - 1) As Long
        sortedWinners.Values.CopyTo(winnerScores, 0)

        Array.Sort(winnerScores)
        ' With more than five winners in all, the cut-off is the sixth-highest score. Example:
        ' sorted scores 1 to 8 give winnerScores(7 - 5) = 3, so 1 and 2 go and scores equal to the
        ' cut-off stay. With five or fewer, -1 removes nothing. Entries at offset 264192 are never
        ' cut.
        Dim cutOff As Long = -1
        If winnerScores.Length > 5 Then
            cutOff = winnerScores(UBound(winnerScores) - 5)
        End If

        Dim removeIndexes As New Queue(Of Long)

        ' remove all connected too small to be real
        For Each kvp As KeyValuePair(Of Long, Long) In sortedWinners
            If kvp.Value < cutOff Then
                Dim offset, period As Int64
                Dim kind As LayoutTypes.BoundKind
                DecodeKey(kvp.Key, offset, period, kind)
                If offset <> 264192 Then
                    removeIndexes.Enqueue(kvp.Key)
                End If
            End If
        Next
        ' generate list of all winners which would be top winner (and winner-1) but weren't because of container number unawareness
        ' remove all winners where their winner (and winner-1) are missing
        Do While removeIndexes.Count > 0
            sortedWinners.Remove(removeIndexes.Dequeue)
        Loop
        ' Every remaining winner away from offset 264192 needs an entry at offset 264192 with the
        ' same period and kind. Missing ones are queued in the queue drained just above and added
        ' afterwards with a fixed score of 100, since the dictionary cannot change while
        ' enumerated. A key queued twice is just assigned twice.
        For Each kvp As KeyValuePair(Of Long, Long) In sortedWinners
            Dim offset, period As Int64
            Dim kind As LayoutTypes.BoundKind
            DecodeKey(kvp.Key, offset, period, kind)
            If offset <> 264192 Then
                'add winner
                Dim missingKey As Int64 = EncodeKey(264192, period, kind)
                If Not sortedWinners.ContainsKey(missingKey) Then
                    removeIndexes.Enqueue(missingKey)
                End If
            End If
        Next

        ' winner 2 
        Do While removeIndexes.Count > 0
            sortedWinners(removeIndexes.Dequeue) = 100
        Loop
        DebugLog.LogLine(StringTable.GetString(-1707699896))
        For Each kvp As KeyValuePair(Of Long, Long) In sortedWinners
            DebugLog.LogLine(StringTable.GetString(-1707699850) & kvp.Key.ToString(StringTable.GetString(-1707699859)) & StringTable.GetString(-1707699868) & kvp.Value)
        Next

        DebugLog.LogLine(StringTable.GetString(-1707692397))
        Dim winnerOffset As Long
        Dim winnerPeriod As Long
        Dim winnerKind As LayoutTypes.BoundKind
        ' Splits the final winners by kind; kinds other than Simple and Parity are not kept.
        For Each kvp As KeyValuePair(Of Long, Long) In sortedWinners
            DecodeKey(kvp.Key, winnerOffset, winnerPeriod, winnerKind)
            If winnerKind = LayoutTypes.BoundKind.Simple Then
                SimpleCandidates.Add(New Candidate With {.Offset = winnerOffset, .Period = winnerPeriod, .Kind = winnerKind, .Score = kvp.Value})
            ElseIf winnerKind = LayoutTypes.BoundKind.Parity Then
                ParityCandidates.Add(New Candidate With {.Offset = winnerOffset, .Period = winnerPeriod, .Kind = winnerKind, .Score = kvp.Value})
            End If
        Next
    End Sub

    ''' <summary>
    ''' For candidates with equal Period whose offsets differ by an exact multiple of stride and lie
    ''' fewer than Period strides apart, the lower-scored one is dropped, and equal scores keep
    ''' both. Example: stride 512, period 4, offsets 0 and 1024 are two strides apart, so the lower
    ''' scorer goes. The list is rebuilt in place, so callers keep their reference.
    ''' </summary>
    Private Sub FilterCandidates(ByVal candidates As List(Of Candidate), ByVal stride As Long)
        Dim dropped As New HashSet(Of Integer)
        For i As Integer = 0 To candidates.Count - 1
            For j As Integer = 0 To candidates.Count - 1
                If i <> j Then
                    Dim first As Candidate = candidates(i)
                    Dim second As Candidate = candidates(j)
                    If first.Period = second.Period Then
                        Dim indexDiff As Int64 = Math.Abs(first.Offset - second.Offset)
                        If indexDiff Mod stride = 0 Then
                            indexDiff = indexDiff \ stride
                            If indexDiff < first.Period Then ' found a winner (probably)
                                If first.Score < second.Score Then
                                    dropped.Add(i)
                                End If
                                If second.Score < first.Score Then
                                    dropped.Add(j)
                                End If
                            End If
                        End If
                    End If
                End If
            Next
        Next
        Dim kept As New List(Of Candidate)
        For i As Integer = 0 To candidates.Count - 1
            If Not dropped.Contains(i) Then
                DebugLog.LogFormat(StringTable.GetString(-1707692357), candidates(i).Offset, candidates(i).Period, candidates(i).Kind, candidates(i).Score)
                kept.Add(candidates(i))
            End If
        Next
        candidates.Clear()
        candidates.AddRange(kept)
    End Sub




    ' candidate flow parity


    Private primaryEntries As New Dictionary(Of EntryCodec.NtfsFsStartType, Dictionary(Of Long, Dictionary(Of Long, List(Of Long))))
    ''' <summary>
    ''' Same shape as primaryEntries: start type, key, subKey, list of values. RunAnalysis pairs
    ''' lists only when all three keys match in both indexes.
    ''' </summary>
    Private secondaryEntries As New Dictionary(Of EntryCodec.NtfsFsStartType, Dictionary(Of Long, Dictionary(Of Long, List(Of Long))))
    ''' <summary>
    ''' Container to sector to hit count, filled by IncrementHitCount; ResetIndexes does not clear
    ''' it.
    ''' </summary>
    Private hitCounts As New Dictionary(Of Long, Dictionary(Of Long, Long))

    ''' <summary>
    ''' Must run before AddPrimaryEntry or AddSecondaryEntry, which index the outer dictionaries by
    ''' start type directly and would throw KeyNotFoundException for a start type not created here.
    ''' </summary>
    Sub ResetIndexes()
        primaryEntries.Clear()
        secondaryEntries.Clear()
        For Each startType As EntryCodec.NtfsFsStartType In [Enum].GetValues(GetType(EntryCodec.NtfsFsStartType))
            primaryEntries.Add(startType, New Dictionary(Of Long, Dictionary(Of Long, List(Of Long))))
            secondaryEntries.Add(startType, New Dictionary(Of Long, Dictionary(Of Long, List(Of Long))))
        Next
    End Sub

    Private Sub AddEntry(ByVal entries As Dictionary(Of Long, Dictionary(Of Long, List(Of Long))), ByVal key As Long, ByVal subKey As Long, ByVal value As Long)
        ' Locks the dictionary for one start type, so concurrent adds to the same start type are
        ' serialized.
        SyncLock entries
            If Not entries.ContainsKey(key) Then
                entries.Add(key, New Dictionary(Of Long, List(Of Long)))
            End If
            If Not entries(key).ContainsKey(subKey) Then
                entries(key).Add(subKey, New List(Of Long))
            End If
            entries(key)(subKey).Add(value)
        End SyncLock
    End Sub

    Sub AddPrimaryEntry(ByVal startType As EntryCodec.NtfsFsStartType, ByVal key As Long, ByVal subKey As Long, ByVal value As Long)
        AddEntry(primaryEntries(startType), key, subKey, value)
    End Sub
    Sub AddSecondaryEntry(ByVal startType As EntryCodec.NtfsFsStartType, ByVal key As Long, ByVal subKey As Long, ByVal value As Long)
        AddEntry(secondaryEntries(startType), key, subKey, value)
    End Sub

    Sub IncrementHitCount(ByVal container As Long, ByVal sector As Long)
        SyncLock hitCounts
            If Not hitCounts.ContainsKey(container) Then
                hitCounts.Add(container, New Dictionary(Of Long, Long))
            End If
            If Not hitCounts(container).ContainsKey(sector) Then
                hitCounts(container).Add(sector, 0)
            End If
            hitCounts(container)(sector) += 1
        End SyncLock
    End Sub

    ''' <summary>
    ''' Expands one observed sector into every (offset, m, kind) hypothesis that could have produced
    ''' it, each weighted by hits. Positions wrap at 524288, the sector must already be below that,
    ''' and positions that would fall before offset are skipped.
    ''' </summary>
    Private Sub CollectSamples(ByVal offset As Long, ByVal sector As Long, ByVal hits As Long)
        offset = offset Mod 524288
        Trace.Assert(sector < 524288)
        For m As Long = 1 To 8
            For ctr As Long = 0 To m - 1
                Dim blockID As Long = sector \ 512
                Dim sectorID As Long = sector Mod 512
                ' Simple layout: the block can sit in any of m consecutive blocks. Example: sector
                ' 1030 is block 2, sector 6; with m = 2 and ctr = 1 the index is (2*2 + 1)*512 + 6
                ' = 2566, giving a sample at 2566 for offset 0.
                Dim index As Long = ((blockID * m + ctr) * 512 + sectorID)
                Dim candidateSector As Long = index Mod 524288 - offset

                If candidateSector >= 0 Then
                    AddSample(candidateSector, m, LayoutTypes.BoundKind.Simple, hits)
                End If
            Next

        Next

        For m As Long = 3 To 8
            For ctr As Long = 0 To m - 1
                Dim blockID As Long = sector \ 512
                Dim sectorID As Long = sector Mod 512
                Dim dataColumn As Long = 0
                ' Parity layout: one of the m columns, rotating with blockID, is skipped, and the
                ' rest are renumbered after it. Example: m = 3, blockID 2 gives parityCtr (2 + 4)
                ' Mod 3 = 0, so ctr 1 and 2 become data columns 0 and 1 at (4 + 0)*512 and (4 +
                ' 1)*512 plus sectorID.
                Dim parityCtr As Long = (m - 1 + blockID * (m - 1)) Mod m
                If ctr <> parityCtr Then
                    dataColumn = ctr - parityCtr - 1
                    Do While dataColumn < 0
                        dataColumn += m
                    Loop
                    dataColumn = dataColumn Mod m
                    Dim index As Long = ((blockID * (m - 1) + dataColumn) * 512 + sectorID)
                    Dim candidateSector As Long = index Mod 524288 - offset

                    If candidateSector >= 0 Then
                        AddSample(candidateSector, m, LayoutTypes.BoundKind.Parity, hits)
                    End If
                End If

            Next
        Next
    End Sub

    ''' <summary>
    ''' Backend of candidate estimation. Applies filter, brute force etc. 
    ''' </summary>
    ''' <remarks>Requires activeCandidates or whatever they are called etc</remarks>
    Sub RunAnalysis()

        Dim before As Date = Now

        ' Each primary value is tried as an offset against each secondary value as a sector, with
        ' weight 1, for matching start type, key and subKey only; the work grows with the product
        ' of the two list sizes.
        For Each startType As EntryCodec.NtfsFsStartType In primaryEntries.Keys
            DebugLog.LogFormat(StringTable.GetString(-1707692341), startType, primaryEntries(startType).Count)
            For Each fileSize As Long In primaryEntries(startType).Keys
                Dim secondaryInfo As Dictionary(Of Long, List(Of Long)) = Nothing
                If Not secondaryEntries(startType).TryGetValue(fileSize, secondaryInfo) Then
                    Continue For
                End If
                Dim primaryInfo As Dictionary(Of Long, List(Of Long)) = primaryEntries(startType)(fileSize)
                For Each subKey As Long In primaryInfo.Keys
                    Dim secondaryValues As List(Of Long) = Nothing
                    If Not secondaryInfo.TryGetValue(subKey, secondaryValues) Then
                        Continue For
                    End If
                    For Each offset As Long In primaryInfo(subKey)
                        For Each sector As Long In secondaryValues
                            CollectSamples(offset, sector, 1)
                        Next
                    Next
                Next
            Next
        Next
        DebugLog.LogFormat(StringTable.GetString(-1707692302), (Now.Subtract(before).TotalSeconds))
        before = Now
        For Each container As Long In hitCounts.Keys
            ' Containers are placed 32 sectors apart, so container 3 is tried at offset 96, and
            ' each sector is weighted by its hit count.
            Dim containerOffset As Long = container * 32

            For Each sector As Long In hitCounts(container).Keys
                CollectSamples(containerOffset, sector, hitCounts(container)(sector))
            Next
        Next
        DebugLog.LogFormat(StringTable.GetString(-1707692529), (Now.Subtract(before).TotalSeconds))
        ' sampleCounter is not cleared here, so a second run also counts the samples of earlier
        ' runs.
        BuildPlan()
    End Sub


End Module
