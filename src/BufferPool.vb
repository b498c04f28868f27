''' <summary>
''' Lends the 256 MiB slab buffer, kept between scans so it is allocated once.
''' </summary>
Friend Module BufferPool

    Private Const SlabBytes As Integer = 268435456
    Private ReadOnly _free As New Stack(Of Byte())

    Friend Function Rent() As Byte()
        SyncLock _free
            If _free.Count > 0 Then
                Return _free.Pop()
            End If
        End SyncLock
        Return New Byte(SlabBytes - 1) {}
    End Function

    Friend Sub Release(ByVal buffer As Byte())
        SyncLock _free
            _free.Push(buffer)
        End SyncLock
    End Sub

End Module
