''' <summary>
''' Scan state shared by the fast and the deep scan.
''' </summary>
Friend Module EntryCodec

    ''' <summary>
    ''' The sources the user checked, and their count.
    ''' </summary>
    Friend CheckedSources As Sources.Context() = New Sources.Context() {}
    Friend CheckedSourceCount As Integer = 0

    ''' <summary>
    ''' Pointer targets the deep scan found: pointer value to slab * 2^20 + sector in the slab.
    ''' </summary>
    Friend PointerTargets As New Dictionary(Of Long, Long)
    ''' <summary>
    ''' Slab to the slabs it holds references into (INDX parents, pointers) and their count.
    ''' </summary>
    Friend SlabReferences As New Dictionary(Of Integer, Dictionary(Of Integer, Long))
    ''' <summary>
    ''' Slab to the slabs that hold references into it; the reverse of SlabReferences.
    ''' </summary>
    Friend SlabReferrers As New Dictionary(Of Integer, List(Of Integer))
    ''' <summary>
    ''' Slab to the structures found in it: FILE and INDX records (Offset = sector in the slab)
    ''' and pointers (Offset = the pointed block in volume sectors), and the name rules whose
    ''' signatures lie at their file's data (Offset = its first byte's sector start, in bytes).
    ''' Key 0 of the command-line check holds its all-signatures rule.
    ''' </summary>
    Friend SlabStructures As New Dictionary(Of Integer, List(Of Fingerprints.Fingerprint))

    ''' <summary>
    ''' The NTFS structure a file-system start gives the place of.
    ''' </summary>
    Friend Enum NtfsFsStartType
        Mft
        Indx
    End Enum

    ''' <summary>
    ''' Data under test and, per signature, the 512-aligned offsets where it matched.
    ''' </summary>
    Friend NotInheritable Class ScanBuffer
        Friend Data As Byte()
        Friend Matches As List(Of HashSet(Of Integer))
    End Class

    ''' <summary>
    ''' A file-system start found in a slab: an NTFS boot sector at Sector of Slab, whose MFT
    ''' starts at volume sector Key.
    ''' </summary>
    Friend NotInheritable Class BlockEntry
        Friend Slab As Integer
        Friend Sector As Integer
        Friend Type As NtfsFsStartType
        Friend Key As Long

        Friend Sub Write(ByVal writer As IO.BinaryWriter)
            writer.Write(Slab)
            writer.Write(Sector)
            writer.Write(CInt(Type))
            writer.Write(Key)
        End Sub

        Friend Shared Function Read(ByVal reader As IO.BinaryReader) As BlockEntry
            Dim entry As New BlockEntry()
            entry.Slab = reader.ReadInt32()
            entry.Sector = reader.ReadInt32()
            entry.Type = CType(reader.ReadInt32(), NtfsFsStartType)
            entry.Key = reader.ReadInt64()
            Return entry
        End Function
    End Class

    ''' <summary>
    ''' One SlabReferences count: Slab holds Votes references into MatchSlab.
    ''' </summary>
    Friend NotInheritable Class BlockRecord
        Friend Slab As Integer
        Friend MatchSlab As Integer
        Friend Votes As Long

        Friend Sub Write(ByVal writer As IO.BinaryWriter)
            writer.Write(Slab)
            writer.Write(MatchSlab)
            writer.Write(Votes)
        End Sub

        Friend Shared Function Read(ByVal reader As IO.BinaryReader) As BlockRecord
            Dim record As New BlockRecord()
            record.Slab = reader.ReadInt32()
            record.MatchSlab = reader.ReadInt32()
            record.Votes = reader.ReadInt64()
            Return record
        End Function
    End Class

End Module
