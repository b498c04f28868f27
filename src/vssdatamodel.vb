' Holds three independent pieces. FileSourceDisk is a Sources.Context that opens an existing image
' file for reading through CreateFile and reports itself as a Vhd source. StateSerializer writes
' and reads collections, strings and codec objects as sections, each starting with a fixed Int32
' marker. FrequencyCounter2 counts keys and caches the most frequent one. Each serializer writer
' has a reader using the same marker, and sections must be read back in the order they were
' written, because readers consume the stream in sequence and throw on a marker mismatch.
Imports System.IO
Imports System.Text

#Region " Image disk objects "

Friend NotInheritable Class FileSourceDisk
    Inherits Sources.Context

    Private m_fileName As String = String.Empty

    Friend Sub New(ByVal fileName As String)

        Me.m_fileName = fileName

        ' Verify extension.
        Dim fileInfo As New System.IO.FileInfo(fileName)
        ' The test is by extension only and ignores case; a .vhdx file is refused before any
        ' handle is opened.
        If (fileInfo.Extension.ToLower() = ".vhdx") Then
            Throw New Exception("Cannot handle VHDX files")
        End If

        ' Determine if this file exists (OPEN_EXISTING)
        Me.m_hGroupHandle = NativeMethods.CreateFile( _
            Me.GetPath(), _
            &H80000000, _
            3, _
            IntPtr.Zero, 3, _
            0, IntPtr.Zero)

        ' CreateFile was called with GENERIC_READ, read and write sharing and OPEN_EXISTING, so a
        ' missing file fails instead of being created. Failure is recognized by a handle equal to
        ' UInt32.MaxValue.
        If (Me.m_hGroupHandle = UInt32.MaxValue) Then
            Throw New Exception("Unable to create virtual disk for " & Me.GetPath())
        End If

        Me.m_groupDescription = "Group: " & Me.GetPath()

        ' Identify runs last, after the handle and group description have been set.
        Me.Identify()

    End Sub

    Friend Function GetPath() As String
        Return Me.m_fileName
    End Function

    Friend Overrides ReadOnly Property GetDisplayName() As String
        Get
            Return Me.m_fileName
        End Get
    End Property

    ' A unique identifier for this object.
    Friend Overrides ReadOnly Property GetDescription() As String
        Get
            Return "File: " & Me.m_fileName
        End Get
    End Property

    Friend Overrides ReadOnly Property GetKind() As Sources.DiskType
        Get
            Return Sources.DiskType.Vhd
        End Get
    End Property

    Friend Overrides ReadOnly Property GetFormat() As Sources.Context.ChildKind
        Get
            Return Sources.Context.ChildKind.Vhd
        End Get
    End Property

    Friend Overrides ReadOnly Property GetRevision() As Integer
        Get
            Return 3
        End Get
    End Property

    Friend Overrides Sub FillListItem(ByVal item As System.Windows.Forms.ListViewItem, ByVal list As System.Windows.Forms.ListView)

        item.Text = Me.GetPath()
        ' DiskSize() is multiplied by 512 and shown with digit separators.
        item.SubItems.Add( _
            BufferUtil.CreateSeparatedNumber( _
                Me.DiskSize() * 512))
        MyBase.FillListItem(item, list)
    End Sub

    Friend Overrides ReadOnly Property GetStatus() As Sources.ColumnType
        Get
            Return Sources.ColumnType.Ntfs
        End Get
    End Property
End Class

#End Region

Friend Module StateSerializer

    ''' <summary>
    ''' Reads one Int32 and throws if it differs from the expected marker, putting the value
    ''' actually found into the message. Every reader uses this check to detect a misaligned or
    ''' foreign stream.
    ''' </summary>
    Private Sub ExpectMarker(ByVal reader As BinaryReader, ByVal marker As Integer)
        Dim value As Integer = reader.ReadInt32()
        If value <> marker Then
            Throw New Exception("" & CStr(value))
        End If
    End Sub

    ''' <summary>
    ''' Layout is marker 8118, the count, then an Int32 key and an Int64 value per entry in
    ''' ascending key order. Nothing is written as an empty map. The base stream must be a
    ''' MemoryStream, or the DirectCast throws.
    ''' </summary>
    Friend Sub WriteSortedCounts(ByVal counts As SortedDictionary(Of Integer, Long), ByVal writer As BinaryWriter)
        writer.Write(8118)
        If counts Is Nothing Then
            counts = New SortedDictionary(Of Integer, Long)()
        End If
        writer.Write(counts.Count)
        Dim stream As MemoryStream = DirectCast(writer.BaseStream, MemoryStream)
        ' Before the loop, capacity grows by 12 bytes per entry (4 + 8) plus 1 KiB. For example,
        ' 100 entries add 2,224 bytes.
        stream.Capacity = stream.Capacity + counts.Count * 12 + 1024
        For Each pair As KeyValuePair(Of Integer, Long) In counts
            writer.Write(pair.Key)
            writer.Write(pair.Value)
        Next
    End Sub

    ''' <summary>
    ''' Entries are re-added with Add, so a duplicate key in the stream throws. Streams from
    ''' WriteSortedCounts have none.
    ''' </summary>
    Friend Function ReadSortedCounts(ByVal reader As BinaryReader) As SortedDictionary(Of Integer, Long)
        ExpectMarker(reader, 8118)
        Dim result As New SortedDictionary(Of Integer, Long)()
        Dim count As Integer = reader.ReadInt32()
        For i As Integer = 0 To count - 1
            Dim key As Integer = reader.ReadInt32()
            Dim value As Long = reader.ReadInt64()
            result.Add(key, value)
        Next
        Return result
    End Function

    ''' <summary>
    ''' Uses the same layout as WriteSortedCounts, with marker 81 and Int64 keys. Entries follow
    ''' Dictionary enumeration order, which the reader does not depend on.
    ''' </summary>
    Friend Sub WriteLongMap(ByVal map As Dictionary(Of Long, Long), ByVal writer As BinaryWriter)
        writer.Write(81)
        If map Is Nothing Then
            map = New Dictionary(Of Long, Long)()
        End If
        writer.Write(map.Count)
        For Each pair As KeyValuePair(Of Long, Long) In map
            writer.Write(pair.Key)
            writer.Write(pair.Value)
        Next
    End Sub

    Friend Function ReadLongMap(ByVal reader As BinaryReader) As Dictionary(Of Long, Long)
        ExpectMarker(reader, 81)
        Dim result As New Dictionary(Of Long, Long)()
        Dim count As Integer = reader.ReadInt32()
        For i As Integer = 0 To count - 1
            Dim key As Long = reader.ReadInt64()
            Dim value As Long = reader.ReadInt64()
            result.Add(key, value)
        Next
        Return result
    End Function

    ''' <summary>
    ''' Writes the marker, then the UTF-16 byte count, then the bytes, so "ab" gives a count of 4.
    ''' text must not be Nothing, since Encoding.GetByteCount throws on a null string.
    ''' </summary>
    Friend Sub WriteString(ByVal text As String, ByVal writer As BinaryWriter)
        writer.Write(3289746)
        Dim byteCount As Integer = Encoding.Unicode.GetByteCount(text)
        writer.Write(byteCount)
        If byteCount > 0 Then
            writer.Write(Encoding.Unicode.GetBytes(text), 0, byteCount)
        End If
    End Sub

    Friend Function ReadString(ByVal reader As BinaryReader) As String
        ExpectMarker(reader, 3289746)
        Dim byteCount As Integer = reader.ReadInt32()
        ' A zero count returns String.Empty without reading further, matching the writer, which
        ' emits no bytes for an empty string.
        If byteCount = 0 Then
            Return String.Empty
        End If
        Dim data() As Byte = reader.ReadBytes(byteCount)
        Return Encoding.Unicode.GetString(data)
    End Function

    ''' <summary>
    ''' Keys are Int64, and each value is a complete WriteString section with its own marker.
    ''' </summary>
    Friend Sub WriteStringMap(ByVal map As Dictionary(Of Long, String), ByVal writer As BinaryWriter)
        writer.Write(293)
        If map Is Nothing Then
            map = New Dictionary(Of Long, String)()
        End If
        writer.Write(map.Count)
        For Each pair As KeyValuePair(Of Long, String) In map
            writer.Write(pair.Key)
            WriteString(pair.Value, writer)
        Next
    End Sub

    Friend Function ReadStringMap(ByVal reader As BinaryReader) As Dictionary(Of Long, String)
        ExpectMarker(reader, 293)
        Dim result As New Dictionary(Of Long, String)()
        Dim count As Integer = reader.ReadInt32()
        For i As Integer = 0 To count - 1
            Dim key As Long = reader.ReadInt64()
            Dim value As String = ReadString(reader)
            result.Add(key, value)
        Next
        Return result
    End Function

    ''' <summary>
    ''' Even a single Int32 gets a marker, so a misplaced ReadInt throws instead of returning a
    ''' wrong number.
    ''' </summary>
    Friend Sub WriteInt(ByVal value As Integer, ByVal writer As BinaryWriter)
        writer.Write(93284874)
        writer.Write(value)
    End Sub

    Friend Function ReadInt(ByVal reader As BinaryReader) As Integer
        ExpectMarker(reader, 93284874)
        Return reader.ReadInt32()
    End Function

    ''' <summary>
    ''' records must not be Nothing, since Count is read without a check. Each Fingerprint writes
    ''' itself, and ReadRecords relies on Fingerprints.ReadFingerprint consuming exactly the bytes
    ''' that Write produced.
    ''' </summary>
    Friend Sub WriteRecords(ByVal records As List(Of Fingerprints.Fingerprint), ByVal writer As BinaryWriter)
        writer.Write(888)
        writer.Write(records.Count)
        For i As Integer = 0 To records.Count - 1
            records(i).Write(writer)
        Next
    End Sub

    ''' <summary>
    ''' ReadRecords, ReadItems, ReadEntries, ReadBlocks and ReadBatch all follow the same pattern:
    ''' marker, count, then one codec read per element, with list capacity preset to the count.
    ''' </summary>
    Friend Function ReadRecords(ByVal reader As BinaryReader) As List(Of Fingerprints.Fingerprint)
        ExpectMarker(reader, 888)
        Dim count As Integer = reader.ReadInt32()
        If count = 0 Then
            Return New List(Of Fingerprints.Fingerprint)()
        End If
        Dim result As New List(Of Fingerprints.Fingerprint)(count)
        For i As Integer = 0 To count - 1
            result.Add(Fingerprints.ReadFingerprint(reader))
        Next
        Return result
    End Function

    Friend Sub WriteItems(ByVal items As List(Of Signatures.Signature), ByVal writer As BinaryWriter)
        writer.Write(978)
        writer.Write(items.Count)
        For i As Integer = 0 To items.Count - 1
            items(i).Write(writer)
        Next
    End Sub

    Friend Function ReadItems(ByVal reader As BinaryReader) As List(Of Signatures.Signature)
        ExpectMarker(reader, 978)
        Dim count As Integer = reader.ReadInt32()
        If count = 0 Then
            Return New List(Of Signatures.Signature)()
        End If
        Dim result As New List(Of Signatures.Signature)(count)
        For i As Integer = 0 To count - 1
            result.Add(Signatures.ReadSignature(reader))
        Next
        Return result
    End Function

    Friend Sub WriteEntries(ByVal entries As List(Of EntryCodec.BlockEntry), ByVal writer As BinaryWriter)
        writer.Write(222)
        writer.Write(entries.Count)
        For i As Integer = 0 To entries.Count - 1
            entries(i).Write(writer)
        Next
    End Sub

    Friend Function ReadEntries(ByVal reader As BinaryReader) As List(Of EntryCodec.BlockEntry)
        ExpectMarker(reader, 222)
        Dim count As Integer = reader.ReadInt32()
        If count = 0 Then
            Return New List(Of EntryCodec.BlockEntry)()
        End If
        Dim result As New List(Of EntryCodec.BlockEntry)(count)
        For i As Integer = 0 To count - 1
            result.Add(EntryCodec.BlockEntry.Read(reader))
        Next
        Return result
    End Function

    ''' <summary>
    ''' Entries use marker 222 and blocks use 222222. Each writer's marker must stay equal to its
    ''' reader's, or data already written can no longer be read.
    ''' </summary>
    Friend Sub WriteBlocks(ByVal blocks As List(Of EntryCodec.BlockRecord), ByVal writer As BinaryWriter)
        writer.Write(222222)
        writer.Write(blocks.Count)
        For i As Integer = 0 To blocks.Count - 1
            blocks(i).Write(writer)
        Next
    End Sub

    Friend Function ReadBlocks(ByVal reader As BinaryReader) As List(Of EntryCodec.BlockRecord)
        ExpectMarker(reader, 222222)
        Dim count As Integer = reader.ReadInt32()
        If count = 0 Then
            Return New List(Of EntryCodec.BlockRecord)()
        End If
        Dim result As New List(Of EntryCodec.BlockRecord)(count)
        For i As Integer = 0 To count - 1
            result.Add(EntryCodec.BlockRecord.Read(reader))
        Next
        Return result
    End Function

    ''' <summary>
    ''' On every 1000th item (i = 0, 1000, 2000 and so on), if less than 128 KiB of capacity
    ''' remains, the MemoryStream grows by 1 MiB, so growth happens in large steps. The base stream
    ''' must be a MemoryStream.
    ''' </summary>
    Friend Sub WriteBatch(ByVal items As List(Of BatchCodec.BatchItem), ByVal writer As BinaryWriter)
        writer.Write(338)
        writer.Write(items.Count)
        For i As Integer = 0 To items.Count - 1
            items(i).Write(writer)
            If i Mod 1000 = 0 Then
                Dim stream As MemoryStream = DirectCast(writer.BaseStream, MemoryStream)
                If stream.Capacity - stream.Length < 131072 Then
                    stream.Capacity = stream.Capacity + 1048576
                End If
            End If
        Next
    End Sub

    Friend Function ReadBatch(ByVal reader As BinaryReader) As List(Of BatchCodec.BatchItem)
        ExpectMarker(reader, 338)
        Dim count As Integer = reader.ReadInt32()
        If count = 0 Then
            Return New List(Of BatchCodec.BatchItem)()
        End If
        Dim result As New List(Of BatchCodec.BatchItem)(count)
        For i As Integer = 0 To count - 1
            result.Add(BatchCodec.BatchItem.Read(reader))
        Next
        Return result
    End Function

    ''' <summary>
    ''' The state object writes itself after marker 564568, and ReadBatchState checks that marker
    ''' before calling BatchState.Read.
    ''' </summary>
    Friend Sub WriteBatchState(ByVal state As BatchCodec.BatchState, ByVal writer As BinaryWriter)
        writer.Write(564568)
        state.Write(writer)
    End Sub

    Friend Function ReadBatchState(ByVal reader As BinaryReader) As BatchCodec.BatchState
        ExpectMarker(reader, 564568)
        Return BatchCodec.BatchState.Read(reader)
    End Function

End Module

''' <summary>
''' Counts occurrences per key and caches the key with the highest count. m_isValid records whether
''' m_maxKey and m_maxCount still match _counts. Add clears it, and either getter recomputes on
''' demand, so repeated queries between updates do not rescan the dictionary.
''' </summary>
Friend NotInheritable Class FrequencyCounter2(Of TKey)

    Private m_isValid As Boolean = False
    Private m_maxCount As Long = 0
    Private m_maxKey As TKey = Nothing
    ''' <summary>
    ''' Changing _counts directly does not clear m_isValid, so a cached maximum is only refreshed
    ''' after the next Increment or Decrement.
    ''' </summary>
    Friend _counts As Dictionary(Of TKey, Long) = New Dictionary(Of TKey, Long)()

    Friend Function GetMostFrequentKey() As TKey
        If Me.m_isValid Then
            Return Me.m_maxKey
        End If
        Me.Recalculate()
        Return Me.m_maxKey
    End Function

    Friend Function GetMaxCount() As Long
        If Me.m_isValid Then
            Return Me.m_maxCount
        End If
        Me.Recalculate()
        Return Me.m_maxCount
    End Function

    Private Sub Recalculate()
        ' Starting at Long.MinValue lets any count, even a negative one, become the maximum. With
        ' no keys, the result is the default TKey and Long.MinValue.
        Me.m_maxCount = Long.MinValue
        Me.m_maxKey = Nothing
        For Each pair As KeyValuePair(Of TKey, Long) In Me._counts
            ' Strict > keeps the first key seen among equal counts, so ties follow Dictionary
            ' enumeration order. For example, with a = 2, b = 2 and c = 1, whichever of a or b
            ' comes first wins.
            If pair.Value > Me.m_maxCount Then
                Me.m_maxKey = pair.Key
                Me.m_maxCount = pair.Value
            End If
        Next
        Me.m_isValid = True
    End Sub

    Private Sub Add(ByVal key As TKey, ByVal delta As Long)
        Dim count As Long = 0
        ' A missing key starts at 0. Keys are never removed, even when their count drops to zero
        ' or below.
        If Not Me._counts.TryGetValue(key, count) Then
            count = 0
        End If
        count = count + delta
        Me._counts(key) = count
        Me.m_isValid = False
    End Sub

    Friend Sub Increment(ByVal key As TKey)
        Me.Add(key, 1)
    End Sub

    ''' <summary>
    ''' Decrementing a key never seen before stores −1.
    ''' </summary>
    Friend Sub Decrement(ByVal key As TKey)
        Me.Add(key, -1)
    End Sub

End Class
