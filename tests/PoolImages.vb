''' <summary>
''' Builds hand-made member disks of one storage pool as sparse files in a temporary folder: the
''' SPACEDB header at sector 264192, the SDBB metadata records after it, and data in the 256 MiB
''' slabs. Physical slab n starts at disk sector (n + 2) * 524288 + 264192.
''' </summary>
Friend NotInheritable Class PoolImages
    Implements IDisposable

    Friend Const HeaderSector As Long = 264192
    Friend Const SlabSectors As Long = 524288

    Friend ReadOnly Folder As String
    Friend ReadOnly Paths As New List(Of String)
    Friend ReadOnly DiskGuids As New List(Of Guid)
    Private ReadOnly _records As New List(Of Byte())

    ''' <summary>
    ''' Creates diskCount empty disks, each large enough for slabCount data slabs.
    ''' </summary>
    Friend Sub New(ByVal diskCount As Integer, Optional ByVal slabCount As Integer = 2)
        Folder = Path.Combine(Path.GetTempPath(), "pool-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Folder)
        For i As Integer = 0 To diskCount - 1
            Dim diskPath As String = Path.Combine(Folder, "disk" & i.ToString() & ".img")
            Using stream As New FileStream(diskPath, FileMode.Create)
                stream.SetLength((DiskSector(slabCount, 0)) * 512)
            End Using
            Paths.Add(diskPath)
            DiskGuids.Add(Guid.NewGuid())
        Next
    End Sub

    Friend Shared Function DiskSector(ByVal slab As Long, ByVal sectorInSlab As Long) As Long
        Return (slab + 2) * SlabSectors + HeaderSector + sectorInSlab
    End Function

    ''' <summary>
    ''' A big-endian varint: a length byte and that many bytes.
    ''' </summary>
    Private Shared Function VarInt(ByVal value As Long) As Byte()
        Dim digits As New List(Of Byte)
        While value > 0
            digits.Insert(0, CByte(value And 255))
            value >>= 8
        End While
        digits.Insert(0, CByte(digits.Count))
        Return digits.ToArray()
    End Function

    ''' <summary>
    ''' A name: a big-endian count one above the length, then UTF-16BE units. A count with missing
    ''' units added runs past the units written.
    ''' </summary>
    Private Shared Function Name(ByVal value As String, Optional ByVal missing As Integer = 0) As Byte()
        Dim count As Integer = value.Length + 1 + missing
        Dim bytes As New List(Of Byte) From {CByte(count >> 8), CByte(count And 255)}
        bytes.AddRange(System.Text.Encoding.BigEndianUnicode.GetBytes(value))
        Return bytes.ToArray()
    End Function

    Private Sub AddRecord(ByVal type As Byte, ByVal ParamArray parts As Byte()())
        Dim payload As New List(Of Byte)
        For Each part As Byte() In parts
            payload.AddRange(part)
        Next
        Dim record As New List(Of Byte) From {type, 0, 0, 0, 0, 0, CByte(payload.Count >> 8), CByte(payload.Count And 255)}
        record.AddRange(payload)
        _records.Add(record.ToArray())
    End Sub

    Friend Sub AddPoolName(ByVal text As String)
        AddRecord(1, New Byte(17) {}, Name(text))
    End Sub

    Friend Sub AddMember(ByVal index As Integer, ByVal disk As Integer)
        AddRecord(2, VarInt(index), VarInt(0), DiskGuids(disk).ToByteArray())
    End Sub

    Friend Sub AddSpaceName(ByVal space As Integer, ByVal text As String, Optional ByVal missing As Integer = 0)
        AddRecord(3, VarInt(space), VarInt(0), New Byte(15) {}, Name(text, missing))
    End Sub

    ''' <summary>
    ''' One slab of a space: its data offset in the space (row times data columns), its column, the
    ''' member index and the member's physical slab.
    ''' </summary>
    Friend Sub AddExtent(ByVal space As Integer, ByVal offset As Long, ByVal column As Integer, ByVal member As Integer, ByVal slab As Long)
        AddRecord(4, VarInt(0), VarInt(0), VarInt(1), VarInt(space), VarInt(offset), VarInt(column), VarInt(member), VarInt(slab))
    End Sub

    ''' <summary>
    ''' Names the pool, adds disk n as member n and adds the named space over physical slabs 0 and 1
    ''' of every disk: slab row r, column n on disk n at data offset r * dataColumns.
    ''' </summary>
    Friend Sub AddPool(ByVal pool As String, ByVal space As Integer, ByVal name As String, Optional ByVal dataColumns As Integer = 1)
        AddPoolName(pool)
        For disk As Integer = 0 To Paths.Count - 1
            AddMember(disk, disk)
        Next
        AddSpaceName(space, name)
        For row As Integer = 0 To 1
            For column As Integer = 0 To Paths.Count - 1
                AddExtent(space, row * dataColumns, column, column, row)
            Next
        Next
    End Sub

    ''' <summary>
    ''' Writes the header and all records added so far to the listed disks (all when none).
    ''' </summary>
    Friend Sub WriteMetadata(ByVal ParamArray disks As Integer())
        If disks.Length = 0 Then
            disks = Enumerable.Range(0, Paths.Count).ToArray()
        End If
        Dim slots As New List(Of Byte)
        For id As Integer = 0 To _records.Count - 1
            Dim record As Byte() = _records(id)
            Dim count As Integer = (record.Length + 47) \ 48
            For part As Integer = 0 To count - 1
                Dim slot(63) As Byte
                Text.Encoding.ASCII.GetBytes("SDBB").CopyTo(slot, 0)
                slot(11) = CByte(id + 1)
                slot(13) = CByte(part)
                slot(15) = CByte(count)
                Array.Copy(record, part * 48, slot, 16, Math.Min(48, record.Length - part * 48))
                slots.AddRange(slot)
            Next
        Next
        For Each disk As Integer In disks
            Dim header(511) As Byte
            Text.Encoding.ASCII.GetBytes("SPACEDB").CopyTo(header, 0)
            DiskGuids(disk).ToByteArray().CopyTo(header, 32)
            Write(disk, HeaderSector, header)
            Write(disk, HeaderSector + 1, slots.ToArray())
        Next
    End Sub

    ''' <summary>
    ''' Wipes a disk's SPACEDB header, leaving its records and slabs.
    ''' </summary>
    Friend Sub WipeHeader(ByVal disk As Integer)
        Write(disk, HeaderSector, New Byte(511) {})
    End Sub

    Friend Sub Write(ByVal disk As Integer, ByVal sector As Long, ByVal data As Byte())
        Using stream As New FileStream(Paths(disk), FileMode.Open, FileAccess.Write)
            stream.Position = sector * 512
            stream.Write(data, 0, data.Length)
        End Using
    End Sub

    Friend Function Read(ByVal disk As Integer, ByVal sector As Long, ByVal count As Integer) As Byte()
        Dim data(count - 1) As Byte
        Using stream As New FileStream(Paths(disk), FileMode.Open, FileAccess.Read)
            stream.Position = sector * 512
            stream.Read(data, 0, count)
        End Using
        Return data
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(Folder, True)
    End Sub

End Class
