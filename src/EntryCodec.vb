''' <summary>
''' Scan state shared by the fast and the deep scan.
''' </summary>
Friend Module EntryCodec

    ''' <summary>
    ''' The sources the user checked, and their count.
    ''' </summary>
    Friend ago As Sources.Context() = New Sources.Context() {}
    Friend agp As Integer = 0

    Friend ags As New Dictionary(Of Long, Long)
    Friend agm As New Dictionary(Of Integer, Dictionary(Of Integer, Long))
    Friend agl As New Dictionary(Of Integer, List(Of Integer))
    Friend agj As New Dictionary(Of Integer, List(Of Fingerprints.Fingerprint))

    Friend Enum NtfsFsStartType
        Mft
    End Enum

    Friend NotInheritable Class ScanBuffer
        Friend ahl As Byte()
        Friend ahm As List(Of BufferUtil.ItemSet(Of Integer))
    End Class

    Friend NotInheritable Class BlockEntry
        Friend Sub Write(ByVal writer As IO.BinaryWriter)
        End Sub

        Friend Shared Function Read(ByVal reader As IO.BinaryReader) As BlockEntry
            Return New BlockEntry()
        End Function
    End Class

    Friend NotInheritable Class BlockRecord
        Friend Sub Write(ByVal writer As IO.BinaryWriter)
        End Sub

        Friend Shared Function Read(ByVal reader As IO.BinaryReader) As BlockRecord
            Return New BlockRecord()
        End Function
    End Class

End Module
