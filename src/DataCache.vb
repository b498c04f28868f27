''' <summary>
''' The deep scan's data folder and its saved dataset: the slabs scanned, the structures found in
''' them and the slab votes, written through StateSerializer into one file of the folder.
''' </summary>
Friend Module DataCache

    Friend DataDirectory As String = String.Empty

    Private Const FileName As String = "deepscan.dat"

    ''' <summary>
    ''' Writes the present scan state into DataDirectory, replacing an earlier dataset there.
    ''' </summary>
    Friend Sub SaveDataset()
        ' The dataset is built in memory and written with a single WriteAllBytes call, so an
        ' exception in any section leaves an earlier file in the folder untouched.
        Using stream As New IO.MemoryStream()
            Dim writer As New IO.BinaryWriter(stream)
            ' LoadDataset reads the sections in exactly this order; the file holds no tags, so
            ' adding, removing or reordering a section here must be mirrored there.
            StateSerializer.WriteSortedCounts(DeepScan.Scanned, writer)
            StateSerializer.WriteLongMap(EntryCodec.PointerTargets, writer)
            StateSerializer.WriteString(BlockHasher.Checksum, writer)
            ' Each checked disk's path is stored under its index in CheckedSources, because the
            ' Bits entries used as slab keys throughout the dataset hold that index, not the disk
            ' itself.
            Dim disks As New Dictionary(Of Long, String)
            For i As Integer = 0 To EntryCodec.CheckedSourceCount - 1
                disks.Add(i, EntryCodec.CheckedSources(i).SourcePath)
            Next
            StateSerializer.WriteStringMap(disks, writer)
            ' The structure map is written as a count, then each slab key followed by its records.
            StateSerializer.WriteInt(EntryCodec.SlabStructures.Count, writer)
            For Each pair As KeyValuePair(Of Integer, List(Of Fingerprints.Fingerprint)) In EntryCodec.SlabStructures
                StateSerializer.WriteInt(pair.Key, writer)
                StateSerializer.WriteRecords(pair.Value, writer)
            Next
            StateSerializer.WriteItems(DeepScan.Items, writer)
            StateSerializer.WriteEntries(DeepScan.Volumes, writer)
            ' The nested reference map is flattened into one record per pair of slabs; for
            ' example, slab 5 matching slab 9 with 3 votes becomes one record with Slab 5,
            ' MatchSlab 9 and Votes 3.
            Dim references As New List(Of EntryCodec.BlockRecord)
            For Each slab As KeyValuePair(Of Integer, Dictionary(Of Integer, Long)) In EntryCodec.SlabReferences
                For Each match As KeyValuePair(Of Integer, Long) In slab.Value
                    references.Add(New EntryCodec.BlockRecord With {.Slab = slab.Key, .MatchSlab = match.Key, .Votes = match.Value})
                Next
            Next
            StateSerializer.WriteBlocks(references, writer)
            ' The four levels of SlabLinks are flattened the same way, into one BatchItem per
            ' innermost vote.
            Dim links As New List(Of BatchCodec.BatchItem)
            For Each slab In BatchCodec.SlabLinks
                For Each tier In slab.Value
                    For Each column In tier.Value
                        For Each target In column.Value
                            links.Add(New BatchCodec.BatchItem With {.Slab = slab.Key, .Tier = tier.Key, .Variant = column.Key, .Target = target.Key, .Votes = target.Value})
                        Next
                    Next
                Next
            Next
            StateSerializer.WriteBatch(links, writer)
            StateSerializer.WriteInt(BatchCodec.SlabStates.Count, writer)
            For Each pair As KeyValuePair(Of Integer, BatchCodec.BatchState) In BatchCodec.SlabStates
                StateSerializer.WriteInt(pair.Key, writer)
                StateSerializer.WriteBatchState(pair.Value, writer)
            Next
            ' Flushing before ToArray makes sure every byte the writer holds has reached the
            ' stream.
            writer.Flush()
            IO.File.WriteAllBytes(IO.Path.Combine(DataDirectory, FileName), stream.ToArray())
        End Using
    End Sub

    ''' <summary>
    ''' Restores the scan state saved in folder. False, with the state unchanged, when the folder
    ''' holds no dataset, the file is damaged or it belongs to other disks.
    ''' </summary>
    Friend Function LoadDataset(ByVal folder As String) As Boolean
        Dim filePath As String = IO.Path.Combine(folder, FileName)
        If Not IO.File.Exists(filePath) Then
            Return False
        End If
        ' Everything is read into locals first and assigned to the shared state only after the
        ' whole file has passed its checks, so any early return or exception leaves the state as
        ' it was.
        Dim scanned As SortedDictionary(Of Integer, Long)
        Dim targets As Dictionary(Of Long, Long)
        Dim found As New Dictionary(Of Integer, List(Of Fingerprints.Fingerprint))
        Dim items As List(Of Signatures.Signature)
        Dim volumes As List(Of EntryCodec.BlockEntry)
        Dim references As List(Of EntryCodec.BlockRecord)
        Dim links As List(Of BatchCodec.BatchItem)
        Dim states As New Dictionary(Of Integer, BatchCodec.BatchState)
        Try
            Using stream As New IO.MemoryStream(IO.File.ReadAllBytes(filePath))
                Dim reader As New IO.BinaryReader(stream)
                scanned = StateSerializer.ReadSortedCounts(reader)
                targets = StateSerializer.ReadLongMap(reader)
                ' This string is read only to move the reader past it.
                StateSerializer.ReadString(reader)
                Dim disks As Dictionary(Of Long, String) = StateSerializer.ReadStringMap(reader)
                ' The dataset must list the same disks at the same indexes; the same two disks in
                ' swapped order fail because the path at index 0 differs.
                If disks.Count <> EntryCodec.CheckedSourceCount Then
                    Return False
                End If
                For i As Integer = 0 To EntryCodec.CheckedSourceCount - 1
                    If Not disks.ContainsKey(i) OrElse disks(i) <> EntryCodec.CheckedSources(i).SourcePath Then
                        Return False
                    End If
                Next
                Dim count As Integer = StateSerializer.ReadInt(reader)
                For i As Integer = 0 To count - 1
                    Dim key As Integer = StateSerializer.ReadInt(reader)
                    found.Add(key, StateSerializer.ReadRecords(reader))
                Next
                items = StateSerializer.ReadItems(reader)
                volumes = StateSerializer.ReadEntries(reader)
                references = StateSerializer.ReadBlocks(reader)
                links = StateSerializer.ReadBatch(reader)
                count = StateSerializer.ReadInt(reader)
                For i As Integer = 0 To count - 1
                    Dim key As Integer = StateSerializer.ReadInt(reader)
                    states.Add(key, StateSerializer.ReadBatchState(reader))
                Next
                ' Bytes left over after the last section mean the file does not follow this
                ' layout, so it is rejected.
                If stream.Position <> stream.Length Then
                    Return False
                End If
            End Using
        Catch ex As Exception
            DebugLog.LogException(ex)
            Return False
        End Try

        DeepScan.Scanned = scanned
        EntryCodec.PointerTargets = targets
        EntryCodec.SlabStructures = found
        DeepScan.Items = items
        DeepScan.Volumes = volumes
        ' References and links are replayed through AddReference and AddLink instead of being
        ' assigned, which also rebuilds SlabReferrers, the reverse index the file does not store.
        EntryCodec.SlabReferences.Clear()
        EntryCodec.SlabReferrers.Clear()
        For Each record As EntryCodec.BlockRecord In references
            DeepScan.AddReference(record.Slab, record.MatchSlab, record.Votes)
        Next
        BatchCodec.SlabLinks.Clear()
        For Each link As BatchCodec.BatchItem In links
            DeepScan.AddLink(link.Slab, link.Tier, link.Variant, link.Target, link.Votes)
        Next
        ' SlabStates is replaced whole, so slabs that were not in the file keep no state.
        BatchCodec.SlabStates = states
        Return True
    End Function

End Module
