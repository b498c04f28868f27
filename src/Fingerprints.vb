''' <summary>
''' Finds headerless on-disk structures in a scan buffer by comparing bytes at a given position with
''' values stored in each fingerprint, and saves and loads those fingerprints. Each concrete class
''' pairs Match, which tests a buffer position against its own fields, with Write and Read. Write
''' puts an Int32 type code first, and ReadFingerprint reads that code back and calls the matching
''' Read, so each code and field order must agree across Write, Read and the dispatch table.
''' PointerFingerprint.FindPointers builds new fingerprints from the data: it stores a found pointer
''' times 32 as Offset, and its Match divides by 32 again to recognise the block being pointed to.
''' Each Match checks the buffer length before its fixed-offset reads and returns False when the
''' buffer is too short.
''' </summary>
Module Fingerprints
    ''' <summary>
    ''' Reads the Int32 code that each Write emits first and passes the reader, now at the first
    ''' field, to that type's Read; 12344536, 88765 and 293847 are the codes written by
    ''' FileRecordFingerprint, IndxFingerprint and PointerFingerprint. Any other code throws after
    ''' its four bytes have been consumed.
    ''' </summary>
    Friend Function ReadFingerprint(ByVal br As System.IO.BinaryReader) As Fingerprint
        Dim code As Integer = br.ReadInt32
        Select Case code
            Case 293847 : Return PointerFingerprint.Read(br)
            Case 88765 : Return IndxFingerprint.Read(br)
            Case 9327847 : Return StorageSpacesRecovery.FileSignatures.NameSignatureRule.Read(br)
            Case 12344536 : Return FileRecordFingerprint.Read(br)
            Case Else
                Throw New Exception("Couldn't get NOHeaderNOMono from " & code)
        End Select
    End Function

    ''' <summary>
    ''' A data structure for holding or recongizing thing that has no header and magic number.
    ''' In general we don't recogzed it as a file or fragment(only some usual kind of file).
    ''' </summary>
    Friend MustInherit Class Fingerprint
        ''' <summary>
        ''' The location of the thing
        ''' </summary>
        Friend Offset As Long

        ''' <summary>
        ''' Check the thing's signature()
        ''' </summary>
        ''' <param name="buf">buffer to be checked.</param>
        ''' <param name="position">start address of the thing.</param>
        ''' <returns>True if the signature is right and vise versa.</returns>
        Friend MustOverride Function Match(ByVal buf As EntryCodec.ScanBuffer, ByVal position As Integer) As Boolean
        ''' <summary>
        ''' Get the string representing the thing
        ''' </summary>
        ''' <returns>The string of the whole thing</returns>
        Public MustOverride Overrides Function ToString() As String
        ''' <summary>
        ''' Write the type code and the data of the thing
        ''' </summary>
        ''' <param name="bw"></param>
        Friend MustOverride Sub Write(ByVal bw As System.IO.BinaryWriter)

        Friend Shared Function ParseList(ByVal data As Byte(), ByVal position As Integer) As List(Of Fingerprint)
            Return Nothing
        End Function

        ''' <summary>
        ''' Read a fingerprint object from a binary(hash code first) reader
        ''' </summary>
        ''' <param name="br"></param>
        ''' <returns></returns>
        Friend Shared Function ReadUnsupported(ByVal br As System.IO.BinaryReader) As Fingerprint
            Trace.Assert(CBool("It should be derived."))
            Return Nothing
        End Function
    End Class

    ''' <summary>
    ''' An NTFS file record ("FILE")
    ''' </summary>
    Friend NotInheritable Class FileRecordFingerprint
        Inherits Fingerprint

        ''' <summary>
        ''' Match compares this with the unsigned dword at offset 44, so only values from 0 to
        ''' 4294967295 can ever match.
        ''' </summary>
        Friend RecordNumber As Long
        ''' <summary>
        ''' Match compares this with the UInt16 at offset 6 minus one, so values from -1 (a stored
        ''' 0) to 65534 can match.
        ''' </summary>
        Friend LastSectionIndex As Long

        ''' <summary>
        ''' Matches only when all three tests pass: the "FILE" bytes, the dword at offset 44 equal
        ''' to RecordNumber, and the UInt16 at offset 6 minus one equal to LastSectionIndex.
        ''' </summary>
        Friend Overrides Function Match(ByVal buf As EntryCodec.ScanBuffer, ByVal position As Integer) As Boolean
            Dim data As Byte() = buf.Data
            ' The furthest read is the dword at 44..47, so 48 bytes from position must exist;
            ' position 1000 needs a buffer of at least 1048 bytes. This also covers the UInt16 at
            ' offset 6.
            If position + 44 + 4 > data.Length Then Return False
            If data(position + 0) <> AscW("F"c) Then Return False
            If data(position + 1) <> AscW("I"c) Then Return False
            If data(position + 2) <> AscW("L"c) Then Return False
            If data(position + 3) <> AscW("E"c) Then Return False

            Dim value As Long = BitConverter.ToUInt32(data, position + 44)
            If value <> RecordNumber Then Return False

            ' A stored 3 gives index 2; a stored 0 gives -1.
            Dim index As Integer = BitConverter.ToUInt16(data, position + 6) - 1
            If index <> LastSectionIndex Then Return False

            Return True
        End Function

        Public Overrides Function ToString() As String
            Return "FILE record"
        End Function

        ''' <summary>
        ''' The Integer literal is written as four bytes, which ReadFingerprint reads back with
        ''' ReadInt32 before calling Read; the three Int64 fields follow in the order Read expects.
        ''' </summary>
        Friend Overrides Sub Write(ByVal bw As System.IO.BinaryWriter)
            bw.Write(12344536)
            bw.Write(Offset)
            bw.Write(RecordNumber)
            bw.Write(LastSectionIndex)
        End Sub

        ''' <summary>
        ''' Mirrors Write once the type code has been consumed: Offset, RecordNumber,
        ''' LastSectionIndex, eight bytes each.
        ''' </summary>
        Friend Shared Function Read(ByVal br As System.IO.BinaryReader) As Fingerprint
            Dim record As FileRecordFingerprint = New FileRecordFingerprint
            record.Offset = br.ReadInt64()
            record.RecordNumber = br.ReadInt64()
            record.LastSectionIndex = br.ReadInt64()
            Return record
        End Function
    End Class

    ''' <summary>
    ''' An NTFS index block ("INDX")
    ''' </summary>
    Friend NotInheritable Class IndxFingerprint
        Inherits Fingerprint

        ''' <summary>
        ''' Match compares this with the Int64 at offset 16 of the block.
        ''' </summary>
        Friend LogSequenceNumber As Long
        ''' <summary>
        ''' Match compares this with a qword 16 bytes into the first entry, whose place comes from
        ''' the dword at offset 24.
        ''' </summary>
        Friend ParentReference As Long

        Friend Overrides Function Match(ByVal buf As EntryCodec.ScanBuffer, ByVal position As Integer) As Boolean
            Dim data As Byte() = buf.Data
            ' Covers the dword at 28..31, the furthest fixed-offset field; the entry read is
            ' bounds-checked separately once its offset is known.
            If position + 28 + 4 > data.Length Then Return False
            If data(position + 0) <> AscW("I"c) Then Return False
            If data(position + 1) <> AscW("N"c) Then Return False
            If data(position + 2) <> AscW("D"c) Then Return False
            If data(position + 3) <> AscW("X"c) Then Return False

            Dim lsn As Long = BitConverter.ToInt64(data, position + 16)
            ' The dword at 24 is counted from byte 24, so a stored 40 puts the first entry at 64.
            ' Entries that would start past byte 512 reject the block.
            Dim entryOffset As Long = BitConverter.ToUInt32(data, position + 24) + 24L
            If entryOffset > 512 Then Return False

            Dim allocated As Integer = BitConverter.ToInt32(data, position + 28)
            ' The dword at 28 must be at least 200, and this test runs before any entry byte is
            ' read.
            If allocated < 200 Then Return False

            ' Keeps the qword at entryOffset+16 inside the buffer with eight bytes to spare;
            ' position 0 with entryOffset 64 needs a buffer of at least 96 bytes.
            If entryOffset + position + 32L > data.Length Then Return False

            ' Only the low 48 bits (six bytes) of that qword are compared, so ParentReference must
            ' be stored already masked.
            Dim tag As Long = BitConverter.ToInt64(data, CInt(entryOffset + position + 16L)) And &HFFFFFFFFFFFFL
            If tag <> ParentReference Then Return False
            ' The sequence number is read early but compared last; every test must pass for True.
            If lsn <> LogSequenceNumber Then Return False

            Return True
        End Function

        Public Overrides Function ToString() As String
            Return "INDX record"
        End Function

        ''' <summary>
        ''' The type code goes first for ReadFingerprint, then Offset, LogSequenceNumber and
        ''' ParentReference as Int64s. Read uses the same order.
        ''' </summary>
        Friend Overrides Sub Write(ByVal bw As System.IO.BinaryWriter)
            bw.Write(88765)
            bw.Write(Offset)
            bw.Write(LogSequenceNumber)
            bw.Write(ParentReference)
        End Sub

        ''' <summary>
        ''' Reads the same three Int64s in Write's order after ReadFingerprint has consumed the type
        ''' code.
        ''' </summary>
        Friend Shared Function Read(ByVal br As System.IO.BinaryReader) As Fingerprint
            Dim block As IndxFingerprint = New IndxFingerprint
            block.Offset = br.ReadInt64()
            block.LogSequenceNumber = br.ReadInt64()
            block.ParentReference = br.ReadInt64()
            Return block
        End Function
    End Class

    ''' <summary>
    ''' A block that is pointed to by a pointer found in the data
    ''' </summary>
    Friend NotInheritable Class PointerFingerprint
        Inherits Fingerprint

        ''' <summary>
        ''' Filters candidate pointer values. It rejects anything under 16, above 2^48, with its low
        ''' 12 bits all zero, or equal to the all-ones 48-bit value. Values up to 2^40 whose bits 8
        ''' to 31 are all zero must also pass a test on byte 0 and byte 4.
        ''' </summary>
        Private Shared Function IsValidPointer(ByVal value As Long) As Boolean
            If value < 16 Then Return False
            ' A value of exactly 2^48 gets past this test but has its low 12 bits zero, so the
            ' next line rejects it.
            If value > 2 ^ 48 Then Return False
            ' Rejects every multiple of 4096, such as &H5000.
            If (value And &HFFFL) = 0 Then Return False
            If value = &HFFFFFFFFFFFFUL Then Return False

            If value <= &H10000000000UL Then
                ' low is byte 0 and high is byte 4 (bits 32 to 39); &H1F0000002F gives low &H2F
                ' and high &H1F.
                Dim low As Byte = CByte(value And &HFFL)
                Dim high As Byte = CByte((value And &HFF00000000L) \ &H100000000L)
                ' Runs only when bytes 1 to 3 are zero. Both bytes must then be at least 15 and
                ' neither may be a multiple of 16. &H1F0000002F passes; &H0500000023 fails because
                ' high is 5.
                If (value And &HFFFFFF00L) = 0 Then
                    If low < 15 Or high < 15 Then Return False
                    If low Mod 16 = 0 Then Return False
                    If high Mod 16 = 0 Then Return False
                End If
            End If
            Return True
        End Function

        ''' <summary>
        ''' Tests one position for three data layouts that carry a block pointer. It returns a
        ''' one-item list holding a new PointerFingerprint whose Offset is the pointer times 32, or
        ''' Nothing, and never an empty list. The caller must leave eight bytes before position for
        ''' the first layout and eight bytes from position for the marker compare.
        ''' </summary>
        Friend Shared Function FindPointers(ByVal data As Byte(), ByVal position As Integer) As List(Of Fingerprint)
            ' The two byte tests are a quick filter before the qword compare. &H808020000 as a
            ' little-endian qword is bytes 00 00 02 08 08 00 00 00, so both tested bytes agree
            ' with it.
            If data(position) = 0 And data(position + 2) = 2 Then
                Dim marker As Long = BitConverter.ToInt64(data, position)
                If marker = &H808020000L Then
                    ' The pointer is the qword just before the marker, so position must be at
                    ' least 8.
                    Dim pointer As Long = BitConverter.ToInt64(data, position - 8)
                    If IsValidPointer(pointer) Then
                        DebugLog.LogFormat("Pointer found before marker: {0}", pointer, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                        Dim list As New List(Of Fingerprint)
                        list.Add(New PointerFingerprint())
                        ' Offset is in bytes: a pointer of &H1001 gives &H20020, and Match divides
                        ' by 32 to get the pointer back.
                        list(0).Offset = pointer * 32
                        Return list
                    End If
                End If
            End If

            ' With bytes 2 and 3 zero, the dword at position is a size below 65536. Only sizes 40,
            ' 56 and 80 are followed, and the whole entry must end before the buffer does.
            If data(position + 2) = 0 And data(position + 3) = 0 Then
                Dim size As Integer = BitConverter.ToInt32(data, position)
                If size > 256 Then Return Nothing
                ' Each case below reads only within the first 40 bytes of its entry, and that is
                ' at most its size, so this check keeps those reads in range.
                If position + size >= data.Length Then Return Nothing

                Dim flags As Integer = BitConverter.ToInt32(data, position + 4)
                ' Each accepted size has its own flags value and pointer location: 40 needs flags
                ' 16 and uses the qword at +16; 56 needs &H100010 and uses +32; 80 needs &H100010,
                ' uses +16 and adds a count check. A pointer that fails IsValidPointer falls
                ' through to the final Return Nothing.
                Select Case size
                    Case 40
                        If flags <> 16 Then Return Nothing
                        Dim pointer40 As Long = BitConverter.ToInt64(data, position + 16)
                        If IsValidPointer(pointer40) Then
                            DebugLog.LogFormat("Pointer found in 40 byte entry: {0}", pointer40, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                            Dim list40 As New List(Of Fingerprint)
                            list40.Add(New PointerFingerprint())
                            list40(0).Offset = pointer40 * 32
                            Return list40
                        End If
                    Case 56
                        If flags <> &H100010 Then Return Nothing
                        Dim pointer56 As Long = BitConverter.ToInt64(data, position + 32)
                        If IsValidPointer(pointer56) Then
                            DebugLog.LogFormat("Pointer found in 56 byte entry: {0}", pointer56, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                            Dim list56 As New List(Of Fingerprint)
                            list56.Add(New PointerFingerprint())
                            list56(0).Offset = pointer56 * 32
                            Return list56
                        End If
                    Case 80
                        If flags <> &H100010 Then Return Nothing
                        Dim pointer80 As Long = BitConverter.ToInt64(data, position + 16)
                        Dim count As Long = BitConverter.ToInt64(data, position + 24)
                        ' The qword at +24 must be a multiple of 4 from 4 to 200; 12 passes, while
                        ' 2 and 202 fail.
                        If Not (count Mod 4 = 0) Or count < 4 Or count > 200 Then Return Nothing
                        If IsValidPointer(pointer80) Then
                            DebugLog.LogFormat("Pointer found in 80 byte entry: {0}", pointer80, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                            Dim list80 As New List(Of Fingerprint)
                            list80.Add(New PointerFingerprint())
                            list80(0).Offset = pointer80 * 32
                            Return list80
                        End If
                End Select
            End If
            Return Nothing
        End Function

        ''' <summary>
        ''' Checks that a candidate block starts with the pointer this fingerprint came from and
        ''' fits the rest of the expected layout. That means a positive length below 2^56, a zero
        ''' qword, a count from 1 to &amp;HA00000000, and a final qword equal to 1.
        ''' </summary>
        Friend Overrides Function Match(ByVal buf As EntryCodec.ScanBuffer, ByVal position As Integer) As Boolean
            Dim data As Byte() = buf.Data
            ' Reads end at byte 39, but 49 bytes from position are required; position 0 needs a
            ' buffer longer than 48 bytes.
            If position + 48 >= data.Length Then Return False

            Dim start As Long = BitConverter.ToInt64(data, position + 0)
            ' Integer division undoes the times-32 step in FindPointers; an Offset of &H20020
            ' expects &H1001 here.
            If start <> Offset \ 32 Then Return False

            Dim length As Long = BitConverter.ToInt64(data, position + 8)
            If length <= 0 Then Return False
            ' Byte 15 is the top byte of the length qword, so lengths of 2^56 or more are rejected
            ' even when positive.
            If data(position + 15) <> 0 Then Return False

            Dim reserved As Long = BitConverter.ToInt64(data, position + 16)
            If reserved <> 0 Then Return False

            Dim count As Long = BitConverter.ToInt64(data, position + 24)
            If count > &HA00000000UL Then Return False
            If count <= 0 Then Return False

            Dim flag As Long = BitConverter.ToInt64(data, position + 32)
            If flag <> 1 Then Return False

            Return True
        End Function

        Public Overrides Function ToString() As String
            Return "Pointer"
        End Function

        ''' <summary>
        ''' Write stores only Offset after the type code, so Offset is all this reads; Match gets
        ''' the pointer back from it by dividing by 32.
        ''' </summary>
        Friend Shared Function Read(ByVal br As System.IO.BinaryReader) As Fingerprint
            Dim target As PointerFingerprint = New PointerFingerprint
            target.Offset = br.ReadInt64()
            Return target
        End Function

        Friend Overrides Sub Write(ByVal bw As System.IO.BinaryWriter)
            ' The same code ReadFingerprint dispatches to PointerFingerprint.Read.
            bw.Write(293847)
            bw.Write(Offset)
        End Sub
    End Class
End Module
