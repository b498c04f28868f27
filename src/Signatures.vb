''' <summary>
''' Identifies blocks in a byte buffer and saves and loads what it found. The block kinds are tagged
''' blocks with variable-length size fields, "LIST" chunks, pairs of numbered chunks, "8BIM" blocks,
''' "PK" bytes and zero dwords. The shared parsers test one position; ParseBlocks, ParseList,
''' ParseChunks and ParsePhotoshop return Signatures with Offset set to a buffer position and
''' totalLength to the bytes covered. Each Match override only tests the leading bytes. Each Write
''' puts an Int32 type code before Offset and totalLength, and ReadSignature reads the code and
''' calls the matching Read, which uses ReadOffsetLength in the same order. Some parsers treat the
''' buffer as 262144-byte sectors counted from its start and refuse or clamp a structure that
''' crosses a boundary.
''' </summary>
Module Signatures

    ''' <summary>
    ''' Reads the Int32 code that a subclass's Write emits and calls that subclass's Read: 92834
    ''' PhotoshopSignature, 89675 ZipSignature, 73 RiffListSignature, 83 AviChunkSignature, 98
    ''' ZeroBlockSignature, 124 TaggedBlockSignature. Any other code throws after its four bytes
    ''' have been consumed.
    ''' </summary>
    Friend Function ReadSignature(ByVal br As System.IO.BinaryReader) As Signature
        Dim code As Integer = br.ReadInt32()

        Select Case code
            Case 92834
                Return PhotoshopSignature.Read(br)
            Case 89675
                Return ZipSignature.Read(br)
            Case 73
                Return RiffListSignature.Read(br)
            Case 83
                Return AviChunkSignature.Read(br)
            Case 98
                Return ZeroBlockSignature.Read(br)
            Case 124
                Return TaggedBlockSignature.Read(br)
            Case Else
                Throw New Exception("Unknown hash code in HeaderMonoFactory.Read")
        End Select
    End Function

    ''' <summary>
    ''' The upper bound of 65536 gives 65537 entries, so any UInt16 is a valid index; every entry
    ''' stays False until InitValidTags runs.
    ''' </summary>
    Friend ValidTags(65536) As Boolean

    ''' <summary>
    ''' Ten of the indices set here are the low 16 bits of the ten tags TaggedBlockSignature
    ''' accepts, for example &amp;H5318 from &amp;H67805318.
    ''' </summary>
    Friend Sub InitValidTags()
        ValidTags(&H5318) = True
        ValidTags(&H4915) = True
        ValidTags(&H4D11) = True
        ValidTags(&H431F) = True
        ValidTags(&H5416) = True
        ValidTags(&H531C) = True
        ValidTags(&H4119) = True
        ValidTags(&H4310) = True
        ValidTags(&H5412) = True
        ValidTags(&H531B) = True
        ValidTags(&H4238) = True
        ValidTags(&H494C) = True

        ValidTags(&H4B50) = True
    End Sub

    ''' <summary>
    ''' A data structure to hold the "next header and magic number generator".
    ''' </summary>
    ''' <remarks>
    ''' This class only derive in this file.
    ''' </remarks>
    Friend MustInherit Class Signature
        ''' <summary>
        ''' This generator's location
        ''' </summary>
        Friend Offset As Long
        ''' <summary>
        ''' Length of whole thing
        ''' </summary>
        Friend totalLength As Long

        ''' <summary>
        ''' Check the generator magic number position
        ''' </summary>
        ''' <param name="buf"></param>
        ''' <param name="position"></param>
        ''' <returns></returns>
        Friend MustOverride Function Match(ByVal buf() As Byte, ByVal position As Integer) As Boolean
        ''' <summary>
        ''' Print this generator in string
        ''' </summary>
        ''' <returns></returns>
        Public MustOverride Overrides Function ToString() As String

        ''' <summary>
        ''' Write the generator
        ''' </summary>
        ''' <param name="bw"></param>
        Friend MustOverride Sub Write(ByVal bw As System.IO.BinaryWriter)

        Friend Shared Function ParseUnknown(ByVal buf As Byte(), ByVal position As Integer) As List(Of Signature)
            Return Nothing
        End Function

        ''' <summary>
        ''' The hash is built from ToString, so every instance of one subclass hashes the same
        ''' whatever its Offset and totalLength.
        ''' </summary>
        Public Overrides Function GetHashCode() As Integer
            Return ToString().GetHashCode()
        End Function

        ''' <summary>
        ''' Writes Offset, then totalLength, eight bytes each; ReadOffsetLength reads them in that
        ''' order, so both must change together.
        ''' </summary>
        Protected Sub WriteOffsetLength(ByVal bw As System.IO.BinaryWriter)
            bw.Write(Offset)
            bw.Write(totalLength)
        End Sub

        Protected Sub ReadOffsetLength(ByVal br As System.IO.BinaryReader)
            Offset = br.ReadInt64()
            totalLength = br.ReadInt64()
        End Sub

        Friend Shared Function ReadUnknown(ByVal br As System.IO.BinaryReader) As Signature
            Trace.Assert(CBool("It should be derived."))
            Return Nothing
        End Function
    End Class

    ''' <summary>
    ''' For a block that starts with a zero dword.
    ''' </summary>
    Friend NotInheritable Class ZeroBlockSignature
        Inherits Signature

        Friend Shared Function ParseZeroBlock(ByVal buf() As Byte, ByVal position As Integer) As List(Of Signature)
            Trace.Assert(False)

            ' The dword four bytes before position is read below, so positions under 4 are
            ' refused.
            If position < 4 Then
                Return Nothing
            End If
            If position + 4 > buf.Length Then
                Return Nothing
            End If

            Dim bitfield As UInt32 = BitConverter.ToUInt32(buf, position)

            ' Only a zero dword continues; any other value returns Nothing.
            Select Case bitfield
                Case 0
                Case Else
                    Return Nothing
            End Select

            Dim padding As UInt32 = ByteSwap.SwapUInt32(BitConverter.ToUInt32(buf, position - 4))

            Dim header As ZeroBlockSignature = New ZeroBlockSignature
            Dim list As New List(Of Signature)
            list.Add(header)
            Return list
        End Function

        ''' <summary>
        ''' True only for a zero dword at position; nothing around it is examined.
        ''' </summary>
        Friend Overrides Function Match(ByVal buf() As Byte, ByVal position As Integer) As Boolean
            If position + 4 > buf.Length Then Return False

            Dim value As UInt32 = BitConverter.ToUInt32(buf, position)
            Select Case value
                Case 0UI
                    Return True
            End Select
            Return False
        End Function

        Public Overrides Function ToString() As String
            Return "Bink"
        End Function

        Friend Overrides Sub Write(ByVal bw As System.IO.BinaryWriter)
            bw.Write(98)
            WriteOffsetLength(bw)
        End Sub

        Friend Shared Function Read(ByVal br As System.IO.BinaryReader) As Signature
            Dim header As ZeroBlockSignature = New ZeroBlockSignature
            header.ReadOffsetLength(br)
            Return header
        End Function
    End Class

    ''' <summary>
    ''' For tagged blocks with a variable length size field.
    ''' </summary>
    Friend NotInheritable Class TaggedBlockSignature
        Inherits Signature

        ''' <summary>
        ''' Counts the zero bits above the highest set bit, from 0 to 7; &amp;H1A (00011010) gives
        ''' 3. A zero byte has no set bit and gives -1.
        ''' </summary>
        Private Shared Function CountLeadingZeros(ByVal b As Byte) As Integer
            For bit As Integer = 7 To 0 Step -1
                If (b And CLng(2 ^ bit)) <> 0 Then
                    Return 7 - bit
                End If
            Next
            Return -1
        End Function

        ''' <summary>
        ''' Decodes a big-endian variable-length integer whose byte count is one more than the
        ''' leading-zero count of its first byte. The marker bit, bit 8 minus the length, is cleared
        ''' and the remaining bytes are appended. For bytes &amp;H42 &amp;H10 the length is 2, the
        ''' marker &amp;H40 and the first value 2, so the result is 2*256+16 = 528. A zero first
        ''' byte gives length 0 and returns 0.
        ''' </summary>
        Private Shared Function ReadVarInt(ByVal buf() As Byte, ByVal position As Integer) As Long
            Dim length As Integer = CountLeadingZeros(buf(position)) + 1
            If length = 0 Then Return 0

            Dim first As Byte = CByte(buf(position) Xor CLng(2 ^ (7 - length + 1)))
            Dim value As Long = first
            For i As Integer = 1 To length - 1
                value = value * 256 + buf(position + i)
            Next
            Return value
        End Function

        ''' <summary>
        ''' Accepts a block only for one of ten tags and a total size over 1000 and up to 64 MiB. It
        ''' returns the block with Offset = position and totalLength = tag plus size field plus
        ''' payload. For the &amp;H67805318 tag it also scans the first child when that child's tag
        ''' is &amp;H749B4D11, adding one extra entry for each &amp;H53 &amp;HAC pair found.
        ''' </summary>
        Friend Shared Function ParseBlocks(ByVal buf() As Byte, ByVal position As Integer) As List(Of Signature)
            ' Out-of-range reads, overflow and bad copy ranges anywhere below, child scan
            ' included, make the whole call return Nothing and drop any entries already collected.
            Try
                If position + 16 > buf.Length Then Return Nothing

                ' The tag is read little-endian, so each name lists the four bytes in buffer
                ' order: bytes 18 53 80 67 read as &H67805318 and give "18538067".
                Dim tag As Long = BitConverter.ToUInt32(buf, position)
                Dim name As String = Nothing
                Select Case tag
                    Case &H67805318
                        name = "18538067"
                    Case &H66A94915
                        name = "1549A966"
                    Case &H749B4D11
                        name = "114D9B74"
                    Case &H75B6431F
                        name = "1F43B675"
                    Case &H6BAE5416
                        name = "1654AE6B"
                    Case &H6BBB531C
                        name = "1C53BB6B"
                    Case &H69A44119
                        name = "1941A469"
                    Case &H70A74310
                        name = "1043A770"
                    Case &H67C35412
                        name = "1254C367"
                    Case &H6786531B
                        name = "1B538667"
                End Select
                If name Is Nothing Then Return Nothing

                ' The size field starts right after the tag. A zero result, from a zero first byte
                ' or a zero value, rejects the block.
                Dim size As Long = ReadVarInt(buf, position + 4)
                If size = 0 Then Return Nothing

                ' This is the same length ReadVarInt used, needed here to find where the payload
                ' starts.
                Dim sizeLength As Long = CountLeadingZeros(buf(position + 4)) + 1
                If sizeLength = 0 Then Return Nothing

                ' Size bytes &H42 &H10 give size 528 and sizeLength 2, so total is 4+2+528 = 534,
                ' which the next line rejects; a block must exceed 1000 bytes and stay within
                ' &H4000000 (67108864).
                Dim total As Long = 4 + sizeLength + size
                If total <= 1000 Then Return Nothing
                If total > &H4000000 Then Return Nothing

                Dim header As TaggedBlockSignature = New TaggedBlockSignature
                header.totalLength = total
                header.Offset = position
                Dim list As New List(Of Signature)
                list.Add(header)

                If name = "18538067" Then
                    ' The first child starts after the parent's tag and size field.
                    Dim childPos As Long = position + sizeLength + 4
                    If childPos + 12 < buf.Length Then
                        tag = BitConverter.ToUInt32(buf, CInt(childPos))
                        If tag = &H749B4D11 Then
                            size = ReadVarInt(buf, CInt(childPos + 4))
                            ' The child's size is cut so that it ends at the next 262144-byte
                            ' boundary, measured from childPos in buffer terms; childPos 262000
                            ' leaves at most 144 bytes.
                            Dim sectorSize As Long = 262144L
                            Dim inSector As Long = childPos Mod sectorSize
                            size = Math.Min(size, sectorSize - inSector)
                            sizeLength = CountLeadingZeros(buf(CInt(childPos + 4))) + 1
                            If sizeLength > 0 Then
                                Dim body As Byte() = New Byte(CInt(size - 1)) {}
                                ' A copy range running past the end of buf raises
                                ' ArgumentException, which the Catch below turns into Nothing.
                                Array.Copy(buf, childPos + 4 + sizeLength, body, 0L, size)
                                For i As Integer = 0 To CInt(size - 2)
                                    ' Each &H53 &HAC pair is followed by a variable-length count
                                    ' of value bytes, then that many bytes read big-endian. For 53
                                    ' AC 82 01 F4, sizeLength is 1, valueLength is 2 (&H82 with
                                    ' its marker bit cleared) and value is &H01F4 = 500.
                                    If body(i + 0) = &H53 AndAlso body(i + 1) = &HAC Then
                                        sizeLength = CountLeadingZeros(body(i + 2)) + 1
                                        If sizeLength <> 0 AndAlso i + sizeLength <= body.Length Then
                                            Dim valueLength As Long = ReadVarInt(body, i + 2)
                                            Dim value As Long = 0
                                            For j As Integer = 0 To CInt(valueLength - 1)
                                                value = 256 * value + body(CInt(i + j + sizeLength + 2))
                                            Next
                                            DebugLog.LogFormat("Seek entry {0}: {1} ({2})", valueLength, value + childPos, value, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                                            ' Each added entry gets Offset = the child's position
                                            ' and totalLength = the decoded value itself, not a
                                            ' byte count of the child; the log shows
                                            ' value+childPos.
                                            header = New TaggedBlockSignature
                                            header.Offset = childPos
                                            header.totalLength = value
                                            list.Add(header)
                                        End If
                                    End If
                                Next
                            End If
                        End If
                    End If
                End If
                Return list
            Catch ex As IndexOutOfRangeException
                Return Nothing
            Catch ex As ArithmeticException
                Return Nothing
            Catch ex As ArgumentException
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Tests only the four tag bytes against the same ten tags ParseBlocks names; no size is
        ''' checked.
        ''' </summary>
        Friend Overrides Function Match(ByVal buf() As Byte, ByVal position As Integer) As Boolean
            If position + 4 > buf.Length Then
                Return False
            End If

            Dim tag As Long = BitConverter.ToUInt32(buf, position)
            Dim found As Boolean = False

            Select Case tag
                Case &H67805318, &H66A94915, &H749B4D11, &H75B6431F, &H6BAE5416, &H6BBB531C, &H69A44119, &H70A74310, &H67C35412, &H6786531B
                    found = True
            End Select
            Return found
        End Function

        Public Overrides Function ToString() As String
            Return "hachi function"
        End Function

        Friend Overrides Sub Write(ByVal bw As System.IO.BinaryWriter)
            bw.Write(124)
            WriteOffsetLength(bw)
        End Sub

        Friend Shared Function Read(ByVal br As System.IO.BinaryReader) As Signature
            Dim header As TaggedBlockSignature = New TaggedBlockSignature
            header.ReadOffsetLength(br)
            Return header
        End Function
    End Class

    ''' <summary>
    ''' For highly up general format:32 bits-size and its'Format
    ''' </summary>
    Friend NotInheritable Class RiffListSignature
        Inherits Signature

        ''' <summary>
        ''' Accepts "LIST" with a size of at least 10 and one of nine form types at +8. totalLength
        ''' is the size rounded up to even plus the 8-byte header, so a size of 31 becomes 32 and
        ''' then 40.
        ''' </summary>
        Friend Shared Function ParseList(ByVal buf() As Byte, ByVal position As Integer) As List(Of Signature)
            ' The 12 bytes cover the tag, the size dword and the form-type dword.
            If position + 12 > buf.Length Then Return Nothing

            If buf(position + 0) <> AscW("L"c) Then Return Nothing
            If buf(position + 1) <> AscW("I"c) Then Return Nothing
            If buf(position + 2) <> AscW("S"c) Then Return Nothing
            If buf(position + 3) <> AscW("T"c) Then Return Nothing

            Dim length As Long = BitConverter.ToUInt32(buf, position + 4)
            If length < 10 Then Return Nothing
            If length Mod 2 <> 0 Then length += 1
            length += 8

            Dim formtype As UInt32 = BitConverter.ToUInt32(buf, position + 8)
            Select Case formtype
                Case &H6C726468UI, &H69766F6DUI, &H4F464E49UI, &H6D617266UI, &H6C727473UI, &H7464636EUI, &H72706D63UI, &H676F6C61UI, &H6C6D646FUI
                Case Else
                    Return Nothing
            End Select

            Dim header As RiffListSignature = New RiffListSignature
            header.Offset = position
            header.totalLength = length
            Dim list As New List(Of Signature)
            list.Add(header)
            Return list
        End Function

        ''' <summary>
        ''' Accepts "LIST" or "JUNK" from the four tag bytes alone; ParseList recognises only
        ''' "LIST".
        ''' </summary>
        Friend Overrides Function Match(ByVal buf() As Byte, ByVal position As Integer) As Boolean
            If position + 4 > buf.Length Then Return False
            If buf(position + 0) = AscW("L"c) AndAlso buf(position + 1) = AscW("I"c) AndAlso buf(position + 2) = AscW("S"c) AndAlso buf(position + 3) = AscW("T"c) Then Return True
            If buf(position + 0) = AscW("J"c) AndAlso buf(position + 1) = AscW("U"c) AndAlso buf(position + 2) = AscW("N"c) AndAlso buf(position + 3) = AscW("K"c) Then Return True
            Return False
        End Function

        Public Overrides Function ToString() As String
            Return "List"
        End Function

        Friend Overrides Sub Write(ByVal bw As System.IO.BinaryWriter)
            bw.Write(73)
            WriteOffsetLength(bw)
        End Sub

        Friend Shared Function Read(ByVal br As System.IO.BinaryReader) As Signature
            Dim header As RiffListSignature = New RiffListSignature
            header.ReadOffsetLength(br)
            Return header
        End Function
    End Class

    ''' <summary>
    ''' For highly up general format:32 bits and its' Format.
    ''' </summary>
    Friend NotInheritable Class AviChunkSignature
        Inherits Signature

        Public Overrides Function ToString() As String
            Return "SAMP File"
        End Function

        ''' <summary>
        ''' Needs two adjacent chunks whose IDs are "0", a digit, and two bytes that read big-endian
        ''' as 30562, 25699 or 25698 (bytes &amp;H64 &amp;H63 give 25699). The second chunk must
        ''' start in the same 262144-byte sector as the first, and its padded length may be at most
        ''' 1 MiB. The second chunk, not the first, supplies the result's Offset and totalLength.
        ''' </summary>
        Friend Shared Function ParseChunks(ByVal buf() As Byte, ByVal position As Integer) As List(Of Signature)
            Dim chunkType As Integer

            If position + 8 > buf.Length Then Return Nothing

            If buf(position + 0) <> AscW("0"c) Then Return Nothing
            If buf(position + 1) < AscW("0"c) Then Return Nothing
            If buf(position + 1) > AscW("9"c) Then Return Nothing

            ' Bytes 2 and 3 are combined high byte first, unlike the little-endian length read
            ' next.
            chunkType = CInt(256L * buf(position + 2) + buf(position + 3))
            If chunkType <> 30562 And chunkType <> 25699 And chunkType <> 25698 Then Return Nothing

            Dim length As Long = BitConverter.ToUInt32(buf, position + 4)
            ' i think all files are aligning with 2bytes.
            If length Mod 2 <> 0 Then length += 1
            ' The length is the size field rounded up to even plus the 8-byte chunk header. A size
            ' of 4095 gives 4104, so a chunk at 100 is followed by one at 4204.
            length += 8
            If length < 12 Then Return Nothing

            Dim secondoffset As Long = length + position

            ' It should not cross to the next sector.
            If secondoffset + 8 > buf.Length Then Return Nothing

            ' Sectors are counted from the buffer start: positions 100 and 4204 both fall in
            ' sector 0, while 262100 and 262300 do not share one.
            Dim firstSector As Integer = CInt(position \ 262144L)
            Dim secondSector As Integer = CInt(secondoffset \ 262144L)
            If firstSector <> secondSector Then Return Nothing

            ' From here position refers to the second chunk, which the result describes.
            position = CInt(secondoffset)

            Dim s As String = ChrW(buf(position + 0)) & ChrW(buf(position + 1)) & ChrW(buf(position + 2)) & ChrW(buf(position + 3))
            length = BitConverter.ToUInt32(buf, position + 4) + 8L

            If buf(position + 0) <> AscW("0"c) Then Return Nothing
            If buf(position + 1) < AscW("0"c) Then Return Nothing
            If buf(position + 1) > AscW("9"c) Then Return Nothing

            chunkType = CInt(256L * buf(position + 2) + buf(position + 3))
            If chunkType <> 30562 And chunkType <> 25699 And chunkType <> 25698 Then Return Nothing

            ' i think all files are aligning with 2bytes.
            length = BitConverter.ToUInt32(buf, position + 4)
            If length Mod 2 <> 0 Then length += 1
            length += 8
            If length < 12 Then Return Nothing

            ' The 1048576-byte cap applies only to the second chunk's length.
            If length > 1024 * 1024 Then Return Nothing

            Dim header As AviChunkSignature = New AviChunkSignature
            header.totalLength = length
            header.Offset = position
            Dim list As New List(Of Signature)
            list.Add(header)
            Return list
        End Function

        ''' <summary>
        ''' Tests only the four ID bytes of one chunk, without the length and second-chunk checks of
        ''' ParseChunks.
        ''' </summary>
        Friend Overrides Function Match(ByVal buf() As Byte, ByVal position As Integer) As Boolean
            If position + 4 > buf.Length Then Return False

            If buf(position + 0) <> AscW("0"c) Then Return False
            If buf(position + 1) < AscW("0"c) Then Return False
            If buf(position + 1) > AscW("9"c) Then Return False

            Dim chunkType As Integer = 256 * buf(position + 2) + buf(position + 3)
            Select Case chunkType
                Case 30562, 25699, 25698
                    Return True
            End Select
            Return False
        End Function

        Friend Overrides Sub Write(ByVal bw As System.IO.BinaryWriter)
            bw.Write(83)
            WriteOffsetLength(bw)
        End Sub

        Friend Shared Function Read(ByVal br As System.IO.BinaryReader) As Signature
            Dim header As AviChunkSignature = New AviChunkSignature
            header.ReadOffsetLength(br)
            Return header
        End Function
    End Class

    ''' <summary>
    ''' For very highly general file structure:file length
    ''' </summary>
    Friend NotInheritable Class PhotoshopSignature
        Inherits Signature

        ''' <summary>
        ''' Accepts an "8BIM" block whose big-endian UInt16 at +4 is from 1000 to 10000. totalLength
        ''' covers the 6 fixed bytes, the padded name, the 4-byte size and the size's value.
        ''' </summary>
        Friend Shared Function ParsePhotoshop(ByVal buf() As Byte, ByVal position As Integer) As List(Of Signature)
            If position + 16 > buf.Length Then Return Nothing
            If buf(position + 0) <> AscW("8"c) Then Return Nothing
            If buf(position + 1) <> AscW("B"c) Then Return Nothing
            If buf(position + 2) <> AscW("I"c) Then Return Nothing
            If buf(position + 3) <> AscW("M"c) Then Return Nothing

            Dim length As UInt16 = ByteSwap.SwapUInt16(BitConverter.ToUInt16(buf, position + 4))
            If length < 1000 Then Return Nothing
            If length > 10000 Then Return Nothing

            ' The name field is its length byte plus that many bytes, rounded up to even; a name
            ' length of 4 gives 5 and then 6.
            Dim namepad As Integer = buf(position + 6) + 1
            If namepad Mod 2 <> 0 Then namepad += 1
            ' A long name can push the size dword past the 16 bytes checked above, so its bounds
            ' are checked here.
            If position + 6 + namepad + 4 > buf.Length Then Return Nothing

            Dim header As PhotoshopSignature = New PhotoshopSignature
            ' With namepad 6 and a big-endian size of 100, totalLength is 100+6+6+4 = 116.
            header.totalLength = CLng(ByteSwap.SwapUInt32(BitConverter.ToUInt32(buf, position + 6 + namepad))) + 6 + namepad + 4
            header.Offset = position
            Dim list As New List(Of Signature)
            list.Add(header)
            Return list
        End Function

        ''' <summary>
        ''' Checks only the four signature bytes, not the UInt16 range that ParsePhotoshop requires.
        ''' </summary>
        Friend Overrides Function Match(ByVal buf() As Byte, ByVal position As Integer) As Boolean
            If position + 4 > buf.Length Then Return False
            If buf(position + 0) <> AscW("8"c) Then Return False
            If buf(position + 1) <> AscW("B"c) Then Return False
            If buf(position + 2) <> AscW("I"c) Then Return False
            If buf(position + 3) <> AscW("M"c) Then Return False
            Return True
        End Function

        Public Overrides Function ToString() As String
            Return "HBDM files"
        End Function

        Friend Overrides Sub Write(ByVal bw As System.IO.BinaryWriter)
            bw.Write(92834)
            WriteOffsetLength(bw)
        End Sub

        Friend Shared Function Read(ByVal br As System.IO.BinaryReader) As Signature
            Dim header As PhotoshopSignature = New PhotoshopSignature
            header.ReadOffsetLength(br)
            Return header
        End Function
    End Class

    ''' <summary>
    ''' For very highly general format: "PK"
    ''' </summary>
    Friend NotInheritable Class ZipSignature
        Inherits Signature

        Friend Shared Function ParseZipArchive(ByVal buf() As Byte, ByVal position As Integer) As List(Of Signature)
            Return Nothing
        End Function

        ''' <summary>
        ''' Only two bytes, "P" then "K", are tested, fewer than the four-byte tag tests of the
        ''' other Match overrides.
        ''' </summary>
        Friend Overrides Function Match(ByVal buf() As Byte, ByVal position As Integer) As Boolean
            If position + 2 > buf.Length Then Return False
            If buf(position + 0) <> AscW("P"c) Then Return False
            If buf(position + 1) <> AscW("K"c) Then Return False
            Return True
        End Function

        Public Overrides Function ToString() As String
            Return "PKzip"
        End Function

        Friend Overrides Sub Write(ByVal bw As System.IO.BinaryWriter)
            bw.Write(89675)
            WriteOffsetLength(bw)
        End Sub

        Friend Shared Function Read(ByVal br As System.IO.BinaryReader) As Signature
            Dim header As ZipSignature = New ZipSignature
            header.ReadOffsetLength(br)
            Return header
        End Function
    End Class
End Module
