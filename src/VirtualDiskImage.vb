Imports System.Runtime.InteropServices

''' <summary>
''' Sparse virtual disk image file, allocated in 2 MB blocks
''' </summary>
Partial Friend NotInheritable Class VirtualDiskImage
    Inherits DiskHandle

    ''' <summary>
    ''' Disk size in bytes; Prepare writes it into the metadata values.
    ''' </summary>
    Private _diskSize As Long
    ''' <summary>
    ''' One slot per block table entry, including the slot after every 2048 data blocks; 0 means
    ''' unallocated, otherwise the block's file offset in MiB.
    ''' </summary>
    Private _blockTable As ULong() = New ULong() {}
    ''' <summary>
    ''' Table size in whole MiB; data blocks start at 3 MiB plus this.
    ''' </summary>
    Private _tableSize As Long

    ''' <summary>
    ''' Example: 10,000,000 sectors make 2442 blocks of 2 MiB, plus floor(2441 / 2048) = 1 extra
    ''' slot, so 2443 entries or 19,544 bytes, rounded up to a table of 1 MiB.
    ''' </summary>
    Public Sub New(ByVal path As String, ByVal sectorCount As Long)
        MyBase.New(path, sectorCount)
        _diskSize = sectorCount * 512
        Dim blockCount As Long = CLng(Math.Ceiling(sectorCount * 512 / 2097152))
        Dim tableEntries As Long = CLng(blockCount + Math.Floor((blockCount - 1) / 2048))
        _blockTable = New ULong(CInt(tableEntries - 1)) {}
        _tableSize = _blockTable.Length * 8
        If _tableSize Mod 1048576 <> 0 Then
            _tableSize += 1048576 - _tableSize Mod 1048576
        End If
        _tableSize \= 1048576
        ' After this seek, the position WriteBlock reads through GetPosition() for its first new
        ' block lies just past the table.
        SeekAndSync((3 + _tableSize) * 1048576)
    End Sub

    ''' <summary>
    ''' All-zero data is dropped, so unwritten blocks stay unallocated; the rest is split at 2 MiB
    ''' edges, e.g. 1024 bytes at sector 4095 (byte 2,096,640) put 512 bytes in block 0 and 512 in
    ''' block 1.
    ''' </summary>
    Friend Overrides Sub WriteBlock(ByVal sector As Long, ByVal data As Byte())
        If BufferUtil.IsAllZeros(data) Then
            Return
        End If
        Dim remaining As Integer = data.Length
        Dim sourceOffset As Integer = 0
        Dim position As Long = sector * 512
        While remaining > 0
            Dim blockIndex As Long = position \ 2097152
            ' One slot follows every 2048 data blocks and is never used here, so data block 2048
            ' goes to slot 2049.
            Dim bitmapCount As Long = blockIndex \ 2048
            blockIndex += bitmapCount
            If _blockTable(CInt(blockIndex)) = 0 Then
                ' Offsets are stored in MiB, so a new block must start on a MiB boundary or its
                ' low bits would be lost.
                Trace.Assert(GetPosition() Mod 1048576 = 0)
                _blockTable(CInt(blockIndex)) = CULng(GetPosition() \ 1048576)
                SeekAndSync(GetPosition() + 2097152)
            End If
            Dim blockBase As Long = CLng(_blockTable(CInt(blockIndex)))
            blockBase *= 1048576
            Dim blockOffset As Long = position Mod 2097152
            Dim chunk As Integer = CInt(2097152 - blockOffset)
            Trace.Assert(chunk > 0)
            chunk = Math.Min(chunk, remaining)
            SeekTo(blockBase + blockOffset)
            WriteBuffer(data, sourceOffset, chunk)
            sourceOffset += chunk
            remaining -= chunk
            position += chunk
        End While
    End Sub

    Friend Overrides Function GetPath() As String
        Return StringTable.GetString(-1707692687) & _path
    End Function

    ''' <summary>
    ''' Explicit Pack 1 layouts fix each field's byte offset; this is the 32-byte metadata table
    ''' header.
    ''' </summary>
    <StructLayout(LayoutKind.Explicit, Pack:=1)>
    Private NotInheritable Class ImageFooter
        <FieldOffset(0)>
        Private _signature As ULong = 7022344802737087853UL
        <FieldOffset(8)>
        Private _reserved1 As UShort
        <FieldOffset(10)>
        Friend Version As UShort
        <FieldOffset(12)>
        Private _reserved2 As UInteger
        <FieldOffset(16)>
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=16, ArraySubType:=UnmanagedType.U1)>
        Private _reserved3 As Byte() = New Byte(15) {}
    End Class

    <StructLayout(LayoutKind.Explicit, Pack:=1)>
    Private NotInheritable Class ImageStatus
        <FieldOffset(0)>
        Friend Identifier As Guid
        <FieldOffset(16)>
        Friend Cylinders As UInteger
        <FieldOffset(20)>
        Friend Heads As UInteger
        <FieldOffset(24)>
        Private _flags As UInteger
        <FieldOffset(28)>
        Private _reserved As UInteger

        ''' <summary>
        ''' The values 1, 2 and 4 are each added at most once after the reset, so adding acts as OR;
        ''' Prepare's calls give 4 for its first item and 6 for the rest.
        ''' </summary>
        Friend Sub SetStatusFlags(ByVal isUser As Boolean, ByVal isVirtualDisk As Boolean, ByVal isRequired As Boolean)
            _flags = 0
            If isUser Then
                _flags = CUInt(_flags + 1)
            End If
            If isVirtualDisk Then
                _flags = CUInt(_flags + 2)
            End If
            If isRequired Then
                _flags = CUInt(_flags + 4)
            End If
        End Sub
    End Class

    ''' <summary>
    ''' 32-byte region table entry; _flags stays 1 since Prepare never sets it.
    ''' </summary>
    <StructLayout(LayoutKind.Explicit, Pack:=1)>
    Private NotInheritable Class ImageIdentifier
        <FieldOffset(0)>
        Friend Identifier As Guid
        <FieldOffset(16)>
        Friend Size As ULong
        <FieldOffset(24)>
        Friend Version As UInteger
        <FieldOffset(28)>
        Private _flags As UInteger = 1UI
    End Class

    ''' <summary>
    ''' The 40 bytes Prepare splits at 0, 8, 16, 32 and 36 into five metadata items; the 2 MiB and
    ''' 512 defaults match the sizes WriteBlock and the constructor use.
    ''' </summary>
    <StructLayout(LayoutKind.Explicit, Pack:=1)>
    Private NotInheritable Class DiskHeader
        <FieldOffset(0)>
        Private _blockSize As UInteger = 2097152UI
        <FieldOffset(4)>
        Private _flags As UInteger = 0UI
        <FieldOffset(8)>
        Friend DataOffset As ULong
        <FieldOffset(16)>
        Private _identifier As Guid = Guid.NewGuid()
        <FieldOffset(32)>
        Private _logicalSectorSize As UInteger = 512UI
        <FieldOffset(36)>
        Private _physicalSectorSize As UInteger = 512UI
    End Class

    ''' <summary>
    ''' 80 bytes of fields plus the reserved array make the 4096 bytes Prepare checksums; one
    ''' instance serves both copies, so both share its GUIDs.
    ''' </summary>
    <StructLayout(LayoutKind.Explicit, Pack:=1)>
    Private NotInheritable Class ImageHeader
        <FieldOffset(0)>
        Private _signature As UInteger = 1684104552UI
        <FieldOffset(4)>
        Friend Version As UInteger
        <FieldOffset(8)>
        Friend CurrentSize As ULong
        <FieldOffset(16)>
        Private _writeGuid As Guid = Guid.NewGuid()
        <FieldOffset(32)>
        Private _dataGuid As Guid = Guid.NewGuid()
        <FieldOffset(48)>
        Private _logGuid As Guid = Guid.Empty
        <FieldOffset(64)>
        Private _logVersion As UShort = 0
        <FieldOffset(66)>
        Private _formatVersion As UShort = 1
        <FieldOffset(68)>
        Private _logLength As UInteger = 1048576UI
        <FieldOffset(72)>
        Private _logOffset As ULong = 1048576UL
        <FieldOffset(80)>
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=4016, ArraySubType:=UnmanagedType.U1)>
        Private _reserved As Byte() = New Byte(4015) {}
    End Class

    ''' <summary>
    ''' 16-byte region table header, copied once before its checksum is set and again after.
    ''' </summary>
    <StructLayout(LayoutKind.Explicit, Pack:=1)>
    Private NotInheritable Class ImageCreatorInfo
        <FieldOffset(0)>
        Private _signature As UInteger = 1768383858UI
        <FieldOffset(4)>
        Friend PlatformCode As UInteger
        <FieldOffset(8)>
        Friend DataSpace As UInteger
        <FieldOffset(12)>
        Private _reserved As UInteger
    End Class

End Class
