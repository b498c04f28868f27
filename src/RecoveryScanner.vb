' Finds storage pool metadata on a set of disks and turns it into layout frames shown in a list
' view. ScanDisks first reads each disk's header so its GUID is registered in _disksByGuid, then
' runs ScanDisk on one thread per disk and waits for all of them before removing duplicate frames
' and empty groups. ScanDisk reassembles 64-byte metadata entries into records, reads pool names,
' volume names, member GUIDs and extent definitions from them, infers each volume's column count
' and layout, and appends a ScanGroup to the shared _scanGroups list under a lock. PopulateResults
' then renders _scanGroups and sets the enabled state of the main window's buttons.
Imports System.Threading

Module RecoveryScanner

    ''' <summary>
    ''' Disks at the end of the array that ScanDisks leaves out of header registration; they are
    ''' still scanned.
    ''' </summary>
    Private _ignoredDiskCount As Integer = 0
    ''' <summary>
    ''' Filled by RegisterDiskHeader before any ScanDisk thread starts; the threads use it to
    ''' resolve member GUIDs to opened disks.
    ''' </summary>
    Private _disksByGuid As New Dictionary(Of String, Sources.Context)
    Private _active As Boolean = True
    ''' <summary>
    ''' Appended to by ScanDisk threads under SyncLock, pruned by ScanDisks once all threads have
    ''' joined, and read by PopulateResults.
    ''' </summary>
    Private _scanGroups As New List(Of ScanGroup)

    'Storage pool ID, virtual disk ID, extent layout
    Private Class ScanGroup

        Friend _label As String = "No name"
        ''' <summary>
        ''' Maps a member index from type 2 records to its GUID string; extents refer to members by
        ''' this index through _targetId.
        ''' </summary>
        Friend _guidByIndex As New Dictionary(Of Integer, String)
        ''' <summary>
        ''' Extents from type 4 records grouped by _groupKey; each key yields at most one frame.
        ''' </summary>
        Friend _extentsByKey As New Dictionary(Of Long, List(Of ExtentRecord))
        ''' <summary>
        ''' Frames that passed the row check in ScanDisk; ScanDisks may remove duplicates from this
        ''' list.
        ''' </summary>
        Friend _pools As New List(Of LayoutXml.Frame)

    End Class

    'Physical disk, extent offset, number of extents, virtual disk ID, plex ID, vdisk offset, relative offset, pool offset
    Private Class ExtentRecord
        Implements IComparable(Of ExtentRecord)

        ''' <summary>
        ''' Asserted to be 1 or 4; sets how many consecutive rows an extent fills in its frame.
        ''' </summary>
        Friend _blockSpan As Long
        Friend _groupKey As Long
        Friend _column As Long
        Friend _targetId As Long
        Friend _diskSlab As Long
        Friend _offset As Long

        Public Overrides Function ToString() As String
            Return String.Format("Phys: {0} Extent off: {1} Pool off: {2} Vdisk: {5} Vdisk off: {3} Plex: {4}", _blockSpan, _groupKey, _offset, _targetId, _diskSlab, _column)
        End Function

        ''' <summary>
        ''' Orders by _offset, then by _column. ScanDisk relies on this so that extents sharing
        ''' an offset are adjacent and the last one in each run has the highest _column.
        ''' </summary>
        Public Function CompareTo(ByVal other As ExtentRecord) As Integer Implements System.IComparable(Of ExtentRecord).CompareTo
            If _offset > other._offset Then Return 1
            If _offset < other._offset Then Return -1
            If _column > other._column Then Return 1
            If _column < other._column Then Return -1
            Return 0
        End Function

    End Class

    Private Sub RegisterDiskHeader(ByVal disk As Sources.Context)

        ' The header is the 512-byte sector at 264192; a disk without the seven-byte signature
        ' there stays unregistered.
        Dim header() As Byte = disk.ReadSectorBytes(264192, 0, 512, Nothing)

        If header(0) <> &H53 Then Exit Sub
        If header(1) <> &H50 Then Exit Sub
        If header(2) <> &H41 Then Exit Sub
        If header(3) <> &H43 Then Exit Sub
        If header(4) <> &H45 Then Exit Sub
        If header(5) <> &H44 Then Exit Sub
        If header(6) <> &H42 Then Exit Sub


        Dim poolGuidBytes(15) As Byte
        Dim diskGuidBytes(15) As Byte

        ' Bytes 16-31 hold the pool GUID and bytes 32-47 the disk GUID; both type 2 records and
        ' this header go through New Guid(bytes).ToString, so the strings can be matched directly.
        Array.Copy(header, 16, poolGuidBytes, 0, 16)
        Array.Copy(header, 32, diskGuidBytes, 0, 16)

        Dim poolId As String = New Guid(poolGuidBytes).ToString

        Dim diskId As String = New Guid(diskGuidBytes).ToString


        DebugLog.LogFormat(StringTable.GetString(-1707676128), disk.SourcePath, diskId, poolId)
        ' Indexer assignment lets a later disk with the same GUID replace the earlier one rather
        ' than throw.
        _disksByGuid(diskId) = disk

    End Sub

    Private Sub CollectRecordEntry(ByVal entry() As Byte, ByVal recordTable As Dictionary(Of UInt32, SortedList(Of UInt32, Byte())))

        ' Each entry is a 16-byte header followed by 48 bytes of payload.
        Trace.Assert(entry.Length = 64)

        'Check for the magic number "SDBB"
        If entry(0) <> &H53 Then Exit Sub
        If entry(1) <> &H44 Then Exit Sub
        If entry(2) <> &H42 Then Exit Sub
        If entry(3) <> &H42 Then Exit Sub

        ' BitConverter values are passed through ByteSwap: bytes 8-11 give the record id and bytes
        ' 12-13 the part index.
        Dim sequence As UInt32 = ByteSwap.SwapUInt32(BitConverter.ToUInt32(entry, 4))
        Dim recordId As UInt32 = ByteSwap.SwapUInt32(BitConverter.ToUInt32(entry, 8))
        Dim partIndex As UInt32 = ByteSwap.SwapUInt16(BitConverter.ToUInt16(entry, 12))
        Dim partCount As UInt32 = ByteSwap.SwapUInt16(BitConverter.ToUInt16(entry, 14))

        Dim payload(47) As Byte
        Array.Copy(entry, 16, payload, 0, 48)

        ' The key is added before the id-0 test, so id 0 leaves an empty part list that ScanDisk
        ' rejects as incomplete because its buffer has length zero.
        If Not recordTable.ContainsKey(recordId) Then recordTable.Add(recordId, New SortedList(Of UInt32, Byte()))

        If recordId = 0 Then Exit Sub
        ' A repeated part index for the same record overwrites the earlier payload, so the last
        ' entry read wins.
        recordTable(recordId)(partIndex) = payload

    End Sub

    ''' <summary>
    ''' Reads a length-prefixed big-endian integer: one length byte (asserted below 9), then that
    ''' many bytes, most significant first. Example: bytes 02 01 2C give 1 * 256 + 44 = 300 and
    ''' advance position by 3.
    ''' </summary>
    Private Function ReadVarInt(ByVal data() As Byte, ByRef position As Integer) As Int64

        Dim length As Byte = data(position)
        Trace.Assert(length < 9)
        Dim value As Int64 = 0
        position = position + 1

        For i As Integer = 0 To length - 1

            Dim digit As Int64 = data(position + i)
            ' 256 ^ n is a Double power, so each byte is scaled as a Double and converted back to
            ' Int64.
            digit = digit * (256 ^ (length - i - 1))
            value = value + digit

        Next


        position = position + length
        Return value

    End Function

    ''' <summary>
    ''' Reads a 16-bit prefix, passed through ByteSwap, equal to the character count plus one,
    ''' followed by 16-bit code units. Example: prefix 4 reads three characters at position + 2, + 4
    ''' and + 6. Position is not advanced.
    ''' </summary>
    Private Function ReadName(ByVal data() As Byte, ByRef position As Integer) As String

        Dim text As String = String.Empty

        ' If the prefix claims more characters than the buffer holds, BitConverter throws an
        ' ArgumentException or its out-of-range subclass, and the characters read so far are
        ' returned.
        Try
            Dim charCount As Integer = ByteSwap.SwapUInt16(BitConverter.ToUInt16(data, position)) - 1

            For i As Integer = 0 To charCount - 1

                Dim code As Integer = ByteSwap.SwapUInt16(BitConverter.ToUInt16(data, position + 2 + (2 * i)))
                text = text & ChrW(code)

            Next

        Catch ex As System.ArgumentException

        End Try

        Return text

    End Function

    ''' <summary>
    ''' Runs on its own thread for one disk, builds a ScanGroup of its own, and adds it to
    ''' _scanGroups only if at least one frame survived.
    ''' </summary>
    Private Sub ScanDisk(ByVal disk As Sources.Context)

        Dim group As New ScanGroup
        Dim volumeNames As New Dictionary(Of Int64, String)

        'Pass 1: Determine which blocks belong to storage pool membership definitions
        Dim recordTable As New Dictionary(Of UInt32, SortedList(Of UInt32, Byte()))

        Dim sector As SectorModule.Sector = SectorModule.SharedSector
        ' Pass 1 covers 1048576 sectors, from 264192 through 1312767, testing every 64-byte slot
        ' of each sector.
        For sectorIndex As Long = 264192 To 1312767
            disk.TryReadSector(sectorIndex, sector)
            'Scan this block for definitions
            For offset As Integer = 0 To sector.Bytes.Length - 1 Step 64
                'Scan here for a definition
                Dim entry(63) As Byte
                Array.Copy(sector.Bytes, offset, entry, 0, 64)
                CollectRecordEntry(entry, recordTable)
            Next
        Next

        Dim assembled As New Dictionary(Of UInt32, Byte())

        For Each recordId As UInt32 In recordTable.Keys

            ' One 48-byte payload per collected part; a record with n parts yields n * 48 bytes.
            Dim data(recordTable(recordId).Count * 48 - 1) As Byte
            Dim complete As Boolean = True

            For part As Integer = 0 To recordTable(recordId).Count - 1
                ' SortedList keys come back ascending, so matching each key to its position proves
                ' parts 0 to n-1 are all present. Example: parts 0, 1, 3 fail at position 2, where
                ' the key is 3.
                If recordTable(recordId).Keys(part) <> part Then
                    complete = False
                    DebugLog.LogFormat(StringTable.GetString(-1707676044), recordId, part)
                    Exit For
                End If
                Array.Copy(recordTable(recordId).Values(part), 0, data, part * 48, 48)

            Next

            If data.Length = 0 Then complete = False

            If complete Then

                assembled(recordId) = data

                ' Record layout: byte 0 is the type, bytes 2-5 must be zero, bytes 6-7 give the
                ' payload length, and the payload starts at byte 8; the assertion below requires
                ' it to fit within the assembled parts.
                Dim recordType As Byte = data(0)
                Dim payloadLength As UInt16 = ByteSwap.SwapUInt16(BitConverter.ToUInt16(data, 6))

                Dim reserved As UInt32 = BitConverter.ToUInt32(data, 2)
                Trace.Assert(reserved = 0, StringTable.GetString(-1707675719))
                Trace.Assert((payloadLength + 8) <= data.Length, StringTable.GetString(-1707675728))

                ' Records with a zero payload length are skipped without being parsed.
                If payloadLength <> 0 Then

                    Dim payload(payloadLength - 1) As Byte
                    Array.Copy(data, 8, payload, 0, payloadLength)

                    Select Case recordType


                        Case 1
                            'Pool name
                            DebugLog.LogLine(StringTable.GetString(-1707675729))
                            DebugLog.LogLine(DebugLog.HexDump(payload))
                            ' Type 1: the pool name starts at fixed offset 18 and replaces the
                            ' default group label that PopulateResults shows.
                            group._label = RecoveryScanner.ReadName(payload, 18)

                        Case 3
                            'Vdisk name
                            DebugLog.LogLine(DebugLog.HexDump(payload))
                            Dim namePosition As Integer = 0
                            ' Type 3: two varints, the first being the volume id, then 16 skipped
                            ' bytes and the name. The id is later matched against extent group
                            ' keys to label frames.
                            Dim volumeId As Int64 = RecoveryScanner.ReadVarInt(payload, namePosition)
                            Dim volumeValue As Int64 = RecoveryScanner.ReadVarInt(payload, namePosition)
                            namePosition = namePosition + 16
                            Dim volumeName As String = RecoveryScanner.ReadName(payload, namePosition)
                            volumeNames(volumeId) = volumeName

                        Case 2

                            'Physical disk in pool
                            Dim diskPosition As Integer = 0
                            ' Type 2: two varints, the first being the member index that extents
                            ' use as _targetId, then a 16-byte GUID matched as a string against
                            ' _disksByGuid.
                            Dim diskIndex As Int64 = RecoveryScanner.ReadVarInt(payload, diskPosition)
                            Dim diskValue As Int64 = RecoveryScanner.ReadVarInt(payload, diskPosition)
                            Dim guidBytes(15) As Byte
                            Array.Copy(payload, diskPosition, guidBytes, 0, 16)

                            Dim diskGuid As Guid = New Guid(guidBytes)

                            DebugLog.LogFormat(StringTable.GetString(-1707675703), recordId, diskIndex, diskValue, diskGuid.ToString)

                            'Create this pool entry
                            If _disksByGuid.ContainsKey(diskGuid.ToString) Then
                                DebugLog.LogFormat(StringTable.GetString(-1707675892), diskIndex, _disksByGuid.Item(diskGuid.ToString).SourcePath)
                            End If
                            ' Recorded even when the GUID matches no registered disk, so the frame
                            ' can still name that member.
                            group._guidByIndex(diskIndex) = diskGuid.ToString

                        Case 4

                            'Extent definition

                            'Create this extent entry

                            Dim values As New List(Of Int64)
                            Dim valueText As String = String.Empty

                            Dim fieldPosition As Integer = 0
                            ' Same decoding as ReadVarInt, repeated until the payload is used up;
                            ' decoded fields are appended in order.
                            While fieldPosition < payload.Length


                                Dim fieldLength As Byte = payload(fieldPosition)
                                Trace.Assert(fieldLength < 9, StringTable.GetString(-1707675811))
                                Dim fieldValue As Int64 = 0
                                fieldPosition = fieldPosition + 1

                                For i As Integer = 0 To fieldLength - 1

                                    Dim digit As Int64 = payload(fieldPosition + i)
                                    digit = digit * (256 ^ (fieldLength - i - 1))
                                    fieldValue = fieldValue + digit

                                Next

                                values.Add(fieldValue)
                                valueText = valueText & fieldValue.ToString(StringTable.GetString(-1707699859)) & "; "
                                fieldPosition = fieldPosition + fieldLength

                            End While

                            ' Fields 2-7 map to span, group key, offset, column, target and
                            ' disk slab.
                            Trace.Assert(values.Count = 8, StringTable.GetString(-1707675829))
                            ' The first field must be zero; field 1 is decoded but not stored.
                            Trace.Assert(values(0) = 0, StringTable.GetString(-1707675839))

                            Dim extent As New ExtentRecord

                            extent._blockSpan = values(2)
                            extent._groupKey = values(3)
                            extent._column = values(5)
                            extent._targetId = values(6)
                            extent._diskSlab = values(7)
                            extent._offset = values(4)

                            DebugLog.LogFormat(StringTable.GetString(-1707675777), recordId, extent.ToString)

                            If Not group._extentsByKey.ContainsKey(extent._groupKey) Then
                                group._extentsByKey.Add(extent._groupKey, New List(Of ExtentRecord))
                            End If

                            group._extentsByKey(extent._groupKey).Add(extent)

                        Case Else
                            DebugLog.LogFormat(StringTable.GetString(-1707675804), recordId, recordType, payloadLength, DebugLog.HexDump(payload))

                    End Select

                End If
            End If
        Next

        For Each groupKey As Int64 In group._extentsByKey.Keys

            'Sort list by order of extent offset.

            DebugLog.LogFormat(StringTable.GetString(-1707676510), groupKey)
            group._extentsByKey(groupKey).Sort()


            'Now, we want to calculate the total range of data present for this plex.
            Dim counter As New FrequencyCounter(Of Int64)(String.Empty, 0, 0)
            ' -1 means no extent has been seen, so the first extent starts a run without recording
            ' anything.
            Dim lastOffset As Int64 = -1
            Dim lastColumn As Int64 = -1

            For index As Integer = 0 To group._extentsByKey(groupKey).Count - 1

                Dim extent As ExtentRecord = group._extentsByKey(groupKey).Item(index)
                DebugLog.LogLine(extent.ToString)

                ' Records lastColumn+1 of the final extent in each offset run. Example: offset 0
                ' with columns 0, 1, 2 records 3. GetTopKey is then used as the column count.
                If extent._offset <> lastOffset Then
                    If lastColumn >= 0 Then counter.RecordKey(lastColumn + 1)
                    lastOffset = extent._offset
                End If

                lastColumn = extent._column

            Next

            ' Closes the final run, which the loop never records because no later offset follows
            ' it.
            If lastColumn >= 0 Then counter.RecordKey(lastColumn + 1)

            DebugLog.LogFormat(StringTable.GetString(-1707676458), groupKey, counter.GetTopKey)

            'Determine the parity method of this plex
            lastOffset = -1
            Dim runningTotal As Long = 0
            Dim runningCount As Long = 0
            ' Slots 1 to 4 score candidate divisors of the column count: slot 1 the count itself,
            ' slot 2 half, slot 3 a third, slot 4 one less, the same divisors the Select below
            ' applies for Simple, Mirror, Mirror3 and Parity. Slot 0 is never scored.
            Dim mismatches(4) As Integer

            ' A column count that cannot be split evenly rules a candidate out with a 1000
            ' penalty. Example: 4 columns penalizes only slot 3 (4 mod 3 = 1); 2 columns penalizes
            ' slots 3 and 4.
            If counter.GetTopKey Mod 2 <> 0 Then mismatches(2) += 1000
            If counter.GetTopKey Mod 3 <> 0 Then mismatches(3) += 1000
            If counter.GetTopKey < 3 Then mismatches(4) += 1000

            For index As Integer = 0 To group._extentsByKey(groupKey).Count - 1

                Dim extent As ExtentRecord = group._extentsByKey(groupKey).Item(index)
                Trace.Assert(extent._blockSpan = 1 Or extent._blockSpan = 4)
                ' Offsets are divided by _blockSpan first, so a 4-row extent at offset 8 is tested
                ' as 2.
                Dim scaledOffset As Int64 = extent._offset \ extent._blockSpan
                Dim columnCount As Int64 = counter.GetTopKey

                ' Each extent whose scaled offset is not a multiple of a candidate's divisor adds
                ' one mismatch to that candidate.
                If scaledOffset Mod columnCount <> 0 Then mismatches(1) = mismatches(1) + 1
                Try
                    ' A zero divisor throws DivideByZeroException and counts as a mismatch; with 1
                    ' column, every divisor but the first is zero.
                    If scaledOffset Mod (columnCount \ 2) <> 0 Then mismatches(2) = mismatches(2) + 1
                Catch ex As DivideByZeroException
                    mismatches(2) = mismatches(2) + 1
                End Try

                Try
                    If scaledOffset Mod (columnCount \ 3) <> 0 Then mismatches(3) = mismatches(3) + 1
                Catch ex As DivideByZeroException
                    mismatches(3) = mismatches(3) + 1
                End Try

                Try
                    If scaledOffset Mod (columnCount - 1) <> 0 Then mismatches(4) = mismatches(4) + 1
                Catch ex As DivideByZeroException
                    mismatches(4) = mismatches(4) + 1
                End Try

            Next

            Dim layout As LayoutTypes.BoundKind = LayoutTypes.BoundKind.Simple
            Dim best As Integer = mismatches(1)
            ' Walking down from slot 4 with a strict comparison, a slot wins only by beating every
            ' score already kept, so ties with slot 1 keep Simple. Example: scores 0, 0, 1000, 0
            ' for slots 1-4 give Simple. The slot number is assigned directly as the enum value.
            For i As Integer = UBound(mismatches) To 1 Step -1
                'Simplest really is simplest
                If mismatches(i) < best Then best = mismatches(i) : layout = i
            Next

            DebugLog.LogFormat(StringTable.GetString(-1707676431), groupKey, counter.GetTopKey, layout, mismatches(1), mismatches(2), mismatches(3), mismatches(4))


            ' Frames are built only when a layout was chosen and at least one column was found.
            If layout <> LayoutTypes.BoundKind.Unknown And counter.GetTopKey > 0 Then


                Dim label As String = StringTable.GetString(-1707691538)
                If volumeNames.ContainsKey(groupKey) Then label = volumeNames(groupKey)

                Dim frame As New LayoutXml.Frame(counter.GetTopKey, layout, label)

                ' Starts as a copy of the checked sources; members matched to registered disks are
                ' removed from it.
                Dim remainingDisks As New List(Of Sources.Context)(EntryCodec.CheckedSources)
                Dim missingTargets As New List(Of Int64)
                Dim childByTarget As New Dictionary(Of Integer, Integer)
                Dim childNames As New Dictionary(Of Integer, String)


                For index As Integer = 0 To group._extentsByKey(groupKey).Count - 1

                    Dim extent As ExtentRecord = group._extentsByKey(groupKey).Item(index)
                    Trace.Assert(extent._blockSpan = 1 Or extent._blockSpan = 4)
                    Dim rowOffset As Int64 = extent._offset


                    ' Turns the offset into a row index by dividing by the layout's divisor.
                    ' Example: Parity with 4 columns turns offset 9 into row 9 \ 3 = 3.
                    Select Case layout
                        Case LayoutTypes.BoundKind.Simple
                            'Equal stripe
                            rowOffset \= counter.GetTopKey
                        Case LayoutTypes.BoundKind.Mirror
                            rowOffset \= counter.GetTopKey \ 2
                        Case LayoutTypes.BoundKind.Mirror3
                            rowOffset \= counter.GetTopKey \ 3
                        Case LayoutTypes.BoundKind.Parity
                            rowOffset \= counter.GetTopKey - 1
                    End Select

                    ' Slab numbers are shifted up by 2; only results of zero or more, with a
                    ' non-negative row, place entries.
                    extent._diskSlab = extent._diskSlab + 2

                    If extent._diskSlab >= 0 Then
                        If rowOffset >= 0 Then

                            Dim childIndex As Integer = 0

                            ' The first extent for a target adds one child segment covering that
                            ' member's full length; later extents reuse its index through
                            ' childByTarget.
                            If Not childByTarget.ContainsKey(extent._targetId) Then

                                Dim member As Sources.Context = Nothing
                                Dim memberName As String = StringTable.GetString(-1707676618) & extent._targetId.ToString(StringTable.GetString(-1707699859))

                                If group._guidByIndex.ContainsKey(extent._targetId) Then
                                    memberName = group._guidByIndex(extent._targetId)
                                    If _disksByGuid.ContainsKey(group._guidByIndex(extent._targetId)) Then
                                        member = _disksByGuid(memberName)
                                        remainingDisks.Remove(member)
                                    End If
                                End If

                                ' When the index has no GUID or the GUID matches no registered
                                ' disk, a placeholder from Markers.DiskCatalog stands in under the
                                ' GUID or generated name, and the target is listed as missing.
                                If member Is Nothing Then
                                    member = Markers.DiskCatalog.Create(memberName)
                                    missingTargets.Add(extent._targetId)
                                End If

                                frame.AddChild(New LayoutXml.Segment(0, member.LengthInSectors, member))

                                ' AddChild appends, so Count - 1 is the index of the segment just
                                ' added.
                                childByTarget.Add(extent._targetId, frame._children.Count - 1)
                                childNames.Add(frame._children.Count - 1, memberName)

                            End If

                            childIndex = childByTarget(extent._targetId)

                            Dim entryIndex As Integer

                            If childIndex >= 0 Then
                                ' Bits.Pack combines the child index with the shifted slab into
                                ' one entry value.
                                entryIndex = Bits.Pack(childIndex, extent._diskSlab)
                            Else
                                entryIndex = -1
                            End If

                            ' Consecutive rows get consecutive values. Example: _blockSpan 4 at
                            ' row 10 writes entryIndex, +1, +2 and +3 into rows 10-13 of the
                            ' extent's column.
                            For k As Integer = 0 To extent._blockSpan - 1
                                frame.SetEntry(rowOffset + k, extent._column, entryIndex + k)
                            Next

                        End If
                    End If
                Next

                ' A frame is kept only when _rows has more than one item.
                If frame._rows.Count > 1 Then group._pools.Add(frame)

            End If

        Next

        If group._pools.Count > 0 Then
            ' Several ScanDisk threads may finish together, so appends to the shared list are
            ' serialized on the list itself.
            SyncLock _scanGroups
                _scanGroups.Add(group)
            End SyncLock
        End If



    End Sub

    ''' <summary>
    ''' Scores how well byte columns satisfy XOR parity: positions where every byte is zero are
    ''' skipped, and the rest match when their XOR is zero. Example: bytes 1, 2 and 3 XOR to 0 and
    ''' match. Returns the match fraction, or -1 when no position was checked.
    ''' </summary>
    Private Function GetParityMatchRatio(ByVal buffers As List(Of Byte())) As Double

        Dim checkedCount As Integer = 0
        Dim matchCount As Integer = 0
        Dim position As Integer = 0

        Do
            Dim allZero As Boolean = True
            For bufferIndex As Integer = 0 To buffers.Count - 1
                ' Scanning stops at the first position past the end of any buffer, so the shortest
                ' buffer bounds the range.
                If position >= buffers(bufferIndex).Length Then

                    'End of available range
                    Exit Do

                Else
                    If buffers(bufferIndex)(position) <> 0 Then allZero = False
                End If
            Next

            If Not allZero Then
                Dim parity As Integer
                parity = 0
                For bufferIndex As Integer = 0 To buffers.Count - 1
                    parity = parity Xor buffers(bufferIndex)(position)
                Next

                checkedCount = checkedCount + 1

                If parity = 0 Then
                    'We have a match
                    matchCount = matchCount + 1
                End If

            End If

            position = position + 1

        Loop

        If checkedCount = 0 Then Return -1
        Return matchCount / checkedCount

    End Function

    Private _threads As New List(Of Thread)
    Friend _readOnlyMode As Boolean = False

    ''' <summary>
    ''' Runs the whole scan on the calling thread behind the progress dialog. The order matters:
    ''' ScanDisk threads read _disksByGuid without locking, and _scanGroups is pruned only after
    ''' every thread has joined.
    ''' </summary>
    Friend Sub ScanDisks(ByVal disks() As Sources.Context)

        Trace.Assert(disks.Length > 0)

        ProgressDialog.ShowProgress("Reading disk pool data", False, False)

        ' Registration finishes before any worker starts; the last _ignoredDiskCount disks are
        ' skipped here but still scanned below.
        For diskIndex As Integer = 0 To disks.Length - 1 - RecoveryScanner._ignoredDiskCount

            'Check for the magic number
            'Has to start "SPACEDB"

            RecoveryScanner.RegisterDiskHeader(disks(diskIndex))

        Next

        For i As Integer = 0 To disks.Length - 1
            Dim worker As New Thread(AddressOf ScanDisk)
            worker.Priority = ThreadPriority.BelowNormal
            worker.Start(disks(i))
            _threads.Add(worker)
        Next

        For Each runningWorker As Thread In _threads
            runningWorker.Join()
        Next



        ' Signatures are compared across all groups, so a frame found on several member disks is
        ' kept once, in the first group in _scanGroups order, which is the order in which workers
        ' added their groups.
        Dim seen As New HashSet(Of String)

        For i As Integer = 0 To _scanGroups.Count - 1

            Dim poolIndex As Integer = 0
            Dim group As ScanGroup = _scanGroups(i)

            Do Until poolIndex >= group._pools.Count

                'Check that this hasn't already been instantiated with different pool membership.
                Dim signature As String = group._pools(poolIndex).Signature

                If seen.Contains(signature) Then
                    ' poolIndex is not advanced because the next frame shifts into this slot.
                    group._pools.RemoveAt(poolIndex)
                Else
                    seen.Add(signature)
                    poolIndex = poolIndex + 1
                End If

            Loop

        Next

        Dim groupIndex As Integer = 0

        Do Until groupIndex >= _scanGroups.Count

            ' Groups left with no frames after de-duplication are dropped, so PopulateResults
            ' lists only groups with frames.
            If _scanGroups(groupIndex)._pools.Count = 0 Then
                _scanGroups.RemoveAt(groupIndex)
            Else
                groupIndex += 1
            End If

        Loop


        ProgressDialog.HideProgress()

    End Sub

    Friend Sub PopulateResults(ByVal view As ListView)

        view.Items.Clear()

        ' With nothing found, three message rows fill the list; the deep scan button is enabled in
        ' both branches.
        If _scanGroups.Count = 0 Then

            view.Items.Add(New ListViewItem(StringTable.GetString(-1707676606)))
            view.Items.Add(New ListViewItem(StringTable.GetString(-1707676229)))
            view.Items.Add(New ListViewItem(StringTable.GetString(-1707676212)))

            view.Columns(0).AutoResize(ColumnHeaderAutoResizeStyle.ColumnContent)
            My.Forms.MainWnd.GetDeepScanSplitButton.Enabled = True
            Exit Sub


        Else

            My.Forms.MainWnd.GetDeepScanSplitButton.Enabled = True

        End If

        Dim needsDisks As Boolean = False

        For groupIndex As Integer = 0 To _scanGroups.Count - 1

            Dim group As ScanGroup
            group = _scanGroups.Item(groupIndex)

            Dim groupItem As New ListViewItem(group._label)
            Dim disksHeader As New ListViewItem(StringTable.GetString(-1707687963))

            disksHeader.IndentCount = 1

            view.Items.Add(groupItem)
            view.Items.Add(disksHeader)


            'Enumerate the displayed disks for this pool

            Dim disks As New SortedList(Of String, Sources.Context)

            ' Keying by SourcePath and GetDescription lists a disk once even when several frames use it.
            For poolIndex As Integer = 0 To group._pools.Count - 1
                For childIndex As Integer = 0 To group._pools(poolIndex)._children.Count - 1

                    Dim disk As Sources.Context = DirectCast(group._pools(poolIndex)._children.Item(childIndex), LayoutXml.Segment)._source
                    disks(disk.SourcePath & " " & disk.GetDescription) = disk

                Next
            Next

            For Each entry As KeyValuePair(Of String, Sources.Context) In disks

                Dim memberDisk As Sources.Context = entry.Value

                Dim diskItem As New ListViewItem(memberDisk.GetDisplayName)

                diskItem.IndentCount = 2

                diskItem.SubItems.Add(String.Empty)
                diskItem.SubItems.Add(StringUtils.FormatByteSize(memberDisk.LengthInBytes))
                diskItem.SubItems.Add(memberDisk.GetDescription)

                view.Items.Add(diskItem)

            Next


            Dim poolsHeader As New ListViewItem(StringTable.GetString(-1707676178))
            view.Items.Add(poolsHeader)


            poolsHeader.IndentCount = 1


            For poolIndex As Integer = 0 To group._pools.Count - 1

                Dim pool As LayoutXml.Frame
                pool = group._pools.Item(poolIndex)


                Dim poolItem As New ListViewItem(pool.GetLabel)
                poolItem.IndentCount = 2


                'Equal stripes etc
                poolItem.SubItems.Add(pool.GetModeName)

                ' CountCompleteRows is scaled at 512 bytes per row. Example: 2048 complete rows
                ' shows 1048576 bytes, formatted by FormatByteSize.
                poolItem.SubItems.Add(StringUtils.FormatByteSize(pool.CountCompleteRows * 512))

                Dim status As String = String.Empty

                Select Case pool.AssessRedundancy
                    Case LayoutXml.Redundancy.Healthy
                        status = "OK"

                    Case LayoutXml.Redundancy.Invalid
                        needsDisks = True
                        status = "Missing plexes!"

                    Case LayoutXml.Redundancy.Partial


                        ' A partial Simple frame does not ask for more disks; a partial frame in
                        ' any other mode does.
                        needsDisks = needsDisks Or pool.GetMode <> LayoutTypes.BoundKind.Simple
                        status = "Missing extents"
                        If Not _readOnlyMode Then
                            status = status & " (can rebuild)"
                        Else
                            status = status & " (unrecoverable)"
                        End If

                End Select

                poolItem.SubItems.Add(status)
                ' Tag keeps the frame on its list item so it can be recovered from a selection.
                poolItem.Tag = pool

                view.Items.Add(poolItem)

            Next

        Next


        ' Find Disks is enabled only if some frame is missing plexes or is partial in a non-Simple
        ' mode, and never in read-only mode.
        My.Forms.MainWnd.GetFindDisksButton.Enabled = needsDisks And Not (_readOnlyMode)

        'Perform formatting
        For Each column As ColumnHeader In view.Columns
            ' A width of -1 sizes each column to its longest item.
            column.Width = -1
        Next
    End Sub


End Module
