''' <summary>
''' Turns the frames' description into the lines the disk search reads.
''' </summary>
Friend Module Tokenizer

    ''' <summary>
    ''' Mode 2 turns CombinationSearch.DescribeFrames text into the group and pair lines that
    ''' CombinationSearch.ParseLayout reads: the group count, the pair count, then one line per
    ''' parity row with a missing member ("frame, row key, missing count, first missing column,
    ''' width, True") and one per mirror copy whose partner is missing ("frame, present entry,
    ''' missing entry, -1", or "frame, -1, missing entry, missing entry" when no copy of the group
    ''' is present). Rows with a column that has no entry are left out. Empty text, no frames or
    ''' another mode give an empty string.
    ''' </summary>
    Friend Function Transform(ByVal mode As Integer, ByVal text As String) As String
        Dim lines() As String = Split(text.Trim, vbCrLf)
        If mode <> 2 OrElse Val(lines(0)) < 1 Then
            Return String.Empty
        End If

        Dim groups As New List(Of String)
        Dim pairs As New List(Of String)
        Dim position As Integer = 1
        For frameIndex As Integer = 0 To CInt(lines(0)) - 1
            Dim kind As LayoutTypes.BoundKind = CType(CByte(lines(position)), LayoutTypes.BoundKind)
            Dim width As Integer = CInt(lines(position + 1))
            Dim missing As New List(Of Integer)
            For Each part As String In Split(lines(position + 2), ",")
                If part.Trim.Length > 0 Then
                    missing.Add(CInt(part))
                End If
            Next
            Dim rowCount As Integer = CInt(lines(position + 3))
            position += 4

            For row As Integer = 0 To rowCount - 1
                Dim parts() As String = Split(lines(position + row), ",")
                Dim key As Integer = CInt(parts(0))
                Dim entries(width - 1) As Integer
                Dim absent As Boolean = False
                For column As Integer = 0 To width - 1
                    entries(column) = CInt(parts(column + 1))
                    absent = absent Or entries(column) < 0
                Next

                Select Case kind
                    Case LayoutTypes.BoundKind.Parity
                        Dim missingCount As Integer = 0
                        Dim firstMissing As Integer = -1
                        For column As Integer = 0 To width - 1
                            If entries(column) >= 0 AndAlso missing.Contains(entries(column) >> 20) Then
                                missingCount += 1
                                If firstMissing < 0 Then firstMissing = column
                            End If
                        Next
                        If missingCount > 0 And Not absent Then
                            groups.Add(String.Join(", ", frameIndex, key, missingCount, firstMissing, width, True))
                        End If

                    Case LayoutTypes.BoundKind.Mirror, LayoutTypes.BoundKind.Mirror3
                        ' Copy groups are consecutive columns, as in Frame.AssessRedundancy.
                        Dim copies As Integer = 2
                        If kind = LayoutTypes.BoundKind.Mirror3 Then
                            copies = 3
                        End If
                        For first As Integer = 0 To width - copies Step copies
                            Dim present As Integer = -1
                            Dim lost As New List(Of Integer)
                            For column As Integer = first To first + copies - 1
                                If entries(column) < 0 Then
                                    Continue For
                                End If
                                If missing.Contains(entries(column) >> 20) Then
                                    lost.Add(entries(column))
                                ElseIf present < 0 Then
                                    present = entries(column)
                                End If
                            Next
                            If present >= 0 Then
                                For Each entry As Integer In lost
                                    pairs.Add(String.Join(", ", frameIndex, present, entry, -1))
                                Next
                            ElseIf lost.Count >= 2 Then
                                pairs.Add(String.Join(", ", frameIndex, -1, lost(0), lost(1)))
                            End If
                        Next
                End Select
            Next
            position += rowCount
        Next

        Dim result As New List(Of String)
        result.Add(groups.Count.ToString)
        result.Add(pairs.Count.ToString)
        result.AddRange(groups)
        result.AddRange(pairs)
        Return String.Join(vbCrLf, result)
    End Function

End Module
