''' <summary>
''' Slab metadata and votes that the deep scan gathers for ClusterBuilder.
''' </summary>
Friend Module BatchCodec

    ''' <summary>
    ''' Slab to its place (Place) and its votes for other slabs of the same space (Votes).
    ''' </summary>
    Friend SlabStates As New Dictionary(Of Integer, BatchState)
    ''' <summary>
    ''' Slab to the place of another slab relative to it (PackedFields: row and column offset,
    ''' kind, width), by the column the slab itself would have, to that slab and its votes.
    ''' </summary>
    Friend SlabLinks As New Dictionary(Of Integer, Dictionary(Of Long, Dictionary(Of Integer, Dictionary(Of Integer, Long))))

    ''' <summary>
    ''' One SlabLinks vote: if Slab is in column [Variant], Target lies at Tier from it.
    ''' </summary>
    Friend NotInheritable Class BatchItem
        Friend Slab As Integer
        Friend Tier As Long
        Friend [Variant] As Integer
        Friend Target As Integer
        Friend Votes As Long

        Friend Sub Write(ByVal writer As IO.BinaryWriter)
            writer.Write(Slab)
            writer.Write(Tier)
            writer.Write([Variant])
            writer.Write(Target)
            writer.Write(Votes)
        End Sub

        Friend Shared Function Read(ByVal reader As IO.BinaryReader) As BatchItem
            Dim item As New BatchItem()
            item.Slab = reader.ReadInt32()
            item.Tier = reader.ReadInt64()
            item.Variant = reader.ReadInt32()
            item.Target = reader.ReadInt32()
            item.Votes = reader.ReadInt64()
            Return item
        End Function
    End Class

    ''' <summary>
    ''' Place is the PackedFields place (row, kind, space, column, width), -1 when unknown; Votes
    ''' maps slabs of the same space to votes.
    ''' </summary>
    Friend NotInheritable Class BatchState
        Friend Place As Long = -1
        Friend Votes As New Dictionary(Of Integer, Long)

        Friend Sub Write(ByVal writer As IO.BinaryWriter)
            writer.Write(Place)
            writer.Write(Votes.Count)
            For Each pair As KeyValuePair(Of Integer, Long) In Votes
                writer.Write(pair.Key)
                writer.Write(pair.Value)
            Next
        End Sub

        Friend Shared Function Read(ByVal reader As IO.BinaryReader) As BatchState
            Dim state As New BatchState()
            state.Place = reader.ReadInt64()
            Dim count As Integer = reader.ReadInt32()
            For i As Integer = 0 To count - 1
                Dim key As Integer = reader.ReadInt32()
                state.Votes.Add(key, reader.ReadInt64())
            Next
            Return state
        End Function
    End Class

End Module
