Partial Friend Module ByteSwap

    ''' <summary>
    ''' The byte order of stored values.
    ''' </summary>
    Friend Enum ByteOrder
        BigEndian
        LittleEndian
    End Enum

End Module
