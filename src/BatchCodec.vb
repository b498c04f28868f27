''' <summary>
''' Slab metadata and votes that the deep scan gathers for ClusterBuilder.
''' </summary>
Friend Module BatchCodec

    Friend aam As New Dictionary(Of Integer, BatchState)
    Friend aaq As New Dictionary(Of Integer, Dictionary(Of Long, Dictionary(Of Integer, Dictionary(Of Integer, Long))))

    Friend NotInheritable Class BatchItem
        Friend Sub Write(ByVal writer As IO.BinaryWriter)
        End Sub

        Friend Shared Function Read(ByVal reader As IO.BinaryReader) As BatchItem
            Return New BatchItem()
        End Function
    End Class

    Friend NotInheritable Class BatchState
        Friend abn As Long = -1
        Friend abo As New Dictionary(Of Integer, Long)

        Friend Sub Write(ByVal writer As IO.BinaryWriter)
        End Sub

        Friend Shared Function Read(ByVal reader As IO.BinaryReader) As BatchState
            Return New BatchState()
        End Function
    End Class

End Module
