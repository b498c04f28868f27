Partial Friend NotInheritable Class VirtualDiskImage

    ''' <summary>
    ''' Writes the fixed part of the file and closes it, so it must run once, after the last
    ''' WriteBlock: the file identifier at 0, the two headers at 64 and 128 KiB, the two region
    ''' tables at 192 and 256 KiB, the metadata region at 2 MiB and the block table at 3 MiB. The
    ''' log (1 MiB at 1 MiB) stays empty, which the empty log GUID in the headers tells readers.
    ''' </summary>
    Friend Overrides Sub Prepare()
        ' The identifier's creator string is left empty.
        Dim identifier(65535) As Byte
        Text.Encoding.ASCII.GetBytes("vhdxfile").CopyTo(identifier, 0)
        SeekTo(0)
        WriteBuffer(identifier, 0, identifier.Length)

        ' Both headers are alike but for the sequence number (field CurrentSize); the higher one is
        ' current. Version holds the CRC-32C of the 4 KiB header, taken while it is still zero.
        Dim header As New ImageHeader()
        Dim headerBytes(4095) As Byte
        For copy As Integer = 1 To 2
            header.CurrentSize = CULng(copy)
            header.Version = 0
            BufferUtil.StructToBytes(header, headerBytes)
            header.Version = Crc32Helper.ComputeCrc32(headerBytes)
            BufferUtil.StructToBytes(header, headerBytes)
            SeekTo(65536L * copy)
            WriteBuffer(headerBytes, 0, headerBytes.Length)
        Next

        ' Region table: the header (entry count in DataSpace, CRC-32C of the whole 64 KiB in
        ' PlatformCode) and one entry each for the block table and the metadata region (file offset
        ' in Size, length in Version).
        Dim regions(65535) As Byte
        Dim tableEntry As New ImageIdentifier()
        tableEntry.Identifier = New Guid("2DC27766-F623-4200-9D64-115E9BFD4A08")
        tableEntry.Size = 3UL * 1048576UL
        tableEntry.Version = CUInt(_tableSize * 1048576)
        SectorModule.Copy(regions, 16, 32, tableEntry)
        Dim metadataEntry As New ImageIdentifier()
        metadataEntry.Identifier = New Guid("8B7CA206-4790-4B9A-B8FE-575F050F886E")
        metadataEntry.Size = 2UL * 1048576UL
        metadataEntry.Version = 1048576UI
        SectorModule.Copy(regions, 48, 32, metadataEntry)
        Dim regionHeader As New ImageCreatorInfo()
        regionHeader.DataSpace = 2
        SectorModule.Copy(regions, 0, 16, regionHeader)
        regionHeader.PlatformCode = Crc32Helper.ComputeCrc32(regions)
        SectorModule.Copy(regions, 0, 16, regionHeader)
        For copy As Integer = 0 To 1
            SeekTo(196608L + 65536L * copy)
            WriteBuffer(regions, 0, regions.Length)
        Next

        ' Metadata region: the table (entry count in Version), then the five values of DiskHeader
        ' back to back at 64 KiB. Each entry names its item, offset (Cylinders) and length (Heads);
        ' all are required, and all but the file parameters belong to the virtual disk.
        Dim metadata(1048575) As Byte
        Dim metadataHeader As New ImageFooter()
        metadataHeader.Version = 5
        SectorModule.Copy(metadata, 0, 32, metadataHeader)
        Dim items As String() = {"CAA16737-FA36-4D43-B3B6-33F0AA44E76B", "2FA54224-CD1B-4876-B211-5DBED83BF4B8", "BECA12AB-B2E6-4523-93EF-C309E000C746", "8141BF1D-A96F-4709-BA47-F233A8FAAB5F", "CDA348C7-445D-4471-9CC9-E9885251C556"}
        Dim offsets As UInteger() = {0, 8, 16, 32, 36}
        Dim lengths As UInteger() = {8, 8, 16, 4, 4}
        For i As Integer = 0 To items.Length - 1
            Dim item As New ImageStatus()
            item.Identifier = New Guid(items(i))
            item.Cylinders = 65536UI + offsets(i)
            item.Heads = lengths(i)
            item.SetStatusFlags(False, i > 0, True)
            SectorModule.Copy(metadata, CUInt(32 + 32 * i), 32, item)
        Next
        Dim values As New DiskHeader()
        values.DataOffset = CULng(_diskSize)
        SectorModule.Copy(metadata, 65536, 40, values)
        SeekTo(2097152)
        WriteBuffer(metadata, 0, metadata.Length)

        ' Block table: an allocated block is its offset in MiB shifted to bit 20, state 6 (fully
        ' present). Free blocks and the sector bitmap entries after every 2048 blocks stay 0 (not
        ' present), which reads as zeros.
        Dim table(CInt(_tableSize * 1048576) - 1) As Byte
        For i As Integer = 0 To _blockTable.Length - 1
            If _blockTable(i) <> 0 Then
                BitConverter.GetBytes((_blockTable(i) << 20) Or 6UL).CopyTo(table, i * 8)
            End If
        Next
        SeekTo(3145728)
        WriteBuffer(table, 0, table.Length)

        Close()
    End Sub

End Class
