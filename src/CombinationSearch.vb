' Works out which physical disks hold the members of a storage layout described by a list of
' frames. FindLayout turns the frames into text, passes it through Tokenizer.Transform, parses the
' result into groups and pairs, then runs pair checks and group checks in an order chosen by a
' cost estimate. A pair check looks for byte overlap between layout regions and each disk. A group
' check assigns candidate disks to the parity columns of one row and confirms the choice by XOR
' parity over bytes read from each candidate. Each success is recorded in _located, keyed by
' catalog identifier. StartSearch hands the inputs to RunSearch on a background thread, and
' CancelState.Cancelled is polled throughout so long loops can stop early.
Imports System.Threading

Partial Friend Module CombinationSearch
    Private _sources As List(Of Sources.Context) = Nothing
    Private _frames As List(Of LayoutXml.Frame) = Nothing
    ''' <summary>
    ''' Passed with the disks and offsets to EntropyAnalyzer.AnalyzeAll in CheckGroup.
    ''' </summary>
    Private _parityWidths As List(Of Integer) = Nothing
    ''' <summary>
    ''' Maps a disk catalog identifier to the disk found for it. Dictionary.Add throws if the same
    ''' identifier is located twice.
    ''' </summary>
    Private _located As New Dictionary(Of String, Sources.Context)
    Private _catalogs As New List(Of Markers.DiskCatalog)
    ''' <summary>
    ''' Candidate physical disks read by FindLayout, CheckPair and CheckGroup. Debug output marks
    ''' members of this list with "*".
    ''' </summary>
    Private _disks As New List(Of Sources.Context)
    Friend Messages As New Queue(Of String)
    Friend ProgressCount As Integer = 0
    Friend StepCount As Integer = 0
    ''' <summary>
    ''' Guards _lastProgress so that the elapsed-time check and the update in ReportThrottled happen
    ''' as one step across threads.
    ''' </summary>
    Private _progressLock As New Object
    ''' <summary>
    ''' Starts at module load, so the first throttled report can appear only 20 seconds after that
    ''' moment.
    ''' </summary>
    Private _lastProgress As Date = Now

    Friend Sub Initialize()
    End Sub

    ''' <summary>
    ''' Returns True as soon as any pair or group check locates a disk. Returns False on
    ''' cancellation, on an empty transform result, or when every check fails.
    ''' </summary>
    Private Function FindLayout() As Boolean
        Dim groups As New List(Of LayoutTypes.GroupRef)
        Dim pairs As New List(Of LayoutTypes.PairRef)

        ReportStatus("Getting storage space information", Nothing, Nothing, Nothing)
        Dim started As Date = Now
        Dim layoutText As String = DescribeFrames(_frames)
        Dim resolved As String = Tokenizer.Transform(2, layoutText)
        ' An empty or whitespace-only result stops the search before ParseLayout, which would
        ' otherwise fail reading the counts from the first two lines.
        If resolved.Trim.Length = 0 Then
            ReportStatus("cannot get storage space layout from metadata", Nothing, Nothing, Nothing)
            Return False
        End If
        ParseLayout(resolved, groups, pairs)
        ReportStatus("storage space layout written", groups.Count, pairs.Count, Now.Subtract(started).TotalSeconds)

        If CancelState.Cancelled Then
            Return False
        End If

        ' Starts at 1 so the division below never divides by zero, then takes the largest width
        ' among parity frames.
        Dim width As Integer = 1
        Dim diskCount As Integer = _disks.Count
        For Each frame As LayoutXml.Frame In _frames
            If frame.GetMode() = LayoutTypes.BoundKind.Parity Then
                width = System.Math.Max(width, frame.GetWidth())
            End If
        Next
        ' Compares a rough cost for group checks with one for pair checks. With 6 disks and width
        ' 3, groupCost = (6/3)^3 = 8 and pairCost = 36, so groups run first. With no parity frames
        ' the width stays 1 and groupCost = diskCount, which ties pairCost for a single disk, so
        ' pairs run first.
        Dim groupCost As Double = 1.0 * Math.Pow((diskCount / width), width)
        Dim pairCost As Double = 1.0 * Math.Pow(diskCount, 2)
        DebugLog.LogFormat("Checking parity math:", width, diskCount, groupCost, pairCost, Nothing, Nothing, Nothing, Nothing, Nothing)
        ' The cheaper kind of check runs first. Group checks in either branch use attempt 1 here.
        If groupCost < pairCost Then
            For groupIndex As Integer = 0 To groups.Count - 1
                ReportStatus("Checking physical disk structure (attempt 1)", groupIndex + 1, groups.Count, Nothing)
                If CheckGroup(groups(groupIndex), 1) Then
                    Return True
                End If
                If CancelState.Cancelled Then
                    Return False
                End If
            Next
            For pairIndex As Integer = 0 To pairs.Count - 1
                ReportStatus("Checking partition layout", pairIndex + 1, pairs.Count, Nothing)
                If CheckPair(pairs(pairIndex)) Then
                    Return True
                End If

                If CancelState.Cancelled Then
                    Return False
                End If
            Next
        Else
            For pairIndex As Integer = 0 To pairs.Count - 1
                ReportStatus("Checking partition layout", pairIndex + 1, pairs.Count, Nothing)
                If CheckPair(pairs(pairIndex)) Then
                    Return True
                End If

                If CancelState.Cancelled Then
                    Return False
                End If
            Next

            For groupIndex As Integer = 0 To groups.Count - 1
                ReportStatus("Checking physical disk structure (attempt 1)", groupIndex + 1, groups.Count, Nothing)
                If CheckGroup(groups(groupIndex), 1) Then
                    Return True
                End If
                If CancelState.Cancelled Then
                    Return False
                End If
            Next

        End If

        ' Retries every group with attempt 2 and then 3. In CheckGroup the attempt is the exact
        ' candidate count a column needs for its known disks to be selected when nothing was
        ' preselected.
        For attempt As Integer = 2 To 3
            For groupIndex As Integer = 0 To groups.Count - 1
                ReportStatus("Checking physical disk structure ", groupIndex + 1, groups.Count, Nothing)
                If CheckGroup(groups(groupIndex), attempt) Then
                    Return True
                End If
                If CancelState.Cancelled Then
                    Return False
                End If
            Next
        Next

        Return False
    End Function

    ''' <summary>
    ''' Kind 1 requires exactly one disk to overlap a frame member. Kind 2 searches ordered pairs of
    ''' disks. Each reference is unpacked by Bits.Unpack into an index and an offset.
    ''' </summary>
    Private Function CheckPair(ByVal pair As LayoutTypes.PairRef) As Boolean
        Dim frame As LayoutXml.Frame = _frames(pair.FrameIndex)
        If pair.GetKind() = 1 Then
            Trace.Assert(pair.FirstRef >= 0)
            Dim memberIndex As Integer
            Dim memberOffset As Integer
            Bits.Unpack(pair.FirstRef, memberIndex, memberOffset)
            Dim catalogIndex As Integer
            Dim diskOffset As Integer
            Bits.Unpack(pair.SecondRef, catalogIndex, diskOffset)
            Dim match As Sources.Context = Nothing
            ' A second overlapping disk makes the match ambiguous, so the check gives up rather
            ' than choose one.
            For diskIndex As Integer = 0 To _disks.Count - 1
                If CancelState.Cancelled Then
                    Return False
                End If
                If OverlapChecker.CheckMemberOverlap(frame._children(memberIndex), memberOffset, _disks(diskIndex), diskOffset) Then
                    If Not match Is Nothing Then
                        'overlaps more than one drive
                        Return False
                    Else
                        match = _disks(diskIndex)
                    End If

                End If
            Next
            If match Is Nothing Then
                Return False
            End If

            ' The catalog segment at catalogIndex supplies the key, and the single overlapping
            ' disk is stored against it.
            Dim catalog As Markers.DiskCatalog = CType(frame._children(catalogIndex), LayoutXml.Segment)._source
            Dim key As String = catalog.GetIdentifier()
            _located.Add(key, match)
            DebugLog.LogFormat("Storage space partition located using GPT:", key, match.GetSerial(), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            Return True
        Else

            Trace.Assert(pair.GetKind() = 2)
            Dim catalogIndex As Integer
            Dim firstOffset As Integer
            Bits.Unpack(pair.SecondRef, catalogIndex, firstOffset)
            Dim otherIndex As Integer
            Dim secondOffset As Integer
            Bits.Unpack(pair.ThirdRef, otherIndex, secondOffset)

            Dim firstPiece As Sources.Context = Nothing
            Dim secondPiece As Sources.Context = Nothing
            Dim checkedCount As Long = 0
            ' Used only as the total in progress reports, for example 5 disks give 20.
            Dim totalCount As Long = _disks.Count * (_disks.Count - 1)
            ' Tries each ordered pair of disks, since the overlap check reads the first disk at
            ' firstOffset and the second at secondOffset, so 5 disks give 5 * 4 = 20 pairs. Only
            ' the first disk of a matching pair is recorded.
            For first As Integer = 0 To _disks.Count - 1
                For second As Integer = 0 To _disks.Count - 1
                    If second = first Then Continue For
                    If CancelState.Cancelled Then
                        Return False
                    End If

                    checkedCount += 1
                    ' Throttled, because this inner loop can run many times between reports.
                    ReportThrottled("Checking unformatted regions on disks for storage space heap", checkedCount, totalCount, Nothing)
                    If OverlapChecker.CheckDiskOverlap(_disks(first), firstOffset, _disks(second), secondOffset) Then
                        'found the pieces of the space.
                        Dim piece As Sources.Context = _disks(first)
                        Dim catalog As Markers.DiskCatalog = CType(frame._children(catalogIndex), LayoutXml.Segment)._source
                        Dim key As String = catalog.GetIdentifier()
                        _located.Add(key, piece)
                        DebugLog.LogFormat("Storage space partition located by using space between partitions:", key, piece.GetSerial(), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                        Return True
                    End If
                Next
            Next
            Return False
        End If
    End Function

    ''' <summary>
    ''' The node must be a LayoutXml.Segment, since CType raises InvalidCastException otherwise. The
    ''' result is True only when its source is a DiskCatalog.
    ''' </summary>
    Private Function IsDiskNode(ByVal node As LayoutXml.Node) As Boolean
        Return TypeOf CType(node, LayoutXml.Segment)._source Is Markers.DiskCatalog
    End Function

    ''' <summary>
    ''' Works on one row (group.GroupKey) of a frame, whose columns each pack a child index and an
    ''' offset. Disk columns get every disk whose cached split matches the column. Other columns get
    ''' the segment's own source. TryOrder then picks one candidate per column that passes parity,
    ''' and the selected columns are recorded.
    ''' </summary>
    Private Function CheckGroup(ByVal group As LayoutTypes.GroupRef, ByVal attempt As Integer) As Boolean
        ' Counts how many disk columns use each offset. For disk offsets 100, 100 and 200 this
        ' gives {100: 2, 200: 1}, and only candidates at offset 200 start out selected.
        Dim offsetCounts As New Dictionary(Of Long, Integer)

        Dim frame As LayoutXml.Frame = _frames(group.FrameIndex)
        For column As Integer = 0 To frame.GetWidth() - 1
            Dim childIndex As Integer
            Dim offset As Long
            Bits.Unpack(frame._rows(group.GroupKey)(column), childIndex, offset)
            If IsDiskNode(frame._children(childIndex)) Then
                If Not offsetCounts.ContainsKey(offset) Then
                    offsetCounts.Add(offset, 0)
                End If
                offsetCounts(offset) += 1
            End If
        Next


        ' One slot per distinct offset. An empty dictionary gives a zero-length array.
        Dim offsets(offsetCounts.Count - 1) As Long
        offsetCounts.Keys.CopyTo(offsets, 0)
        ' Runs before the GetCachedSplit lookups below, which ask about the same disks and
        ' offsets.
        EntropyAnalyzer.AnalyzeAll(_disks, New List(Of Long)(offsets), _parityWidths)

        If CancelState.Cancelled Then
            Return False
        End If

        Dim columns As New List(Of List(Of SearchCandidate))
        Dim maxRows As Integer = 0
        For column As Integer = 0 To frame.GetWidth() - 1
            columns.Add(New List(Of SearchCandidate))
            Dim childIndex As Integer
            Dim offset As Long
            Bits.Unpack(frame._rows(group.GroupKey)(column), childIndex, offset)
            If IsDiskNode(frame._children(childIndex)) Then
                For Each disk As Sources.Context In _disks
                    ' A disk joins a column only when its split value at this offset equals the
                    ' column index, so each disk lands in at most one column per offset.
                    If EntropyAnalyzer.GetCachedSplit(disk, offset, frame.GetWidth()) = column Then
                        columns(column).Add(New SearchCandidate(disk, offset, offsetCounts(offset) = 1))
                    End If
                Next
            Else
                ' A non-disk column has a single candidate taken from the segment's source and
                ' never starts out selected.
                columns(column).Add(New SearchCandidate(CType(frame._children(childIndex), LayoutXml.Segment)._source, offset, False))
            End If

            ' A column with no candidates can never be filled, so no ordering is possible.
            If columns(column).Count = 0 Then
                DebugLog.LogFormat("Can't even get member?", column, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                Return False
            End If
            maxRows = Math.Max(columns(column).Count, maxRows)
        Next

        Dim anySelected As Boolean = False
        For column As Integer = 0 To frame.GetWidth() - 1
            For row As Integer = 0 To columns(column).Count - 1
                If columns(column)(row).IsSelected Then
                    anySelected = True
                End If
            Next
        Next

        ' With nothing preselected, a column is inferred only when its candidate count equals
        ' attempt. Then each of its candidates that is in _disks is selected. For example, attempt
        ' 1 accepts a column with exactly one known disk, and attempt 2 accepts columns with
        ' exactly two.
        If Not anySelected Then
            DebugLog.LogLine("Checking physical structure: no known devices?")
            Dim line As String = String.Empty
            For column As Integer = 0 To columns.Count - 1
                line += String.Format("{0}({1}), ", frame._rows(group.GroupKey)(column), columns(column).Count)
            Next
            DebugLog.LogLine(line)
            'We don't know about this disk.  see if we can "infer" the drive
            'from having other drives in the set, by comparing seq numbers
            For column As Integer = 0 To frame.GetWidth() - 1
                If columns(column).Count = attempt Then
                    For row As Integer = 0 To columns(column).Count - 1
                        If _disks.Contains(columns(column)(row).Candidate) Then
                            columns(column)(row).IsSelected = True
                            DebugLog.LogFormat("known member detected via sequence number", column, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                        End If
                    Next
                End If
            Next
        End If

        ' Recounts after inference. If still nothing is selected, the group cannot pin any disk.
        anySelected = False
        For column As Integer = 0 To frame.GetWidth() - 1
            For row As Integer = 0 To columns(column).Count - 1
                If columns(column)(row).IsSelected Then
                    anySelected = True
                End If
            Next
        Next
        If Not anySelected Then

            Return False
        Else
            'print matrix: physical disks, partitions on those disks
            DebugLog.LogLine("Checking physical structure:")
            ' Header of the debug matrix, showing each column's packed row value.
            Dim line As String = String.Empty
            For column As Integer = 0 To columns.Count - 1
                line += String.Format("P{0}, ", frame._rows(group.GroupKey)(column))
            Next
            DebugLog.LogLine(line)
            For row As Integer = 0 To maxRows - 1
                line = String.Empty
                For column As Integer = 0 To columns.Count - 1
                    If row < columns(column).Count Then
                        Dim selectedMark As String = "-"
                        Dim knownMark As String = "-"
                        If _disks.Contains(columns(column)(row).Candidate) Then
                            knownMark = "*"
                        End If
                        If columns(column)(row).IsSelected Then
                            selectedMark = "@"
                        End If
                        ' Each cell shows "@" when selected, "*" when the disk is in _disks, and
                        ' the last 12 characters of the serial. Shorter columns are padded with a
                        ' dashed cell.
                        line = line & selectedMark & knownMark & Right(columns(column)(row).Candidate.GetSerial(), 12) & "-| "
                    Else
                        line = line & "|------------| "
                    End If
                Next
                DebugLog.LogLine(line)
            Next

            ' Receives the chosen row index for each column. TryOrder writes into it while
            ' searching.
            Dim order(columns.Count - 1) As Integer
            If CancelState.Cancelled Then
                Return False
            End If
            If TryOrder(columns, order, 0, New List(Of Sources.Context)) Then
                'if we make it here, Then we know what the sequence of drives are.

                line = "Sequence Order: "
                For column As Integer = 0 To columns.Count - 1
                    Dim mark As String = "-"
                    If _disks.Contains(columns(column)(order(column)).Candidate) Then
                        mark = "*"
                    End If
                    line &= mark & Right(columns(column)(order(column)).Candidate.GetSerial(), 12) & "-, "
                Next
                DebugLog.LogLine(line)
                ' Records only the selected columns. Their catalog keys come from the column's own
                ' disk node, which the assertion checks.
                For column As Integer = 0 To columns.Count - 1
                    If columns(column)(order(column)).IsSelected Then
                        Dim childIndex As Integer
                        Dim offset As Long
                        Bits.Unpack(frame._rows(group.GroupKey)(column), childIndex, offset)
                        Trace.Assert(IsDiskNode(frame._children(childIndex)), "Can't get physical drive?")
                        Dim catalog As Markers.DiskCatalog = CType(frame._children(childIndex), LayoutXml.Segment)._source
                        Dim key As String = catalog.GetIdentifier()
                        _located.Add(key, columns(column)(order(column)).Candidate)
                        DebugLog.LogFormat("Storage space partition located by determining drive sequence:", key, columns(column)(order(column)).Candidate.GetSerial(), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                    End If
                Next
                ' Counts every entry in _located, including ones from earlier checks, not only
                ' those added by this call.
                Return _located.Count > 0
            Else
                'can't find drive, so...we can't find a partition.
                Return False
            End If
        End If


    End Function

    ''' <summary>
    ''' Depth-first search over columns. Each position takes a row whose candidate has not been used
    ''' at an earlier position. With 2, 1 and 2 candidates there are at most 4 full orderings, minus
    ''' any that reuse a disk. A full ordering must then pass three XOR parity stages.
    ''' </summary>
    Private Function TryOrder(ByVal columns As List(Of List(Of SearchCandidate)), ByRef order() As Integer, ByVal position As Integer, ByVal used As List(Of Sources.Context)) As Boolean
        If CancelState.Cancelled Then
            Return False
        End If
        If position < order.Length Then
            'We're picking a new drive.
            'This represents one drive.  there will be x number of drives, and we will test all permutations
            For row As Integer = 0 To columns(position).Count - 1
                ' Written before the used check. A skipped row is overwritten by the next row or
                ' left behind only on a branch that returns False.
                order(position) = row
                If used.Contains(columns(position)(row).Candidate) Then
                    Continue For
                End If
                ' Copied per branch so that sibling rows at this position do not see each other's
                ' choices.
                Dim nextUsed As New List(Of Sources.Context)(used)
                nextUsed.Add(columns(position)(row).Candidate)


                If TryOrder(columns, order, position + 1, nextUsed) Then
                    Return True
                End If
            Next
            Return False
        Else
            'print out what we've got.
            Dim line As String = "Validating parity: "
            For column As Integer = 0 To columns.Count - 1
                Dim mark As String = "-"
                If _disks.Contains(columns(column)(order(column)).Candidate) Then
                    mark = "*"
                End If
                line &= mark & Right(columns(column)(order(column)).Candidate.GetSerial(), 12) & "-, "
            Next
            DebugLog.LogLine(line)

            ' First stage: bytes 10 to 19 must XOR to zero across all columns, and any nonzero
            ' byte rejects the ordering at once.
            Dim mismatch As Boolean = False
            For index As Integer = 10 To 19
                If CancelState.Cancelled Then
                    Return False
                End If
                Dim parity As Integer = 0
                For column As Integer = 0 To columns.Count - 1
                    parity = parity Xor columns(column)(order(column)).Table(index)
                Next
                If parity <> 0 Then
                    mismatch = True
                    Exit For
                End If
            Next

            If Not mismatch Then
                Dim errors As Integer = 0
                ' Second stage: a 1024-byte window starting at 256 * 1024. More than 50 nonzero
                ' XOR results reject the ordering.
                For index As Integer = 256 * 1024 To 256 * 1024 + 1023
                    If CancelState.Cancelled Then
                        Return False
                    End If
                    Dim parity As Integer = 0
                    For column As Integer = 0 To columns.Count - 1
                        parity = parity Xor columns(column)(order(column)).Table(index)
                    Next
                    If parity <> 0 Then
                        errors += 1
                    End If
                    If errors > 50 Then
                        ' Logs the position reached inside the window divided by 1024.
                        DebugLog.LogFormat("Parity seems OK up to file", (index - 256 * 1024) / 1024, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                        mismatch = True
                        Exit For
                    End If
                Next
            End If

            If Not mismatch Then
                Dim errors As Integer = 0
                ' Third stage covers the whole 16 MiB table. The limit is CInt(16777216 / 20),
                ' which rounds 838860.8 to 838861, so more nonzero bytes than that reject the
                ' ordering.
                For index As Integer = 0 To 16 * 1024 * 1024 - 1
                    If CancelState.Cancelled Then
                        Return False
                    End If
                    Dim parity As Integer = 0
                    For column As Integer = 0 To columns.Count - 1
                        parity = parity Xor columns(column)(order(column)).Table(index)
                    Next
                    If parity <> 0 Then
                        errors += 1
                    End If
                    If errors > CInt(16 * 1024 * 1024 / 20) Then
                        DebugLog.LogFormat("Parity seems OK up to file", (index / (16.0 * 1024.0 * 1024.0)), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                        mismatch = True
                        Exit For
                    End If
                Next
            End If

            If Not mismatch Then
                Return True
            End If
        End If
        Return False

    End Function

    ''' <summary>
    ''' Returns immediately. RunSearch receives the SearchJob as its single thread argument and runs
    ''' at BelowNormal priority.
    ''' </summary>
    Friend Sub StartSearch(ByVal disks As List(Of Sources.Context), ByVal frames As List(Of LayoutXml.Frame))
        Dim job As New SearchJob

        job.Disks = disks
        job.Frames = frames
        Dim worker As New Thread(AddressOf RunSearch)
        worker.Priority = ThreadPriority.BelowNormal
        worker.Start(job)
    End Sub

    ''' <summary>
    ''' A report arriving within 20 seconds of the last one is dropped, not queued.
    ''' </summary>
    Private Sub ReportThrottled(ByVal text As String, ByVal first As Object, ByVal second As Object, ByVal third As Object)
        SyncLock _progressLock
            If Now.Subtract(_lastProgress).TotalSeconds >= 20 Then
                _lastProgress = Now
                ReportStatus(text, first, second, third)
            End If
        End SyncLock
    End Sub


    ''' <summary>
    ''' Produces one value per CRLF line: the frame count, then for each frame its mode as a byte,
    ''' its width, its comma-separated disk child indices, its row count, and one line per row
    ''' holding the key followed by the width's packed values. Trim removes only the trailing space,
    ''' so "0, 2, " becomes "0, 2,".
    ''' </summary>
    Private Function DescribeFrames(ByVal frames As List(Of LayoutXml.Frame)) As String
        Dim lines As New List(Of String)
        lines.Add(frames.Count.ToString)
        For index As Integer = 0 To frames.Count - 1
            Dim frame As LayoutXml.Frame = frames(index)
            lines.Add(CByte(frame.GetMode()).ToString)
            lines.Add(CStr(frame.GetWidth()))
            Dim disks As String = String.Empty
            For child As Integer = 0 To frame._children.Count - 1
                If IsDiskNode(frame._children(child)) Then
                    disks &= child.ToString & ", "
                End If
            Next
            lines.Add(disks.Trim)
            lines.Add(frame._rows.Count)
            For Each key As Integer In frame._rows.Keys
                Dim entry As String = key.ToString & ", "
                For column As Integer = 0 To frame.GetWidth() - 1
                    entry &= frame._rows(key)(column).ToString & ", "
                Next
                lines.Add(entry.Trim)
            Next
        Next
        Dim result As String = String.Empty
        For index As Integer = 0 To lines.Count - 1
            result &= lines(index) & vbCrLf
        Next
        Return result.Trim
    End Function

    ''' <summary>
    ''' Reads the group count from the first line and the pair count from the second. Then come that
    ''' many group lines of six fields, the last compared to "True", followed by pair lines of four
    ''' fields, all split on ", ". The lists are cleared first, so results never mix with a previous
    ''' parse.
    ''' </summary>
    Private Sub ParseLayout(ByVal text As String, ByVal groups As List(Of LayoutTypes.GroupRef), ByVal pairs As List(Of LayoutTypes.PairRef))
        groups.Clear()
        pairs.Clear()

        Dim lines() As String = Split(text, vbCrLf)
        ' Implicit conversion from String. A non-numeric line raises InvalidCastException.
        Dim groupCount As Integer = lines(0)
        Dim pairCount As Integer = lines(1)
        Dim start As Integer = 2
        For index As Integer = start To start + groupCount - 1
            Dim parts() As String = Split(lines(index), ", ")
            groups.Add(New LayoutTypes.GroupRef(parts(0), parts(1), parts(2), parts(3), parts(4), parts(5) = "True", False))
        Next
        start += groupCount
        For index As Integer = start To start + pairCount - 1
            Dim parts() As String = Split(lines(index), ", ")
            pairs.Add(New LayoutTypes.PairRef(parts(0), parts(1), parts(2), parts(3)))
        Next
    End Sub

    ''' <summary>
    ''' Bundles both lists into one object because Thread.Start passes a single argument to the
    ''' worker.
    ''' </summary>
    Private Class SearchJob
        Friend Disks As List(Of Sources.Context)
        Friend Frames As List(Of LayoutXml.Frame)
    End Class

    ''' <summary>
    ''' One possible source for a column. It carries the bytes read from that source, which TryOrder
    ''' XORs, and a flag marking it as chosen.
    ''' </summary>
    Private Class SearchCandidate
        Friend Candidate As Sources.Context
        Private _offset As Long
        Friend Table() As Byte
        Friend IsSelected As Boolean = False
        Public Sub New(ByVal source As Sources.Context, ByVal offset As Long, ByVal selected As Boolean)
            Candidate = source
            _offset = offset
            IsSelected = selected
            ' Sized to 16 * 1024 * 1024 bytes, which is the range scanned by TryOrder's third
            ' stage.
            ReDim Table(16 * 1024 * 1024 - 1)
            Trace.Assert(True)
            ' The read position is offset * 524288 + 264192. For example, offset 2 reads from byte
            ' 1,312,768.
            Dim position As Long = _offset * 1024 * 512 + 512 * 516
            Candidate.ReadBytes(position, 32 * 1024, Table)
        End Sub
    End Class

End Module
