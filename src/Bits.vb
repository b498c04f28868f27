''' <summary>
''' Packs a frame entry: the child index in the high bits and the 256 MiB slab number in the low
''' 20 bits, so adding k to an entry reaches slab + k on the same child.
''' </summary>
Friend Module Bits

    Private Const SlabBits As Integer = 20
    Private Const SlabMask As Integer = (1 << SlabBits) - 1

    Friend Function Pack(ByVal childIndex As Integer, ByVal slot As Long) As Integer
        Return (childIndex << SlabBits) Or CInt(slot And SlabMask)
    End Function

    Friend Sub Unpack(ByVal entry As Integer, ByRef childIndex As Integer, ByRef slot As Long)
        childIndex = entry >> SlabBits
        slot = entry And SlabMask
    End Sub

End Module
