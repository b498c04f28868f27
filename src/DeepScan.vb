Imports System.Threading

''' <summary>
''' The deep scan engine. It finds spaces whose pool metadata is gone from what their slabs still
''' hold. Phase 1 reads every 256 MiB slab of the checked disks and records NTFS boot sectors, FILE
''' and INDX records, pointers and their target blocks, and container headers. Phase 2 feeds
''' Planner, which ranks the layouts (kind and column count) the FILE records fit, and turns the
''' records into slab votes: a boot sector fixes its volume's MFT start, so each FILE record whose
''' place agrees with a layout gives its slab a row and column (BatchCodec.SlabStates); consecutive
''' records vote their slabs into one space (Votes) and give relative places (BatchCodec.SlabLinks);
''' INDX parents and pointers that reach into one slab link the slabs that hold them
''' (EntryCodec.SlabReferences, SlabReferrers). Phase 3 saves the dataset and lets ClusterBuilder
''' build the frames.
''' </summary>
Friend Module DeepScan

    Private Const SlabSectors As Integer = 524288
    Private Const FirstSlabSector As Long = 264192

    ''' <summary>
    ''' Slabs (Bits entries) already scanned, with the number of structures found in each; a
    ''' loaded dataset lets the scan skip them.
    ''' </summary>
    Friend Scanned As New SortedDictionary(Of Integer, Long)
    ''' <summary>
    ''' The NTFS boot sectors found; each is one volume.
    ''' </summary>
    Friend Volumes As New List(Of EntryCodec.BlockEntry)
    ''' <summary>
    ''' Container headers found; Offset is slab * 2^28 + byte in the slab.
    ''' </summary>
    Friend Items As New List(Of Signatures.Signature)

    Private _running As Boolean = False

    ''' <summary>
    ''' Starts the deep scan over EntryCodec.CheckedSources on its own thread.
    ''' </summary>
    Friend Sub Start()
        _running = True
        Dim worker As New Thread(AddressOf Run)
        worker.IsBackground = True
        worker.Start()
    End Sub

    ''' <summary>
    ''' True once the scan has ended, finished or stopped.
    ''' </summary>
    Friend Function IsFinished() As Boolean
        Return Not _running
    End Function

    Private Sub Run()
        Try
            ProgressReporter.SetPhase(1, 0, 0)
            ProgressReporter.SetPhase(2, 0, 0)
            ProgressReporter.SetPhase(3, 0, 0)
            FindStructures()
            If CancelState.Cancelled Then Return
            FindLayout()
            If CancelState.Cancelled Then Return
            MatchSignatures()
            If CancelState.Cancelled Then Return
            If DataCache.DataDirectory <> String.Empty Then
                DataCache.SaveDataset()
            End If
            ClusterBuilder.Results.Clear()
            ClusterBuilder.RunClustering()
            ProgressReporter.SetPhase(3, 0, 1)
        Catch ex As Exception
            DebugLog.LogException(ex)
        Finally
            _running = False
        End Try
    End Sub

#Region "Phase 1: structures in the slabs"

    Private Sub FindStructures()
        Dim slabs As New List(Of Integer)
        For disk As Integer = 0 To EntryCodec.CheckedSourceCount - 1
            ' Slots 0 and 1 are the pool metadata window; data slabs start at slot 2.
            Dim slots As Long = (EntryCodec.CheckedSources(disk).LengthInSectors() - FirstSlabSector) \ SlabSectors
            For slot As Long = 2 To slots - 1
                If Not Scanned.ContainsKey(Bits.Pack(disk, slot)) Then
                    slabs.Add(Bits.Pack(disk, slot))
                End If
            Next
        Next
        Dim buffer As Byte() = BufferPool.Rent()
        Try
            For i As Integer = 0 To slabs.Count - 1
                If CancelState.Cancelled Then Return
                ReadSlab(slabs(i), buffer)
                Scanned(slabs(i)) = ScanSlab(slabs(i), buffer)
                ProgressReporter.SetPhase(1, 0, (i + 1) / slabs.Count)
            Next
        Finally
            BufferPool.Release(buffer)
        End Try
        ProgressReporter.SetPhase(1, 0, 1)
    End Sub

    ''' <summary>
    ''' Reads the whole slab (a Bits entry: disk index in CheckedSources and slot) into buffer.
    ''' </summary>
    Private Sub ReadSlab(ByVal slab As Integer, ByVal buffer As Byte())
        Dim disk As Integer
        Dim slot As Long
        Bits.Unpack(slab, disk, slot)
        EntryCodec.CheckedSources(disk).ReadBytes(slot * SlabSectors + FirstSlabSector, SlabSectors, buffer)
    End Sub

    Private Function IsZero(ByVal data As Byte(), ByVal start As Integer) As Boolean
        For i As Integer = start To start + 511 Step 8
            If BitConverter.ToInt64(data, i) <> 0 Then Return False
        Next
        Return True
    End Function

    Private Function IsText(ByVal data As Byte(), ByVal start As Integer, ByVal text As String) As Boolean
        For i As Integer = 0 To text.Length - 1
            If data(start + i) <> AscW(text(i)) Then Return False
        Next
        Return True
    End Function

    ''' <summary>
    ''' The name of the file whose FILE record starts at p, when its unnamed $DATA attribute is
    ''' resident, with content set to the byte of the slab where that data starts; Nothing for a
    ''' record without both.
    ''' </summary>
    Private Function ResidentFileName(ByVal data As Byte(), ByVal p As Integer, ByRef content As Integer) As String
        Dim name As String = Nothing
        content = -1
        Dim last As Integer = Math.Min(p + 1024, data.Length)
        Dim attribute As Integer = p + BitConverter.ToUInt16(data, p + 20)
        Do While attribute > p AndAlso attribute + 24 <= last
            Dim length As Integer = BitConverter.ToInt32(data, attribute + 4)
            If BitConverter.ToUInt32(data, attribute) = &HFFFFFFFFUI OrElse length < 24 OrElse attribute + length > last Then Exit Do
            ' Only resident attributes: their content starts at the offset held at 20.
            Dim start As Integer = attribute + BitConverter.ToUInt16(data, attribute + 20)
            If data(attribute + 8) = 0 AndAlso start <= attribute + length Then
                If BitConverter.ToUInt32(data, attribute) = &H30UI AndAlso start + 66 <= last AndAlso data(start + 65) <> 2 Then
                    ' $FILE_NAME: the length in characters at 64, the UTF-16 name at 66; a DOS
                    ' short name (namespace 2) is passed over.
                    If start + 66 + 2 * data(start + 64) <= last Then name = Text.Encoding.Unicode.GetString(data, start + 66, 2 * data(start + 64))
                ElseIf BitConverter.ToUInt32(data, attribute) = &H80UI AndAlso data(attribute + 9) = 0 Then
                    content = start
                End If
            End If
            attribute += length
        Loop
        If content < 0 OrElse String.IsNullOrEmpty(name) Then Return Nothing
        Return name
    End Function

    ''' <summary>
    ''' Tries the rules the file names gave (FileSignatures.FindSignatures) on the slabs that hold
    ''' them: BuildSignatureTables takes the signatures the rules name, FindMatches finds them in
    ''' the slab, and a rule none of whose signatures lies at its file's data is dropped. Rules
    ''' exist only when signatures are loaded; without them the names only count their unknown
    ''' extensions, which ReportStatistics logs.
    ''' </summary>
    Private Sub MatchSignatures()
        FileSignatures.ReportStatistics()
        Dim slabs As New List(Of Integer)
        For Each pair As KeyValuePair(Of Integer, List(Of Fingerprints.Fingerprint)) In EntryCodec.SlabStructures
            If pair.Value.Exists(Function(f) TypeOf f Is FileSignatures.NameSignatureRule) Then slabs.Add(pair.Key)
        Next
        If slabs.Count = 0 Then Return
        FileSignatures.BuildSignatureTables()
        Dim buffer As Byte() = BufferPool.Rent()
        Try
            For i As Integer = 0 To slabs.Count - 1
                If CancelState.Cancelled Then Return
                ReadSlab(slabs(i), buffer)
                Dim scan As New EntryCodec.ScanBuffer()
                scan.Data = buffer
                scan.Matches = FileSignatures.FindMatches(buffer)
                EntryCodec.SlabStructures(slabs(i)).RemoveAll(Function(f) TypeOf f Is FileSignatures.NameSignatureRule AndAlso Not f.Match(scan, CInt(f.Offset)))
                ProgressReporter.SetPhase(3, 0, 0.5 * (i + 1) / slabs.Count)
            Next
        Finally
            BufferPool.Release(buffer)
        End Try
    End Sub

    ''' <summary>
    ''' Records the structures that start on a sector of the slab; returns how many it found.
    ''' </summary>
    Private Function ScanSlab(ByVal slab As Integer, ByVal data As Byte()) As Long
        Dim scan As New EntryCodec.ScanBuffer()
        scan.Data = data
        Dim found As New List(Of Fingerprints.Fingerprint)
        Dim count As Long = 0
        For p As Integer = 0 To data.Length - 512 Step 512
            If IsZero(data, p) Then Continue For
            Dim sector As Integer = p \ 512

            If IsText(data, p, "FILE") Then
                Dim record As New Fingerprints.FileRecordFingerprint()
                record.Offset = sector
                record.RecordNumber = BitConverter.ToUInt32(data, p + 44)
                record.LastSectionIndex = BitConverter.ToUInt16(data, p + 6) - 1
                If record.Match(scan, p) Then
                    found.Add(record)
                    ' A small file's data lies in its record: the rules its name gives are tried
                    ' on this slab once every record is read (MatchSignatures).
                    Dim content As Integer
                    Dim name As String = ResidentFileName(data, p, content)
                    If name IsNot Nothing Then
                        Dim rules As List(Of Fingerprints.Fingerprint) = FileSignatures.FindSignatures(name, content - content Mod 512)
                        If rules IsNot Nothing Then found.AddRange(rules)
                    End If
                End If
            ElseIf IsText(data, p, "INDX") Then
                Dim entry As Long = BitConverter.ToUInt32(data, p + 24) + 24L
                If entry <= 512 Then
                    Dim index As New Fingerprints.IndxFingerprint()
                    index.Offset = sector
                    index.LogSequenceNumber = BitConverter.ToInt64(data, p + 16)
                    index.ParentReference = BitConverter.ToInt64(data, CInt(p + entry + 16)) And &HFFFFFFFFFFFFL
                    If index.Match(scan, p) Then found.Add(index)
                End If
            ElseIf IsText(data, p + 3, "NTFS    ") AndAlso data(p + 510) = &H55 AndAlso data(p + 511) = &HAA Then
                Dim volume As New EntryCodec.BlockEntry()
                volume.Slab = slab
                volume.Sector = sector
                volume.Type = EntryCodec.NtfsFsStartType.Mft
                ' MFT cluster times bytes per cluster, in sectors.
                volume.Key = BitConverter.ToInt64(data, p + 48) * data(p + 13) * BitConverter.ToUInt16(data, p + 11) \ 512
                Volumes.Add(volume)
                count += 1
            End If

            ' A block a pointer may reach: it starts with its own pointer value.
            Dim start As Long = BitConverter.ToInt64(data, p)
            If start > 0 AndAlso start < &H1000000000000L Then
                Dim target As New Fingerprints.PointerFingerprint()
                target.Offset = start * 32
                If target.Match(scan, p) Then
                    EntryCodec.PointerTargets(start) = slab * 1048576L + sector
                    count += 1
                End If
            End If

            ' Pointers anywhere in the sector, past its first qword.
            For q As Integer = p + 8 To Math.Min(p + 504, data.Length - 264) Step 8
                Dim pointers As List(Of Fingerprints.Fingerprint) = Fingerprints.PointerFingerprint.FindPointers(data, q)
                If pointers IsNot Nothing Then found.AddRange(pointers)
            Next

            Dim headers As List(Of Signatures.Signature) = Nothing
            If Signatures.ValidTags(BitConverter.ToUInt16(data, p)) Then
                headers = Signatures.TaggedBlockSignature.ParseBlocks(data, p)
                If headers Is Nothing Then headers = Signatures.RiffListSignature.ParseList(data, p)
                If headers Is Nothing Then headers = Signatures.PhotoshopSignature.ParsePhotoshop(data, p)
            ElseIf data(p) = AscW("0"c) Then
                headers = Signatures.AviChunkSignature.ParseChunks(data, p)
            End If
            If headers IsNot Nothing Then
                For Each header As Signatures.Signature In headers
                    header.Offset += slab * 268435456L
                    Items.Add(header)
                Next
                count += headers.Count
            End If
        Next
        If found.Count > 0 Then
            EntryCodec.SlabStructures(slab) = found
        End If
        Return count + found.Count
    End Function

#End Region

#Region "Phase 2: the layout"

    ''' <summary>
    ''' One FILE record found: its slab, its sector in the slab and its MFT record number.
    ''' </summary>
    Private NotInheritable Class FoundRecord
        Friend Slab As Integer
        Friend Sector As Long
        Friend Number As Long
    End Class

    ''' <summary>
    ''' Where volume sector v lies under a layout: its row, column and sector in the slab.
    ''' Matches LayoutXml.Frame.TryGetBlock for Simple and Parity.
    ''' </summary>
    Friend Sub Place(ByVal v As Long, ByVal kind As LayoutTypes.BoundKind, ByVal width As Integer, ByRef row As Long, ByRef column As Integer, ByRef sector As Long)
        Dim unit As Long = v \ 512
        Dim data As Integer = If(kind = LayoutTypes.BoundKind.Parity, width - 1, width)
        row = unit \ (data * 1024L)
        Dim stripe As Long = (unit Mod (data * 1024L)) \ data
        If kind = LayoutTypes.BoundKind.Parity Then
            Dim parity As Long = (data + data * stripe) Mod width
            column = CInt((parity + 1 + unit Mod data) Mod width)
        Else
            column = CInt(unit Mod width)
        End If
        sector = stripe * 512 + v Mod 512
    End Sub

    ''' <summary>
    ''' The inverse of Place within one row: the volume sector, from the row's start, of sector
    ''' in a slab of column; -1 for a parity unit.
    ''' </summary>
    Private Function Unplace(ByVal sector As Long, ByVal column As Integer, ByVal kind As LayoutTypes.BoundKind, ByVal width As Integer) As Long
        Dim stripe As Long = sector \ 512
        If kind = LayoutTypes.BoundKind.Parity Then
            Dim data As Integer = width - 1
            Dim parity As Long = (data + data * stripe) Mod width
            If column = parity Then Return -1
            Dim index As Long = ((column - parity - 1) Mod width + width) Mod width
            Return (stripe * data + index) * 512 + sector Mod 512
        End If
        Return (stripe * width + column) * 512 + sector Mod 512
    End Function

    Friend Sub AddReference(ByVal slab As Integer, ByVal match As Integer, ByVal votes As Long)
        If Not EntryCodec.SlabReferences.ContainsKey(slab) Then EntryCodec.SlabReferences.Add(slab, New Dictionary(Of Integer, Long))
        If Not EntryCodec.SlabReferences(slab).ContainsKey(match) Then EntryCodec.SlabReferences(slab).Add(match, 0)
        EntryCodec.SlabReferences(slab)(match) += votes
        If Not EntryCodec.SlabReferrers.ContainsKey(match) Then EntryCodec.SlabReferrers.Add(match, New List(Of Integer))
        If Not EntryCodec.SlabReferrers(match).Contains(slab) Then EntryCodec.SlabReferrers(match).Add(slab)
    End Sub

    Friend Sub AddLink(ByVal slab As Integer, ByVal tier As Long, ByVal column As Integer, ByVal target As Integer, ByVal votes As Long)
        If Not BatchCodec.SlabLinks.ContainsKey(slab) Then BatchCodec.SlabLinks.Add(slab, New Dictionary(Of Long, Dictionary(Of Integer, Dictionary(Of Integer, Long))))
        If Not BatchCodec.SlabLinks(slab).ContainsKey(tier) Then BatchCodec.SlabLinks(slab).Add(tier, New Dictionary(Of Integer, Dictionary(Of Integer, Long)))
        If Not BatchCodec.SlabLinks(slab)(tier).ContainsKey(column) Then BatchCodec.SlabLinks(slab)(tier).Add(column, New Dictionary(Of Integer, Long))
        If Not BatchCodec.SlabLinks(slab)(tier)(column).ContainsKey(target) Then BatchCodec.SlabLinks(slab)(tier)(column).Add(target, 0)
        BatchCodec.SlabLinks(slab)(tier)(column)(target) += votes
    End Sub

    Private Sub Vote(ByVal slab As Integer, ByVal other As Integer)
        If slab = other Then Return
        For Each pair As Integer() In {New Integer() {slab, other}, New Integer() {other, slab}}
            Dim votes As Dictionary(Of Integer, Long) = BatchCodec.SlabStates(pair(0)).Votes
            If Not votes.ContainsKey(pair(1)) Then votes.Add(pair(1), 0)
            votes(pair(1)) += 1
        Next
    End Sub

    ''' <summary>
    ''' Gives a slab's parity place one more vote where EntropyAnalyzer finds the slab's parity
    ''' units (its highest-entropy stripes) at that place's column for its width, as Find Disks
    ''' takes a disk for a column. Only a slab with more than one place can gain from the vote, so
    ''' only those are read again, each disk's once for all their widths.
    ''' </summary>
    Private Sub ConfirmParityColumns(ByVal places As Dictionary(Of Integer, Dictionary(Of Long, Long)))
        For disk As Integer = 0 To EntryCodec.CheckedSourceCount - 1
            Dim slots As New List(Of Long)
            Dim widths As New List(Of Integer)
            For Each pair As KeyValuePair(Of Integer, Dictionary(Of Long, Long)) In places
                Dim owner As Integer
                Dim slot As Long
                Bits.Unpack(pair.Key, owner, slot)
                For Each packed As Long In pair.Value.Keys
                    If owner = disk AndAlso pair.Value.Count > 1 AndAlso PackedFields.GetKind(packed) = LayoutTypes.BoundKind.Parity Then
                        If Not slots.Contains(slot) Then slots.Add(slot)
                        If Not widths.Contains(CInt(PackedFields.GetLowNibble(packed))) Then widths.Add(CInt(PackedFields.GetLowNibble(packed)))
                    End If
                Next
            Next
            If slots.Count = 0 Then Continue For
            EntropyAnalyzer.AnalyzeAll(New List(Of Sources.Context) From {EntryCodec.CheckedSources(disk)}, slots, widths)
            If CancelState.Cancelled Then Return
            For Each slot As Long In slots
                Dim votes As Dictionary(Of Long, Long) = places(Bits.Pack(disk, slot))
                For Each packed As Long In New List(Of Long)(votes.Keys)
                    If PackedFields.GetKind(packed) = LayoutTypes.BoundKind.Parity AndAlso EntropyAnalyzer.GetCachedSplit(EntryCodec.CheckedSources(disk), slot, CInt(PackedFields.GetLowNibble(packed))) = PackedFields.GetSignedNibble(packed) Then
                        votes(packed) += 1
                    End If
                Next
            Next
        Next
    End Sub

    Private Sub FindLayout()
        EntryCodec.SlabReferences.Clear()
        EntryCodec.SlabReferrers.Clear()
        BatchCodec.SlabStates.Clear()
        BatchCodec.SlabLinks.Clear()
        Planner.ResetIndexes()
        Planner.SimpleCandidates.Clear()
        Planner.ParityCandidates.Clear()

        Dim records As New List(Of FoundRecord)
        Dim slabsByNumber As New Dictionary(Of Long, List(Of Integer))
        For Each pair As KeyValuePair(Of Integer, List(Of Fingerprints.Fingerprint)) In EntryCodec.SlabStructures
            BatchCodec.SlabStates(pair.Key) = New BatchCodec.BatchState()
            For Each found As Fingerprints.Fingerprint In pair.Value
                Dim record As Fingerprints.FileRecordFingerprint = TryCast(found, Fingerprints.FileRecordFingerprint)
                If record Is Nothing Then Continue For
                records.Add(New FoundRecord With {.Slab = pair.Key, .Sector = record.Offset, .Number = record.RecordNumber})
                If Not slabsByNumber.ContainsKey(record.RecordNumber) Then slabsByNumber.Add(record.RecordNumber, New List(Of Integer))
                slabsByNumber(record.RecordNumber).Add(pair.Key)
            Next
        Next
        records.Sort(Function(a, b) a.Number.CompareTo(b.Number))

        ' Planner pairs the volume sector each boot sector expects a record at with the sector the
        ' record was found at; pointer targets count as hits at the pointed place.
        Dim samples As Boolean = False
        For Each record As FoundRecord In records
            Planner.AddSecondaryEntry(EntryCodec.NtfsFsStartType.Mft, record.Number, 0, record.Sector)
            For Each volume As EntryCodec.BlockEntry In Volumes
                Planner.AddPrimaryEntry(EntryCodec.NtfsFsStartType.Mft, record.Number, 0, volume.Key + 2 * record.Number)
                samples = True
            Next
        Next
        ' INDX parents and pointers link the slab holding them to the slab they reach into.
        For Each pair As KeyValuePair(Of Integer, List(Of Fingerprints.Fingerprint)) In EntryCodec.SlabStructures
            For Each found As Fingerprints.Fingerprint In pair.Value
                If TypeOf found Is Fingerprints.IndxFingerprint Then
                    Dim parent As Long = CType(found, Fingerprints.IndxFingerprint).ParentReference And &HFFFFFFFFL
                    If slabsByNumber.ContainsKey(parent) Then
                        For Each match As Integer In slabsByNumber(parent)
                            AddReference(pair.Key, match, 1)
                        Next
                    End If
                ElseIf TypeOf found Is Fingerprints.PointerFingerprint AndAlso EntryCodec.PointerTargets.ContainsKey(found.Offset \ 32) Then
                    Dim target As Long = EntryCodec.PointerTargets(found.Offset \ 32)
                    Planner.IncrementHitCount(found.Offset \ 32, target Mod 1048576L)
                    AddReference(pair.Key, CInt(target \ 1048576L), 1)
                    samples = True
                End If
            Next
        Next
        ProgressReporter.SetPhase(2, 0, 0.2)
        If samples Then
            Planner.RunAnalysis()
        End If
        ProgressReporter.SetPhase(2, 0, 0.4)

        ' The layouts Planner considers, those it ranks first ahead of the rest.
        Dim ranked As New List(Of Planner.Candidate)(Planner.SimpleCandidates)
        ranked.AddRange(Planner.ParityCandidates)
        ranked.Sort(Function(a, b) b.Score.CompareTo(a.Score))
        For width As Integer = 1 To 8
            ranked.Add(New Planner.Candidate With {.Kind = LayoutTypes.BoundKind.Simple, .Period = width})
            If width >= 3 Then ranked.Add(New Planner.Candidate With {.Kind = LayoutTypes.BoundKind.Parity, .Period = width})
        Next
        Dim layouts As New List(Of Planner.Candidate)
        For Each candidate As Planner.Candidate In ranked
            Dim known As Boolean = False
            For Each layout As Planner.Candidate In layouts
                known = known OrElse (layout.Kind = candidate.Kind AndAlso layout.Period = candidate.Period)
            Next
            If Not known AndAlso candidate.Period >= 1 Then layouts.Add(candidate)
        Next

        ' Each volume takes the layout most of its records agree with; the records that agree
        ' give their slabs a place, and consecutive ones vote their slabs into one space.
        Dim places As New Dictionary(Of Integer, Dictionary(Of Long, Long))
        Dim chains As New List(Of List(Of FoundRecord))
        For v As Integer = 0 To Volumes.Count - 1
            Dim best As New List(Of FoundRecord)
            Dim bestLayout As Planner.Candidate = Nothing
            For Each layout As Planner.Candidate In layouts
                ' A record agrees when it lies where the layout puts it, and no other slab
                ' claims the same row and column.
                Dim claims As New Dictionary(Of Long, List(Of FoundRecord))
                For Each record As FoundRecord In records
                    Dim row As Long, column As Integer, sector As Long
                    Place(Volumes(v).Key + 2 * record.Number, layout.Kind, CInt(layout.Period), row, column, sector)
                    If sector <> record.Sector Then Continue For
                    If Not claims.ContainsKey(row * 16 + column) Then claims.Add(row * 16 + column, New List(Of FoundRecord))
                    claims(row * 16 + column).Add(record)
                Next
                Dim agreeing As New List(Of FoundRecord)
                For Each claim As List(Of FoundRecord) In claims.Values
                    If claim.TrueForAll(Function(r) r.Slab = claim(0).Slab) Then agreeing.AddRange(claim)
                Next
                agreeing.Sort(Function(a, b) a.Number.CompareTo(b.Number))
                If agreeing.Count > best.Count Then
                    best = agreeing
                    bestLayout = layout
                End If
            Next
            For Each record As FoundRecord In best
                Dim row As Long, column As Integer, sector As Long
                Place(Volumes(v).Key + 2 * record.Number, bestLayout.Kind, CInt(bestLayout.Period), row, column, sector)
                Dim packed As Long = PackedFields.Pack(row, bestLayout.Kind, v + 1, column, bestLayout.Period)
                If Not places.ContainsKey(record.Slab) Then places.Add(record.Slab, New Dictionary(Of Long, Long))
                If Not places(record.Slab).ContainsKey(packed) Then places(record.Slab).Add(packed, 0)
                places(record.Slab)(packed) += 1
            Next
            chains.Add(best)
        Next
        ConfirmParityColumns(places)
        If CancelState.Cancelled Then Return
        For Each pair As KeyValuePair(Of Integer, Dictionary(Of Long, Long)) In places
            Dim most As Long = 0
            For Each candidate As KeyValuePair(Of Long, Long) In pair.Value
                If candidate.Value > most Then
                    most = candidate.Value
                    BatchCodec.SlabStates(pair.Key).Place = candidate.Key
                End If
            Next
        Next
        For Each chain As List(Of FoundRecord) In chains
            For i As Integer = 1 To chain.Count - 1
                Vote(chain(i - 1).Slab, chain(i).Slab)
            Next
        Next
        ProgressReporter.SetPhase(2, 0, 0.7)

        ' Consecutive records also tell, for each column a slab may have, where the next one's
        ' slab lies relative to it; ClusterBuilder lends places along these links.
        For i As Integer = 1 To records.Count - 1
            Dim first As FoundRecord = records(i - 1)
            Dim second As FoundRecord = records(i)
            If first.Slab = second.Slab Then Continue For
            For Each layout As Planner.Candidate In layouts
                Dim width As Integer = CInt(layout.Period)
                For column As Integer = 0 To width - 1
                    Dim start As Long = Unplace(first.Sector, column, layout.Kind, width)
                    If start < 0 Then Continue For
                    Dim row As Long, other As Integer, sector As Long
                    Place(start + 2 * (second.Number - first.Number), layout.Kind, width, row, other, sector)
                    If sector = second.Sector Then
                        AddLink(first.Slab, PackedFields.Pack(row, layout.Kind, 0, (other - column + width) Mod width, width), column, second.Slab, 1)
                    End If
                Next
            Next
        Next
        ProgressReporter.SetPhase(2, 0, 1)
    End Sub

#End Region

End Module
