''' <summary>
''' A raw sector-by-sector image file of a volume.
''' </summary>
Friend NotInheritable Class RawImageWriter
    Inherits DiskHandle

    Private _sectorCount As Long

    Public Sub New(ByVal path As String, ByVal sectorCount As Long)
        MyBase.New(path, sectorCount * 512)
        _sectorCount = sectorCount
    End Sub

    Friend Overrides Function GetPath() As String
        Return _path
    End Function

    Friend Overrides Sub WriteBlock(ByVal offset As Long, ByVal data As Byte())
        SeekTo(offset * 512)
        WriteBuffer(data, 0, data.Length)
    End Sub

    ''' <summary>
    ''' Rows that hold nothing are never written, so the file is finished at the volume's full
    ''' length before it is closed.
    ''' </summary>
    Friend Overrides Sub Prepare()
        SeekAndSync(_sectorCount * 512)
        Close()
    End Sub

End Class
