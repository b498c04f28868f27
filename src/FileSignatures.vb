''' <summary>
''' Detects file types by matching masked byte signatures against file contents in 512-byte blocks,
''' with signatures looked up by file name or extension. Definition lines come either from a
''' download decoded by EnsureLoaded or from a file read by RunFromCommandLine, and ParseDefinitions
''' groups them into commands that register signatures and exclusions. BuildSignatureTables must run
''' after EntryCodec.SlabStructures holds the NameSignatureRule fingerprints, because only
''' signatures those rules reference are indexed into the byte-prefix tables. FindMatches uses those
''' tables to record, for each signature, the block starts where it hit, and NameSignatureRule.Match
''' tests one block against that result. The state is kept in module-level fields that all these
''' methods share.
''' </summary>
Friend Module FileSignatures

#Region "Skeleton file signature class"

    ''' <summary>
    ''' One masked byte pattern: a data byte matches when (data And Mask) equals Sig at the same
    ''' index. Debug holds the registered name, and FixedOffset or AnyOffset chooses where the
    ''' pattern may sit.
    ''' </summary>
    <Serializable()> _
    Private NotInheritable Class SimpleFileSignature
        Friend Debug As String = ""
        Friend Mask As Byte()
        Friend Sig As Byte()
        Friend FixedOffset As Integer = 0
        Friend AnyOffset As Boolean
        ''' <summary>
        ''' With AnyOffset this caps how many start positions are tried after the given offset, and
        ''' FindMatches uses it to decide how many earlier 512-byte blocks a hit is credited to.
        ''' </summary>
        Friend MaxSearchLen As Integer = 512

        Friend Sub New(ByVal _Debug As String, _
                       ByVal _Mask As Byte(), _
                       ByVal _Sig As Byte(), _
                       ByVal _AnyOffset As Boolean, _
                       ByVal _FixedOffset As Integer, _
                       ByVal _MaxSearchLen As Integer)
            ' Mask and Sig keep the caller's arrays, so AddTextSignature's arrays are shared by
            ' every signature it registers for the same text.
            Me.Mask = _Mask
            Me.Sig = _Sig
            Me.Debug = _Debug
            Me.AnyOffset = _AnyOffset
            Me.FixedOffset = _FixedOffset
            Me.MaxSearchLen = _MaxSearchLen
            ' An any-offset pattern is located by searching, so a nonzero fixed offset would have
            ' no meaning for it.
            If Me.AnyOffset Then
                Trace.Assert((Me.FixedOffset = 0))
            End If
            ' Equal lengths let the match loops index Mask and Sig with the same counter. The FF
            ' checks on the first two bytes let the lookup tables and the first-byte shortcut
            ' compare raw data bytes with no mask applied.
            Trace.Assert((Me.Mask.Length = Me.Sig.Length))
            Trace.Assert((Me.Mask.Length > 0))
            If Me.AnyOffset Then
                Trace.Assert((Me.Mask(0) = &HFF))
            End If
            Trace.Assert((Me.Mask(0) = &HFF))
            Trace.Assert((Me.Mask(1) = &HFF))
            Return
        End Sub

        Friend Function MatchesAt(ByVal data As Byte(), _
                                  ByVal offset As Integer) As Boolean
            Dim i As Integer
            Dim searchLength As Integer
            Dim b As Byte
            ' Fixed-offset case: the pattern must start exactly FixedOffset bytes past offset, and
            ' a pattern that would run past the end of data fails at once.
            If Me.AnyOffset = False Then
                If offset + Me.Mask.Length + Me.FixedOffset > data.Length Then Return False
                For i = 0 To Me.Mask.Length - 1
                    b = data(offset + Me.FixedOffset + i) And Me.Mask(i)
                    If b <> Me.Sig(i) Then Return False
                Next
                Return True
            End If
            ' Any-offset case: the number of start positions tried is the room left after offset,
            ' capped at MaxSearchLen. For example, with 2000 bytes, offset 0 and a 4-byte mask,
            ' 1996 is capped to 512, so starts 0 through 511 are tried.
            searchLength = data.Length - Me.Mask.Length - offset
            If searchLength > Me.MaxSearchLen Then searchLength = Me.MaxSearchLen
            If searchLength < 0 Then Return False
            ' Mask(0) is asserted to be FF, so comparing the raw first byte with Sig(0) is a cheap
            ' filter that skips most start positions before the full masked comparison.
            Dim firstByte As Byte = Me.Sig(0)
            For j As Integer = offset To (offset + searchLength) - 1

                If data(j) <> firstByte Then Continue For
                Dim ok As Boolean = True
                For i = 0 To Me.Mask.Length - 1
                    b = data(j + i) And Me.Mask(i)
                    If b <> Me.Sig(i) Then
                        ok = False
                        Exit For
                    End If
                Next
                If ok = True Then Return True
            Next
            Return False
        End Function

    End Class

#End Region '#Region "Skeleton file signature class"

    ''' <summary>
    ''' Lookup tables indexed by the leading bytes of signatures. FindMatches checks a position
    ''' against these before looping over candidate signatures. The three pair tables are small
    ''' 256x256 filters consulted before the larger three-byte table.
    ''' </summary>
    Private twoByteStarts(,) As Boolean = New Boolean(255, 255) {}
    Private threeByteStarts(,,) As Boolean = New Boolean(255, 255, 255) {}
    Private firstSecondPairs(,) As Boolean = New Boolean(255, 255) {}
    Private secondThirdPairs(,) As Boolean = New Boolean(255, 255) {}
    Private firstThirdPairs(,) As Boolean = New Boolean(255, 255) {}

    ''' <summary>
    ''' Signature indices that were placed into the two-byte or three-byte tables. These are the
    ''' only signatures FindMatches ever tests.
    ''' </summary>
    Private twoByteSignatures As New List(Of Integer)
    Private threeByteSignatures As New List(Of Integer)
    ''' <summary>
    ''' Every registered signature, addressed by list index. Those indices are what
    ''' signaturesByName, NameSignatureRule.SignatureIndices and the FindMatches result all refer
    ''' to.
    ''' </summary>
    Private signatures As New List(Of SimpleFileSignature)

    ''' <summary>
    ''' Maps each lowercase name piece (a whole file name or an extension) to the indices of the
    ''' signatures registered under it.
    ''' </summary>
    Private signaturesByName As New Dictionary(Of String, List(Of Integer))
    ''' <summary>
    ''' How many times each unknown short extension was looked up. FindByExtension fills it and
    ''' ReportStatistics reads it.
    ''' </summary>
    Private unknownExtensionCounts As New Dictionary(Of String, Long)
    Private excludedNames As New HashSet(Of String)

    ''' <summary>
    ''' Set after definitions were parsed without a download error, so EnsureLoaded parses only
    ''' once.
    ''' </summary>
    Private loaded As Boolean = False

    ''' <summary>
    ''' Rebuilds the prefix tables from the signatures and the rules in EntryCodec.SlabStructures,
    ''' so the slab structures must be filled before this runs.
    ''' </summary>
    Friend Sub BuildSignatureTables()
        ' used(i) marks signatures that some NameSignatureRule references. Signatures nothing
        ' refers to stay out of the tables, and FindMatches never tests them.
        Dim used(signatures.Count - 1) As Boolean
        For i1 As Integer = 0 To 255
            For i2 As Integer = 0 To 255
                twoByteStarts(i1, i2) = False
                firstSecondPairs(i1, i2) = False
                secondThirdPairs(i1, i2) = False
                firstThirdPairs(i1, i2) = False
            Next
        Next
        ' Collects signature indices from every NameSignatureRule in every slab. Other fingerprint
        ' kinds are skipped.
        For Each slab As Integer In EntryCodec.SlabStructures.Keys
            For Each fingerprint As Fingerprints.Fingerprint In EntryCodec.SlabStructures(slab)
                If TypeOf fingerprint Is NameSignatureRule Then
                    Dim rule As NameSignatureRule = fingerprint
                    For j As Integer = 0 To (rule.SignatureIndices.Count - 1)
                        used(rule.SignatureIndices(j)) = True
                    Next
                End If
            Next
        Next
        Dim threeByteCount As Integer = 0
        Dim twoByteCount As Integer = 0
        For i As Integer = 0 To (signatures.Count - 1)
            Dim sig As SimpleFileSignature = signatures(i)
            Trace.Assert((sig.Mask(0) = &HFF))
            Trace.Assert((sig.Mask(1) = &HFF))
            Trace.Assert(((sig.Sig(0) <> 0) Or (sig.Sig(1) <> 0)))
            ' A signature goes into the three-byte group only when its third byte is fully masked
            ' and nonzero, so a data position must agree on three bytes before that signature is
            ' tested. Everything else is keyed on the first two bytes alone, which the asserts
            ' above require to be fully masked and not both zero.
            If (sig.Mask.Length > 2) AndAlso (sig.Mask(2) = &HFF) AndAlso (sig.Sig(2) <> 0) Then
                threeByteCount = threeByteCount + 1
                If used(i) Then
                    Dim b0 As Byte = sig.Sig(0)
                    Dim b1 As Byte = sig.Sig(1)
                    Dim b2 As Byte = sig.Sig(2)
                    threeByteStarts(b0, b1, b2) = True
                    firstSecondPairs(b0, b1) = True
                    secondThirdPairs(b1, b2) = True
                    firstThirdPairs(b0, b2) = True
                    threeByteSignatures.Add(i)
                End If
            Else
                twoByteCount = twoByteCount + 1
                If used(i) Then
                    twoByteStarts(sig.Sig(0), sig.Sig(1)) = True
                    twoByteSignatures.Add(i)
                End If
            End If
            Continue For
        Next
        ' The ratios logged here are the fraction of each group that was indexed.
        DebugLog.LogFormat(StringTable.GetString(-1707699490), signatures.Count, twoByteCount, (twoByteSignatures.Count / twoByteCount), threeByteCount, (threeByteSignatures.Count / threeByteCount), Nothing, Nothing, Nothing, Nothing)
        DebugLog.LogFormat(StringTable.GetString(-1707699706), excludedNames.Count, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        Return
    End Sub

    ''' <summary>
    ''' Scans data once and returns one entry per signature: a set of 512-byte block start offsets
    ''' where that signature was found, or Nothing when it was not found. Each position is first
    ''' checked against the prefix tables, so only signatures sharing the position's leading bytes
    ''' are tested in full.
    ''' </summary>
    Friend Function FindMatches(ByVal data As Byte()) As List(Of HashSet(Of Integer))
        Dim matches As New List(Of HashSet(Of Integer))(signatures.Count)
        For i As Integer = 0 To (signatures.Count - 1)
            matches.Add(New HashSet(Of Integer))
        Next
        Dim hitCount As Integer = 0
        ' Each position reads three bytes, so the loop stops early enough for position + 2 to stay
        ' inside data.
        For position As Integer = 0 To (data.Length - 3)
            Dim b0 As Byte = data(position)
            Dim b1 As Byte = data(position + 1)
            Dim b2 As Byte = data(position + 2)
            ' Every indexed two-byte signature is tested at this position, even though the table
            ' only says some signature starts with these two bytes. The masked comparison below
            ' settles which of them actually match.
            If twoByteStarts(b0, b1) Then
                hitCount = hitCount + 1
                For k As Integer = 0 To (twoByteSignatures.Count - 1)
                    Dim index As Integer = twoByteSignatures(k)
                    Dim sig As SimpleFileSignature = signatures(index)
                    If sig.AnyOffset Then
                        If position + sig.Mask.Length > data.Length Then Continue For
                        Dim match As Boolean = True
                        For j As Integer = 0 To (sig.Mask.Length - 1)
                            Dim masked As Byte = data(position + j) And sig.Mask(j)
                            If masked <> sig.Sig(j) Then
                                match = False
                                Exit For
                            End If
                        Next
                        ' An any-offset hit is credited to its own block and to each earlier block
                        ' within MaxSearchLen, because a search that begins at any of those blocks
                        ' could have found it. For example, position 1300 with MaxSearchLen 1024
                        ' lies in block 1024 (1300 - 276), and the loop adds 1024 and 512.
                        If match Then
                            For distance As Integer = 0 To (sig.MaxSearchLen - 1) Step 512
                                matches(index).Add(position - (position Mod 512) - distance)
                            Next
                        End If
                    Else
                        ' A fixed-offset signature counts only where the position inside its
                        ' 512-byte block equals FixedOffset. For example, FixedOffset 8 matches at
                        ' position 520 and records block 512.
                        If position Mod 512 <> sig.FixedOffset Then Continue For
                        If position + sig.Mask.Length > data.Length Then Continue For
                        Dim match As Boolean = True
                        For j As Integer = 0 To (sig.Sig.Length - 1)
                            Dim masked As Byte = data(position + j) And sig.Mask(j)
                            If masked <> sig.Sig(j) Then
                                match = False
                                Exit For
                            End If
                        Next
                        If match Then
                            matches(index).Add(position - (position Mod 512))
                        End If
                    End If
                    sig = Nothing
                Next
            End If
            ' The three cheap pair filters must all pass before the large three-byte table is
            ' consulted.
            If (firstSecondPairs(b0, b1) AndAlso secondThirdPairs(b1, b2)) AndAlso firstThirdPairs(b0, b2) Then
                If threeByteStarts(b0, b1, b2) Then
                    hitCount = hitCount + 1
                    For k As Integer = 0 To (threeByteSignatures.Count - 1)
                        Dim index As Integer = threeByteSignatures(k)
                        Dim sig As SimpleFileSignature = signatures(index)
                        If sig.AnyOffset Then
                            If position + sig.Mask.Length > data.Length Then Continue For
                            Dim match As Boolean = True
                            For j As Integer = 0 To (sig.Mask.Length - 1)
                                Dim masked As Byte = data(position + j) And sig.Mask(j)
                                If masked <> sig.Sig(j) Then
                                    match = False
                                    Exit For
                                End If
                            Next
                            If match Then
                                For distance As Integer = 0 To (sig.MaxSearchLen - 1) Step 512
                                    matches(index).Add(position - (position Mod 512) - distance)
                                Next
                            End If
                        Else
                            If position Mod 512 <> sig.FixedOffset Then Continue For
                            If position + sig.Mask.Length > data.Length Then Continue For
                            Dim match As Boolean = True
                            For j As Integer = 0 To (sig.Sig.Length - 1)
                                Dim masked As Byte = data(position + j) And sig.Mask(j)
                                If masked <> sig.Sig(j) Then
                                    match = False
                                    Exit For
                                End If
                            Next
                            If match Then
                                matches(index).Add(position - (position Mod 512))
                            End If
                        End If
                        sig = Nothing
                    Next
                End If
            End If
        Next
        ' Empty sets become Nothing, and NameSignatureRule.Match tests for Nothing before looking
        ' into a set.
        For i As Integer = 0 To (signatures.Count - 1)
            If matches(i).Count = 0 Then matches(i) = Nothing
        Next
        Return matches
    End Function

    ''' <summary>
    ''' Appends one signature and records its index under every piece of the name. Pieces are split
    ''' on a table string, so one definition can serve several names or extensions.
    ''' </summary>
    Private Sub AddSignature(ByVal name As String, _
                             ByVal MaskData As Byte(), _
                             ByVal SigData As Byte(), _
                             ByVal AnyOffset As Boolean, _
                             ByVal fixedOffset As Integer, _
                             ByVal maxsearchlen As Integer)
        Dim currentIndex As Integer = signatures.Count
        Trace.Assert(name.Contains(StringTable.GetString(-1707699622)))
        ' Names must already be lowercase because FindSignatures and CheckFile lowercase file
        ' names before lookup.
        Trace.Assert(name.ToLower = name)
        signatures.Add(New SimpleFileSignature(name, MaskData, SigData, AnyOffset, fixedOffset, maxsearchlen))
        Dim names() As String = Split(name, StringTable.GetString(-1707699112))
        For i As Integer = 0 To (names.Length - 1)
            If signaturesByName.ContainsKey(names(i)) = False Then
                signaturesByName.Add(names(i), New List(Of Integer))
            End If
            signaturesByName(names(i)).Add(currentIndex)
        Next
    End Sub

    ''' <summary>
    ''' Turns hyphens into the separator and then repeats one table-string replacement until the
    ''' length stops changing, so runs of separators collapse however long they are.
    ''' </summary>
    Private Function NormalizeHex(ByVal s As String) As String
        Dim r As String = s.Replace("-"c, " "c)
        Dim before As Integer
        Dim after As Integer
        Do
            before = r.Length
            r = r.Replace(StringTable.GetString(-1707699630), StringTable.GetString(-1707699112))
            after = r.Length
        Loop While before <> after
        Return r
    End Function

    ''' <summary>
    ''' Parses hex mask and signature text into bytes and registers them. Both strings must
    ''' normalize to the same number of two-character parts.
    ''' </summary>
    Private Sub AddHexSignature(ByVal name As String, _
                                ByVal mask As String, _
                                ByVal sig As String, _
                                ByVal AnyOffset As Boolean, _
                                ByVal fixedOffset As Integer, _
                                ByVal maxsearchlen As Integer)
        mask = NormalizeHex(mask)
        sig = NormalizeHex(sig)
        Trace.Assert((mask.Length = sig.Length))
        Dim maskParts() As String = Split(mask, StringTable.GetString(-1707699112))
        Dim sigParts() As String = Split(sig, StringTable.GetString(-1707699112))
        Trace.Assert((maskParts.Length = sigParts.Length))
        Dim maskBytes((maskParts.Length - 1)) As Byte
        Dim sigBytes((sigParts.Length - 1)) As Byte
        For i As Integer = 0 To (maskParts.Length - 1)
            Trace.Assert((maskParts(i).Length = 2))
            Trace.Assert((sigParts(i).Length = 2))
            ' Each part is converted by CByte after a table-string prefix is put in front of it. A
            ' part that does not convert throws.
            maskBytes(i) = CByte(StringTable.GetString(-1707697172) + maskParts(i))
            sigBytes(i) = CByte(StringTable.GetString(-1707697172) + sigParts(i))
            Continue For
        Next
        AddSignature(name, maskBytes, sigBytes, AnyOffset, fixedOffset, maxsearchlen)
    End Sub

    ''' <summary>
    ''' Registers five encodings of the same text under each name: raw bytes, UTF-8 after its
    ''' byte-order mark, UTF-16 little-endian, UTF-16 little-endian after FF FE, and UTF-16
    ''' big-endian after FE FF. All masks are fully FF, so the zero high bytes of the wide forms
    ''' must match too.
    ''' </summary>
    Private Sub AddTextSignature(ByVal names As String, _
                                 ByVal SearchString As String, _
                                 ByVal AnyOffset As Boolean, _
                                 ByVal FixedOffset As Integer, _
                                 ByVal MaxSearchLen As Integer)
        Dim textMask(SearchString.Length - 1) As Byte
        Dim textSig(SearchString.Length - 1) As Byte
        ' The UTF-8 form is three bytes longer than the text to hold the EF BB BF mark. Both
        ' byte-order-mark forms are two bytes longer than twice the text length.
        Dim utf8Mask(SearchString.Length + 2) As Byte
        Dim utf8Sig(SearchString.Length + 2) As Byte
        Dim wideMask((SearchString.Length * 2) - 1) As Byte
        Dim wideSig((SearchString.Length * 2) - 1) As Byte
        Dim bigEndianMask((SearchString.Length * 2) + 1) As Byte
        Dim bigEndianSig((SearchString.Length * 2) + 1) As Byte
        Dim bomMask((SearchString.Length * 2) + 1) As Byte
        Dim bomSig((SearchString.Length * 2) + 1) As Byte
        bomSig(0) = &HFF
        bomSig(1) = &HFE
        bigEndianSig(0) = &HFE
        bigEndianSig(1) = &HFF
        utf8Sig(0) = &HEF
        utf8Sig(1) = &HBB
        utf8Sig(2) = &HBF
        For i As Integer = LBound(textMask) To UBound(textMask)
            textMask(i) = &HFF
        Next
        For i As Integer = LBound(utf8Mask) To UBound(utf8Mask)
            utf8Mask(i) = &HFF
        Next
        For i As Integer = LBound(wideMask) To UBound(wideMask)
            wideMask(i) = &HFF
        Next
        For i As Integer = LBound(bomMask) To UBound(bomMask)
            bomMask(i) = &HFF
        Next
        For i As Integer = LBound(bigEndianMask) To UBound(bigEndianMask)
            bigEndianMask(i) = &HFF
        Next
        ' Only the low byte of each character is stored. CByte throws for characters above 255, so
        ' only such text can be used. For example, "AB" gives big-endian FE FF 00 41 00 42.
        For i As Integer = 0 To (SearchString.Length - 1)
            textSig(i) = CByte(AscW(SearchString(i)))
            utf8Sig(i + 3) = CByte(AscW(SearchString(i)))
            wideSig(i * 2) = CByte(AscW(SearchString(i)))
            bomSig((i * 2) + 2) = CByte(AscW(SearchString(i)))
            bigEndianSig((i * 2) + 2 + 1) = CByte(AscW(SearchString(i)))
        Next
        Dim nameList() As String = Split(names, StringTable.GetString(-1707699112))
        For i As Integer = 0 To (nameList.Length - 1)
            AddSignature(nameList(i), textMask, textSig, AnyOffset, FixedOffset, MaxSearchLen)
            AddSignature(nameList(i), utf8Mask, utf8Sig, AnyOffset, FixedOffset, MaxSearchLen)
            AddSignature(nameList(i), wideMask, wideSig, AnyOffset, FixedOffset, MaxSearchLen)
            AddSignature(nameList(i), bomMask, bomSig, AnyOffset, FixedOffset, MaxSearchLen)
            AddSignature(nameList(i), bigEndianMask, bigEndianSig, AnyOffset, FixedOffset, MaxSearchLen)
        Next
    End Sub

    ''' <summary>
    ''' Returns a one-rule list, or Nothing for an unknown name. The rule keeps a reference to the
    ''' dictionary's own index list rather than a copy.
    ''' </summary>
    Private Function CreateRules(ByVal name As String, _
                                 ByVal segment As Long) As List(Of Fingerprints.Fingerprint)
        If signaturesByName.ContainsKey(name) = False Then Return Nothing
        Dim r As New List(Of Fingerprints.Fingerprint)
        Dim rule As New NameSignatureRule
        rule.Offset = segment
        rule.SignatureIndices = signaturesByName(name)
        rule.RuleName = name
        r.Add(rule)
        Return r
    End Function

    ''' <summary>
    ''' Tries the whole lowercased file name first and falls back to its extension, including the
    ''' dot. For example, "Report.PDF" tries "report.pdf" and then ".pdf".
    ''' </summary>
    Friend Function FindSignatures(ByVal FileName As String, _
                                   ByVal segment As Long) As List(Of Fingerprints.Fingerprint)
        FileName = FileName.ToLower()
        Dim r As List(Of Fingerprints.Fingerprint) = FindByName(FileName, segment)
        If r Is Nothing = False Then Return r
        Dim dot As Integer = FileName.LastIndexOf(StringTable.GetString(-1707699622))
        ' Requiring dot > 0 means a name whose only dot is its first character is not treated as
        ' having an extension.
        If dot > 0 Then
            Dim extension As String = FileName.Substring(dot)
            Return FindByExtension(extension, segment)
        End If
        Return Nothing
    End Function

    Private Function FindByName(ByVal name As String, _
                                ByVal segment As Long) As List(Of Fingerprints.Fingerprint)
        Return CreateRules(name, segment)
    End Function

    Private Function FindByExtension(ByVal extension As String, _
                                     ByVal segment As Long) As List(Of Fingerprints.Fingerprint)
        If signaturesByName.ContainsKey(extension) = False Then
            ' Only extensions of five characters or fewer, counting the dot, are tallied. The lock
            ' guards the shared counts against concurrent lookups.
            If extension.Length <= 5 Then
                SyncLock unknownExtensionCounts
                    If unknownExtensionCounts.ContainsKey(extension) = False Then unknownExtensionCounts.Add(extension, 0)
                    unknownExtensionCounts(extension) = unknownExtensionCounts(extension) + 1
                End SyncLock
            End If
            Return Nothing
        End If
        Return CreateRules(extension, segment)
    End Function

    Private Sub AddExclusion(ByVal s As String)
        Trace.Assert(s = s.ToLower())
        excludedNames.Add(s)
        Return
    End Sub

    Friend Function IsExcluded(ByVal FileName As String) As Boolean
        FileName = FileName.ToLower
        If excludedNames.Contains(FileName) Then Return False
        Dim dot As Integer = FileName.LastIndexOf(StringTable.GetString(-1707699622))
        If dot > 0 Then
            Dim extension As String = FileName.Substring(dot)
            Return (excludedNames.Contains(extension) = False)
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Downloads the definition lines, unscrambles and decompresses them, and returns them. On a
    ''' web failure it returns an empty list and puts the message into errorMessage.
    ''' </summary>
    Private Function DownloadDefinitions(ByRef errorMessage As String) As List(Of String)
        errorMessage = String.Empty
        Dim r As New List(Of String)
        Try
            Dim client As New Net.WebClient
            Dim url As String = StringTable.GetString(-1707699639)
            ' The query carries BlockHasher.Checksum and Identity.ano(), joined by table strings.
            url = url + StringTable.GetString(-1707699308) + BlockHasher.Checksum + StringTable.GetString(-1707696392)
            url = url + StringTable.GetString(-1707699325) + Identity.ano()
            Dim data() As Byte = client.DownloadData(url)
            ' This exception is not a WebException, so the catch below does not handle it and it
            ' reaches the caller.
            If data.Length < 1000 Then Throw New Exception(StringTable.GetString(-1707699270) & data.Length & StringTable.GetString(-1707699240))
            ' Each byte is XORed with a rolling key that starts at 38 and becomes (key + j + 200)
            ' Mod 256 after byte j. For example, the key is 38 for byte 0, 238 for byte 1 and 183
            ' for byte 2.
            Dim key As Integer = 38
            For j As Integer = 0 To (data.Length - 1)
                data(j) = CByte(data(j) Xor key)
                key = (((key + j) + 200) Mod 256)
                Continue For
            Next
            Using ms As New IO.MemoryStream()
                ms.Write(data, 0, data.Length)
                ms.Position = 0
                ' The unscrambled bytes are a GZip stream. It is read in 2048-byte blocks into
                ' memory before being split into text lines.
                Using gz As New IO.Compression.GZipStream(ms, IO.Compression.CompressionMode.Decompress, True)
                    Dim blockSize As Integer = (8 * 256)
                    Using output As New IO.MemoryStream()
                        Do
                            Dim buf(blockSize - 1) As Byte
                            Dim nRead As Integer = gz.Read(buf, 0, blockSize)
                            If nRead = 0 Then Exit Do
                            output.Write(buf, 0, nRead)
                        Loop
                        output.Position = 0
                        Dim reader As New IO.StreamReader(output)
                        Do
                            Dim ln As String = reader.ReadLine()
                            If ln Is Nothing Then Exit Do
                            ' The first empty line ends the list, and anything after it is
                            ' ignored.
                            If ln = String.Empty Then Exit Do
                            r.Add(ln)
                        Loop
                        reader.Close()
                        output.Close()
                    End Using
                    gz.Close()
                End Using
                ms.Close()
            End Using
        Catch ex As System.Net.WebException
            If ex.Message Is Nothing = False Then
                errorMessage = ex.Message
            Else
                errorMessage = StringTable.GetString(-1707699262)
            End If
        End Try
        Return r
    End Function

    ''' <summary>
    ''' Loads the definitions at most once per successful download. A failed attempt leaves loaded
    ''' False, so the next call tries again. Callers still need BuildSignatureTables before
    ''' FindMatches.
    ''' </summary>
    Friend Function EnsureLoaded() As String
        If loaded Then Return String.Empty
        ' The empty string is always excluded.
        AddExclusion(String.Empty)
        Dim errorMessage As String = String.Empty
        Dim lines As List(Of String) = DownloadDefinitions(errorMessage)
        ParseDefinitions(lines)
        loaded = (errorMessage = String.Empty)
        Return errorMessage
    End Function

    ''' <summary>
    ''' Stand-alone test mode: reads definitions from a file named on the command line and scans a
    ''' folder, logging for each file whether its contents matched the signatures for its name or
    ''' extension.
    ''' </summary>
    Friend Sub RunFromCommandLine()
        Dim args(My.Application.CommandLineArgs.Count - 1) As String
        For i As Integer = 0 To (My.Application.CommandLineArgs.Count - 1)
            ' Each argument is lowercased and trimmed, and its first character is dropped.
            ' Recognized options are then picked out by an eight-character prefix, and the value
            ' is what follows that prefix.
            args(i) = My.Application.CommandLineArgs(i).ToLower().Trim().Remove(0, 1)
            Continue For
        Next
        Dim definitionsFile As String = String.Empty
        Dim targetFolder As String = String.Empty
        For Each arg As String In args
            If Left(arg, 8) = StringTable.GetString(-1707699227) Then
                definitionsFile = arg.Remove(0, 8)
            End If
            If Left(arg, 8) = StringTable.GetString(-1707699434) Then
                targetFolder = arg.Remove(0, 8)
            End If
        Next
        ' Both the definitions file and the target folder are required, otherwise nothing is done.
        If (targetFolder = String.Empty) Or (definitionsFile = String.Empty) Then Exit Sub
        If Right(targetFolder, 1) <> StringTable.GetString(-1707701519) Then
            targetFolder = targetFolder + StringTable.GetString(-1707701519)
        End If
        DebugLog.LogLine(StringTable.GetString(-1707699449))
        DebugLog.LogFormat(StringTable.GetString(-1707699404), definitionsFile, targetFolder, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        Dim lines As New List(Of String)(IO.File.ReadAllLines(definitionsFile))
        ParseDefinitions(lines)
        loaded = True
        ' A single rule that references every signature, registered at slab 0, makes
        ' BuildSignatureTables index all of them, since only signatures used by a rule reach the
        ' tables.
        Dim allRule As New NameSignatureRule()
        allRule.SignatureIndices = New List(Of Integer)()
        For i As Integer = 0 To (signatures.Count - 1)
            allRule.SignatureIndices.Add(i)
        Next
        EntryCodec.SlabStructures.Add(0, New List(Of Fingerprints.Fingerprint))
        EntryCodec.SlabStructures(0).Add(allRule)
        BuildSignatureTables()
        DebugLog.LogLine(StringTable.GetString(-1707699380))
        My.Forms.SplashScreen.Hide()
        If IO.Directory.Exists(targetFolder) = False Then Exit Sub
        ScanDirectory(New System.IO.DirectoryInfo(targetFolder))
        DebugLog.LogLine(StringTable.GetString(-1707699344))
    End Sub

    ''' <summary>
    ''' Walks the tree depth-first, subfolders before the folder's own files. Any exception while
    ''' listing a folder or checking a file is swallowed, so one unreadable item does not stop the
    ''' walk.
    ''' </summary>
    Private Sub ScanDirectory(ByVal folder As System.IO.DirectoryInfo)
        Try
            For Each d As System.IO.DirectoryInfo In folder.GetDirectories()
                ScanDirectory(d)
            Next
        Catch ex As System.Exception

        End Try
        Try
            For Each f As System.IO.FileInfo In folder.GetFiles()
                Try
                    ' Files of 10 bytes or less are skipped.
                    If f.Length > 10 Then CheckFile(f)
                Catch ex As System.Exception

                End Try
            Next
        Catch ex As System.Exception

        End Try
    End Sub

    ''' <summary>
    ''' Gathers the rules for the file's full name and for its extension, reads the start of the
    ''' file, and reports whether any rule matches block 0. Files with no rules are logged and not
    ''' read.
    ''' </summary>
    Private Sub CheckFile(ByVal fi As System.IO.FileInfo)
        Dim byName As List(Of Fingerprints.Fingerprint) = FindByName(fi.Name.ToLower, 0)
        Dim byExtension As List(Of Fingerprints.Fingerprint) = FindByExtension(fi.Extension.ToLower, 0)
        Dim rules As New List(Of Fingerprints.Fingerprint)
        If byName Is Nothing = False Then rules.AddRange(byName)
        If byExtension Is Nothing = False Then rules.AddRange(byExtension)
        If rules.Count = 0 Then
            DebugLog.LogFormat(StringTable.GetString(-1707699356), fi.FullName, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            Exit Sub
        End If
        Dim stream As System.IO.FileStream = fi.OpenRead()
        Dim buffer((1024 * 1024)) As Byte
        Try
            ' Only the bytes the file actually has are read. The rest of the buffer stays zero and
            ' is scanned too.
            stream.Read(buffer, 0, CInt(Math.Min(fi.Length, buffer.Length)))
        Finally
            stream.Close()
        End Try
        Dim scan As New EntryCodec.ScanBuffer
        scan.Matches = FindMatches(buffer)
        Dim matched As Boolean = False
        For Each rule As Fingerprints.Fingerprint In rules
            ' Only hits credited to block offset 0 count here, because each rule is asked about
            ' segment 0.
            matched = (matched Or rule.Match(scan, 0))
        Next
        If matched Then
            DebugLog.LogFormat(StringTable.GetString(-1707700075), fi.FullName, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        Else
            DebugLog.LogFormat(StringTable.GetString(-1707700090), fi.FullName, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Logs the most frequently looked-up unknown extensions with their counts and share of all
    ''' lookups.
    ''' </summary>
    Friend Sub ReportStatistics()
        Dim report As String = StringTable.GetString(-1707700041)
        Dim counts(unknownExtensionCounts.Count - 1) As Long
        unknownExtensionCounts.Values.CopyTo(counts, 0)
        Dim sum As Long = 0
        For j As Integer = 0 To (counts.Length - 1)
            sum = sum + counts(j)
        Next
        ' After an ascending sort, limit becomes the count at which the running total first passes
        ' half of the total. For example, counts 1, 1, 2 and 6 total 10, and the running sum first
        ' exceeds 5 at 6, so only extensions looked up 6 or more times are listed.
        Array.Sort(counts)
        Dim runningSum As Long = 0
        Dim limit As Long = 0
        For j As Integer = 0 To (counts.Length - 1)
            runningSum = runningSum + counts(j)
            If runningSum > (sum / 2.0) Then
                limit = counts(j)
                Exit For
            End If
        Next
        For Each key As String In unknownExtensionCounts.Keys
            If unknownExtensionCounts(key) >= limit Then
                report = report & key & StringTable.GetString(-1707700022) & unknownExtensionCounts(key) & StringTable.GetString(-1707700022) & (100.0 * unknownExtensionCounts(key) / sum).ToString(StringTable.GetString(-1707696378)) & StringTable.GetString(-1707700030)
            End If
        Next
        report = report + StringTable.GetString(-1707699976)
        DebugLog.LogLine(report)
    End Sub

    ''' <summary>
    ''' Runs one command group. The first line holds the command word and an argument, and any
    ''' further lines hold the command's data. The argument is everything after the first separator,
    ''' trimmed, with repeated separators collapsed in the same way as NormalizeHex.
    ''' </summary>
    Private Sub ProcessCommand(ByVal lines As List(Of String))
        Dim parts() As String = Split(lines(0), StringTable.GetString(-1707699112))
        Dim argument As String = lines(0)
        Dim separatorPos As Integer = argument.IndexOf(StringTable.GetString(-1707699112))
        Trace.Assert(separatorPos > 0)
        argument = argument.Remove(0, separatorPos + 1).Trim()
        Dim previousLength As Integer = argument.Length
        Do
            previousLength = argument.Length
            argument = argument.Replace(StringTable.GetString(-1707699630), StringTable.GetString(-1707699112))
        Loop While argument.Length <> previousLength
        Dim command As String = parts(0).ToUpper
        ' Exclusion command: every word after the command word on its single line is added as a
        ' lowercase exclusion.
        If command = StringTable.GetString(-1707700199) Then
            Trace.Assert((lines.Count = 1))
            For i As Integer = 1 To (parts.Length - 1)
                AddExclusion(parts(i).ToLower())
                Continue For
            Next
        ElseIf command = StringTable.GetString(-1707700203) Then
            If lines.Count = 3 Then lines.Add(StringTable.GetString(-1707700469))
            If lines.Count = 4 Then lines.Add(StringTable.GetString(-1707700222))
            Trace.Assert(lines.Count = 5)
            Dim maskText As String = lines(1)
            Dim sigText As String = lines(2)
            Dim offset As Integer = CInt(lines(3))
            Dim maxLen As Integer = CInt(lines(4))
            Dim anyOffset As Boolean = False
            ' A negative offset is turned into AnyOffset with offset 0 to satisfy the
            ' SimpleFileSignature constructor's assert.
            If offset < 0 Then
                anyOffset = True
                offset = 0
            End If
            AddHexSignature(argument, maskText, sigText, anyOffset, offset, maxLen)
        ElseIf command = StringTable.GetString(-1707700168) Then
            If lines.Count = 2 Then lines.Add(StringTable.GetString(-1707700469))
            If lines.Count = 3 Then lines.Add(StringTable.GetString(-1707700222))
            Dim text As String = lines(1)
            Dim offset As Integer = CInt(lines(2))
            Dim maxLen As Integer = CInt(lines(3))
            Dim anyOffset As Boolean = False
            If offset < 0 Then
                anyOffset = True
                offset = 0
            End If
            AddTextSignature(argument, text, anyOffset, offset, maxLen)
        ElseIf command = StringTable.GetString(-1707700170) Then
            ' Text list command: each following line is its own text, registered at fixed block
            ' offset 0 with a 512-byte search length.
            Dim anyOffset As Boolean = False
            Dim offset As Integer = 0
            Dim maxLen As Integer = 512
            For i As Integer = 1 To (lines.Count - 1)
                AddTextSignature(argument, lines(i), anyOffset, offset, maxLen)
                Continue For
            Next
        End If
    End Sub

    ''' <summary>
    ''' Strips blank lines and comment lines, then splits the rest into groups. Each group starts at
    ''' a line whose first word is one of the four command words and runs up to the next such line,
    ''' and ProcessCommand handles one group at a time.
    ''' </summary>
    Private Sub ParseDefinitions(ByVal lines As List(Of String))
        Dim i As Integer = 0
        ' i advances only when the line is kept, so after a RemoveAt the same index is examined
        ' again.
        Do While i < lines.Count
            lines(i) = lines(i).Trim()
            If lines(i) Is Nothing Then
                lines.RemoveAt(i)
            ElseIf lines(i).Length = 0 Then
                lines.RemoveAt(i)
            ElseIf Left(lines(i), 1) = StringTable.GetString(-1707700185) Then
                lines.RemoveAt(i)
            Else
                i = (i + 1)
                Continue Do
            End If
            Continue Do
        Loop
        Dim index As Integer = 0
        Dim group As New List(Of String)
        Do While index < lines.Count
            Trace.Assert(lines(index) Is Nothing = False)
            Trace.Assert(lines(index).Length > 0)
            Trace.Assert(Left(lines(index), 1) <> StringTable.GetString(-1707700185))
            Dim parts() As String = Split(lines(index), StringTable.GetString(-1707699112))
            Dim command As String = parts(0).ToUpper()
            ' A new command word closes the previous group. Lines without a command word join the
            ' current group as data lines.
            If command = StringTable.GetString(-1707700199) OrElse command = StringTable.GetString(-1707700203) OrElse command = StringTable.GetString(-1707700168) OrElse command = StringTable.GetString(-1707700170) Then
                If group.Count > 0 Then ProcessCommand(group)
                group.Clear()
            End If
            group.Add(lines(index))
            index = (index + 1)
            Continue Do
        Loop
        ' The last group has no following command to close it, so it is processed here.
        If group.Count > 0 Then ProcessCommand(group)
    End Sub

#Region "Segment list class"

    ''' <summary>
    ''' Fingerprint that matches a block when any of its listed signatures was found credited to
    ''' that block's offset.
    ''' </summary>
    Friend NotInheritable Class NameSignatureRule
        Inherits Fingerprints.Fingerprint

        Friend RuleName As String = StringTable.GetString(-1707699536)
        Friend SignatureIndices As List(Of Integer)

        ''' <summary>
        ''' segment is compared with the block start offsets FindMatches stored, so a hit must have
        ''' been credited to exactly that offset.
        ''' </summary>
        Friend Overrides Function Match(ByVal buffer As EntryCodec.ScanBuffer, _
                                        ByVal segment As Integer) As Boolean
            For i As Integer = 0 To (Me.SignatureIndices.Count - 1)
                Dim index As Integer = Me.SignatureIndices(i)
                If buffer.Matches(index) Is Nothing = False Then
                    If buffer.Matches(index).Contains(segment) = True Then Return True
                End If
            Next
            Return False
        End Function

        Public Overrides Function ToString() As String
            Return StringTable.GetString(-1707699549) + Me.RuleName
        End Function

        ''' <summary>
        ''' Writes a fixed tag, the Offset, the index count and then each index. RuleName is not
        ''' written.
        ''' </summary>
        Friend Overrides Sub Write(ByVal bw As IO.BinaryWriter)
            bw.Write(&H8E54E7)
            bw.Write(Me.Offset)
            bw.Write(Me.SignatureIndices.Count)
            For i As Integer = 0 To (Me.SignatureIndices.Count - 1)
                bw.Write(Me.SignatureIndices(i))
            Next
        End Sub

        ''' <summary>
        ''' Reading begins with the Int64 Offset, so the tag that Write puts first is not read here.
        ''' A count of zero or less yields an empty index list, and RuleName keeps its default.
        ''' </summary>
        Friend Shared Function Read(ByVal br As IO.BinaryReader) As Fingerprints.Fingerprint
            Dim rule As New NameSignatureRule
            rule.Offset = br.ReadInt64()
            Dim count As Integer = br.ReadInt32()
            If count > 0 Then
                rule.SignatureIndices = New List(Of Integer)(count)
                For i As Integer = 0 To (count - 1)
                    rule.SignatureIndices.Add(br.ReadInt32())
                Next
            Else
                rule.SignatureIndices = New List(Of Integer)()
            End If
            Return rule
        End Function

    End Class

#End Region '#Region "Segment list class"

End Module
