' Builds a dynamic disk image on top of DiskHandle. The constructor sizes the block table
' m_mapBat, reserves room for the footer copy, header and table, and packs the disk geometry into
' the footer. WriteBlock allocates 2 MiB blocks on first use and copies sector data into them.
' Prepare writes the footer copy, header and table at the start, appends the footer at the end and
' closes the file, so it must be the last call.
Imports System.Runtime.InteropServices

Friend NotInheritable Class DiskImageWriter
    Inherits DiskHandle

#Region " Members "

    ' The BAT, a list of offsets.
    Private m_mapBat() As UInt32 = New UInt32() {}

    Private m_dynamicHeader As VolumeHeader = New VolumeHeader()
    Private m_footer As BootSector = New BootSector()

    Private m_virtualBlockSize As Int64

    ''' <summary>
    ''' A 512-byte sector bitmap with every bit set, written in front of each new block so all of
    ''' its sectors count as present; WriteBlock adds its length in sectors (1) to each data offset.
    ''' </summary>
    Private m_blockBitmap As Byte() = New Byte(511) {}
    Private m_vhdPage As Byte() = New Byte(2097151) {}


#End Region

#Region " Methods "

#Region " Public methods "

    Friend Sub New(ByVal fileName As String, ByVal diskSizeIn512ByteSectors As Int64)

        MyBase.New(fileName, diskSizeIn512ByteSectors)

        Trace.Assert(Me.m_blockBitmap.Length Mod 512 = 0)

        ' Both size fields hold bytes: 10,000 sectors give 5,120,000.
        Me.m_footer._startOffset = ByteSwap.SwapUInt64(CULng(diskSizeIn512ByteSectors * 512))
        Me.m_footer._endOffset = Me.m_footer._startOffset

        ' Blocks are 4096 sectors (2 MiB), matching _dataSize in VolumeHeader; the count rounds
        ' up, so 10,000 sectors need 3 blocks.
        Dim sectorsPerBlock As Int64 = 4096
        Dim blockCount As Int64 = diskSizeIn512ByteSectors \ sectorsPerBlock
        If diskSizeIn512ByteSectors Mod sectorsPerBlock <> 0 Then
            blockCount = blockCount + 1
        End If

        Me.m_dynamicHeader._fatSectors = ByteSwap.SwapUInt32(CUInt(blockCount))

        ' UInt32.MaxValue marks a block that WriteBlock has not allocated yet.
        ReDim Me.m_mapBat(CInt(blockCount - 1))
        For i As Integer = LBound(Me.m_mapBat) To UBound(Me.m_mapBat)
            Me.m_mapBat(i) = UInt32.MaxValue
        Next

        For i As Integer = LBound(Me.m_blockBitmap) To UBound(Me.m_blockBitmap)
            Me.m_blockBitmap(i) = 255
        Next

        ' The table uses 4 bytes per entry, padded to a whole sector. For example, 3 blocks use 12
        ' bytes, padded to 512, so new blocks start at 1536 + 512 = 2048, after the footer copy,
        ' header and table.
        Dim batBytes As Integer = CInt(blockCount * 4)
        If batBytes Mod 512 <> 0 Then
            batBytes = batBytes + (512 - batBytes Mod 512)
        End If

        Me.SeekAndSync(1536 + batBytes)

        ' Disk geometry.
        Dim totalSectors As Int64 = diskSizeIn512ByteSectors
        ' The sector count is capped at 65535 × 16 × 255 = 267,382,800 before the geometry is
        ' derived.
        If totalSectors > 267382800 Then
            totalSectors = 267382800
        End If

        Dim sectorsPerTrack, heads, cylinderTimesHeads As Int64

        ' From 65535 × 16 × 63 sectors up, 255 sectors per track and 16 heads are fixed. Below
        ' that, 17, then 31, then 63 sectors per track are tried while cylinder-heads reach 1024 ×
        ' heads. For 10,000 sectors this gives 588 cylinder-heads, heads of 1 raised to 4, and
        ' since 588 < 4096, 17 stays and cylinders = 147.
        If totalSectors >= 66059280 Then
            sectorsPerTrack = 255
            heads = 16
            cylinderTimesHeads = totalSectors \ sectorsPerTrack
        Else
            sectorsPerTrack = 17
            cylinderTimesHeads = totalSectors \ sectorsPerTrack
            heads = (cylinderTimesHeads + 1023) \ 1024
            If heads < 4 Then
                heads = 4
            End If
            If cylinderTimesHeads >= heads * 1024 Or heads > 16 Then
                sectorsPerTrack = 31
                heads = 16
                cylinderTimesHeads = totalSectors \ sectorsPerTrack
            End If
            If cylinderTimesHeads >= heads * 1024 Then
                sectorsPerTrack = 63
                heads = 16
                cylinderTimesHeads = totalSectors \ sectorsPerTrack
            End If
        End If

        Dim cylinders As Int64 = cylinderTimesHeads \ heads
        ' Cylinders take the upper 16 bits, heads the next byte and sectors per track the lowest
        ' byte: 147 × 65536 + 4 × 256 + 17.
        Dim geometry As UInt32 = CUInt(cylinders * 65536.0 + heads * 256 + sectorsPerTrack)
        Me.m_footer._packedGeometry = ByteSwap.SwapUInt32(geometry)

    End Sub

    Friend Overrides Sub WriteBlock(ByVal offset As Int64, ByVal buffer() As Byte)

        ' offset is a sector number. An all-zero buffer writes and allocates nothing. A partly
        ' zero buffer is written in full, split wherever it crosses a 4096-sector block boundary.
        If BufferUtil.IsAllZeros(buffer) Then
            Return
        End If

        Dim remaining As Integer = buffer.Length
        Dim bufferOffset As Integer = 0
        Dim sector As Int64 = offset
        Dim sectorsPerBlock As Int64 = 4096

        While remaining > 0

            Dim blockIndex As Int64 = sector \ sectorsPerBlock
            Dim sectorInBlock As Int64 = sector Mod sectorsPerBlock

            ' A new block goes at the current position, which must be sector-aligned because its
            ' sector number is stored in the table. The bitmap is written there, and SeekAndSync
            ' is given the end of the 2 MiB data area.
            If Me.m_mapBat(CInt(blockIndex)) = UInt32.MaxValue Then
                Trace.Assert(Me.GetPosition() Mod 512 = 0)
                Me.m_mapBat(CInt(blockIndex)) = CUInt(Me.GetPosition() \ 512)
                Me.SeekTo(Me.GetPosition())
                Me.WriteBuffer(Me.m_blockBitmap, 0, Me.m_blockBitmap.Length)
                Me.SeekAndSync(Me.GetPosition() + 2097152)
            End If

            ' Data starts one bitmap sector after the entry. For example, sector 4100 is sector 4
            ' of block 1, so with entry 3076 the byte offset is (3076 + 1 + 4) × 512.
            Dim fileOffset As Int64 = Me.m_mapBat(CInt(blockIndex))
            fileOffset = fileOffset + Me.m_blockBitmap.Length \ 512
            fileOffset = fileOffset + sectorInBlock
            fileOffset = fileOffset * 512

            ' This is the space left in the block, then cut to what remains of the buffer. At
            ' sector 4 it is 2,097,152 − 2,048 = 2,095,104 bytes.
            Dim chunk As Integer = CInt(2097152 - sectorInBlock * 512)
            Trace.Assert(chunk > 0)
            chunk = Math.Min(chunk, remaining)

            Me.SeekTo(fileOffset)
            Me.WriteBuffer(buffer, bufferOffset, chunk)

            bufferOffset = bufferOffset + chunk
            remaining = remaining - chunk
            sector = sector + chunk \ 512

        End While

    End Sub

    Friend Overrides Sub Prepare()

        Dim footerBytes(511) As Byte
        Dim headerBytes(1023) As Byte

        ' On the first call each structure is serialized while its checksum field is still zero,
        ' then summed, and the one's complement is stored. It is serialized again so that the
        ' written bytes carry the checksum.
        BufferUtil.StructToBytes(Me.m_footer, footerBytes)
        BufferUtil.StructToBytes(Me.m_dynamicHeader, headerBytes)

        Me.m_footer._headerChecksum = ByteSwap.SwapUInt32(Not Me.ChecksumHeader(footerBytes))
        Me.m_dynamicHeader._checksum = ByteSwap.SwapUInt32(Not Me.ChecksumHeader(headerBytes))

        BufferUtil.StructToBytes(Me.m_footer, footerBytes)
        BufferUtil.StructToBytes(Me.m_dynamicHeader, headerBytes)

        ' From offset 0 the file holds the footer copy (512 bytes), then the header (1024 bytes),
        ' then the table at 1536, matching _tableOffset.
        Me.SeekTo(0)
        Me.WriteBuffer(footerBytes, 0, footerBytes.Length)
        Me.WriteBuffer(headerBytes, 0, headerBytes.Length)

        For i As Integer = LBound(Me.m_mapBat) To UBound(Me.m_mapBat)
            Dim entry As UInt32 = ByteSwap.SwapUInt32(Me.m_mapBat(i))
            Me.WriteBuffer(BitConverter.GetBytes(entry), 0, 4)
        Next

        ' The second footer copy goes at the tracked position past the last allocated block.
        Me.SeekTo(Me.GetPosition())
        Me.WriteBuffer(footerBytes, 0, footerBytes.Length)

        Me.Close()

    End Sub

    Friend Overrides Function GetPath() As String
        Return "" & Me._path
    End Function

#End Region

#Region " Private / Protected methods "


    ''' <summary>
    ''' A 1024-byte header sums to at most 1024 × 255 = 261,120, so Visual Basic's checked UInt32
    ''' addition cannot overflow here.
    ''' </summary>
    Private Function ChecksumHeader(ByVal buffer() As Byte) As UInt32

        Dim sum As UInt32 = 0
        For i As Integer = 0 To buffer.Length - 1
            sum = sum + buffer(i)
        Next
        Return sum

    End Function

#End Region


#End Region

#Region " Types "

    ''' <summary>
    ''' 1024 bytes by explicit offsets (768 + 256). _tableOffset must agree with the 1536 used in
    ''' the constructor and Prepare, and _dataSize with WriteBlock's 4096-sector blocks.
    ''' </summary>
    <StructLayout(LayoutKind.Explicit, Pack:=1)>
    Private NotInheritable Class VolumeHeader

        <FieldOffset(0)>
        Private _cookie As UInt64 = 7310312382976456803UL
        <FieldOffset(8)>
        Private _dataOffset As Int64 = -1
        <FieldOffset(16)>
        Private _tableOffset As UInt64 = ByteSwap.SwapUInt64(1536UL)
        <FieldOffset(24)>
        Private _headerVersion As UInt32 = ByteSwap.SwapUInt32(65536UI)
        <FieldOffset(28)>
        Friend _fatSectors As UInt32
        <FieldOffset(32)>
        Friend _dataSize As UInt32 = ByteSwap.SwapUInt32(2097152UI)
        <FieldOffset(36)>
        Friend _checksum As UInt32
        <FieldOffset(40)>
        Private _parentIdLow As UInt64
        <FieldOffset(48)>
        Private _parentIdHigh As UInt64
        <FieldOffset(56)>
        Private _parentTimeStamp As UInt32
        <FieldOffset(60)>
        Private _reserved As UInt32
        <FieldOffset(64), MarshalAs(UnmanagedType.ByValArray, SizeConst:=512, ArraySubType:=UnmanagedType.U1)>
        Private _parentName As Byte() = New Byte(511) {}
        <FieldOffset(576), MarshalAs(UnmanagedType.ByValArray, SizeConst:=192, ArraySubType:=UnmanagedType.U1)>
        Private _parentLocators As Byte() = New Byte(191) {}
        <FieldOffset(768), MarshalAs(UnmanagedType.ByValArray, SizeConst:=256, ArraySubType:=UnmanagedType.U1)>
        Private _reserved2 As Byte() = New Byte(255) {}

    End Class

    ''' <summary>
    ''' 512 bytes by explicit offsets (88 + 424). _dataOffset points at the header written right
    ''' after the first footer copy. _timeStamp and both random unique-ID halves are fixed when the
    ''' object is created.
    ''' </summary>
    <StructLayout(LayoutKind.Explicit, Pack:=1)>
    Private NotInheritable Class BootSector

        <FieldOffset(0)>
        Private _cookie As UInt64 = 8676594127358291811UL
        <FieldOffset(8)>
        Private _features As UInt32 = ByteSwap.SwapUInt32(2UI)
        <FieldOffset(12)>
        Private _formatVersion As UInt32 = ByteSwap.SwapUInt32(65536UI)
        <FieldOffset(16)>
        Private _dataOffset As UInt64 = ByteSwap.SwapUInt64(512UL)
        <FieldOffset(24)>
        Private _timeStamp As UInt32 = ByteSwap.SwapUInt32(CUInt(Now.Subtract(New DateTime(2000, 1, 1)).TotalSeconds))
        <FieldOffset(28)>
        Private _creatorApplication As UInt32 = 544106871UI
        <FieldOffset(32)>
        Private _creatorVersion As UInt32 = ByteSwap.SwapUInt32(CUInt(DeviceProbe.GetHostVersion()))
        <FieldOffset(36)>
        Private _creatorHostOs As UInt32 = ByteSwap.SwapUInt32(1466511979UI)
        <FieldOffset(40)>
        Friend _endOffset As UInt64
        <FieldOffset(48)>
        Friend _startOffset As UInt64
        <FieldOffset(56)>
        Friend _packedGeometry As UInt32
        <FieldOffset(60)>
        Private _diskType As UInt32 = ByteSwap.SwapUInt32(3UI)
        <FieldOffset(64)>
        Friend _headerChecksum As UInt32
        <FieldOffset(68)>
        Private _uniqueIdLow As UInt64 = CULng(RandomHelper.NextLongBelow(Long.MaxValue))
        <FieldOffset(76)>
        Private _uniqueIdHigh As UInt64 = CULng(RandomHelper.NextLongBelow(Long.MaxValue))
        <FieldOffset(84)>
        Private _savedState As Byte = 0
        <FieldOffset(85)>
        Private _reserved1 As Byte
        <FieldOffset(86)>
        Private _reserved2 As Byte
        <FieldOffset(87)>
        Private _reserved3 As Byte
        <FieldOffset(88), MarshalAs(UnmanagedType.ByValArray, SizeConst:=424, ArraySubType:=UnmanagedType.U1)>
        Private _reserved As Byte() = New Byte(423) {}

    End Class

#End Region

End Class
