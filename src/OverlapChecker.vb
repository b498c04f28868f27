''' <summary>
''' Decides whether two disk extents hold the same data by reading both across a fixed window of
''' sectors and comparing them byte by byte. CheckMemberOverlap only forwards a segment's source
''' disk to CheckDiskOverlap. The module-level _checkedExtents dictionary persists across calls, so
''' once an extent is judged alike but nearly empty, every later call involving it returns False
''' without reading. A set cancellation flag ends a comparison with False, and each outcome is
''' written to the debug log.
''' </summary>
Module OverlapChecker

    ''' <summary>
    ''' Extents already found alike but nearly empty. Any later check involving them returns False
    ''' at once.
    ''' </summary>
    Private _checkedExtents As New Dictionary(Of Sources.Context, HashSet(Of Integer))

    Friend Function CheckMemberOverlap(ByVal segment As LayoutXml.Segment, ByVal segmentExtent As Integer, ByVal other As Sources.Context, ByVal otherExtent As Integer) As Boolean
        Return CheckDiskOverlap(segment._source, segmentExtent, other, otherExtent)
    End Function

    ''' <summary>
    ''' Compares two extents, one differing byte position per sector. Alike extents that hold data
    ''' are a match and return True; alike extents that are nearly empty are skipped, recorded so
    ''' neither is compared again, and return False.
    ''' </summary>
    Friend Function CheckDiskOverlap(ByVal first As Sources.Context, ByVal firstExtent As Integer, ByVal second As Sources.Context, ByVal secondExtent As Integer) As Boolean

        Dim message As String = String.Format("Checking {0} extent {1} against {2} extent {3}", first.SourcePath, firstExtent, second.SourcePath, secondExtent)

        ' Both extents are looked up, so the pair is short-circuited whichever side the recorded
        ' extent is passed on.
        If _checkedExtents.ContainsKey(first) Then
            If _checkedExtents(first).Contains(firstExtent) Then
                message = message & " but already checked."
                DebugLog.LogLine(message)
                Return False
            End If
        End If

        If _checkedExtents.ContainsKey(second) Then
            If _checkedExtents(second).Contains(secondExtent) Then
                message = message & " but already checked."
                DebugLog.LogLine(message)
                Return False
            End If
        End If


        ' Widening to Long before multiplying keeps large extent numbers from overflowing Integer.
        Dim firstSector As Long = firstExtent
        Dim secondSector As Long = secondExtent

        ' Example: extent 2 starts at sector 2 * 524288 + 264192 = 1312768.
        firstSector = firstSector * 524288 + 264192
        secondSector = secondSector * 524288 + 264192

        Dim nonEmpty As Integer = 0
        Dim differences As Integer = 0

        For i As Long = 0 To 524287

            If CancelState.Cancelled Then

                Return False

            End If

            Dim firstBuffer As SectorModule.Sector = SectorModule.SharedSector
            Dim secondBuffer As SectorModule.Sector = SectorModule.SharedSector

            first.TryReadSector(firstSector + i, firstBuffer)
            second.TryReadSector(secondSector + i, secondBuffer)

            ' At most one difference is counted per sector because the loop exits at the first
            ' differing byte, and nonzero bytes after that point in the sector are not counted
            ' either.
            For j As Integer = 0 To 511
                If firstBuffer.Bytes(j) <> 0 Then
                    nonEmpty = nonEmpty + 1
                End If

                If firstBuffer.Bytes(j) <> secondBuffer.Bytes(j) Then

                    differences = differences + 1
                    ' Each sector adds at most one difference, so this trips once more than 26214
                    ' of the 524288 sectors differ, about 5 percent.
                    If differences > 26214 Then

                        message = message & " /- Too many differences on this universe of extents!"
                        DebugLog.LogLine(message)
                        Return False

                    End If

                    Exit For

                End If
            Next
        Next

        ' Only firstBuffer feeds nonEmpty, so the emptiness verdict rests on the first extent
        ' alone.
        If nonEmpty > 8388608 Then
            message = message & " + match"
            DebugLog.LogLine(message)
            Return True
        End If

        message = message & " - Skipping empty extents"
        DebugLog.LogLine(message)

        If Not _checkedExtents.ContainsKey(first) Then _checkedExtents.Add(first, New HashSet(Of Integer))
        If Not _checkedExtents.ContainsKey(second) Then _checkedExtents.Add(second, New HashSet(Of Integer))

        _checkedExtents(first).Add(firstExtent)
        _checkedExtents(second).Add(secondExtent)

        Return False

    End Function


End Module
