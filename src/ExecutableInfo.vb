Namespace ExecutableInfo

    ''' <summary>
    ''' A volume opened as \\.\X:, read through its backing object m_backing.
    ''' </summary>
    Friend Class ExecutableItem
        Inherits Sources.Context

        ''' <summary>
        ''' Reads the volume through the owner's handle.
        ''' </summary>
        Friend NotInheritable Class VolumeBacking
            ''' <summary>
            ''' Every call the backing receives goes back to this owner, so the backing holds no
            ''' state of its own beyond this reference.
            ''' </summary>
            Private ReadOnly _owner As ExecutableItem

            Friend Sub New(ByVal owner As ExecutableItem)
                _owner = owner
            End Sub

            Friend Function Description() As String
                Return _owner.m_groupDescription
            End Function

            Friend Function ReadSector(ByVal position As Long, ByRef sector As SectorModule.Sector) As Boolean
                Return _owner.ReadSector(position, sector)
            End Function

            ''' <summary>
            ''' Treats the owner's DiskSize as a count of 512-byte sectors, e.g. 1000 sectors give
            ''' 512000 bytes.
            ''' </summary>
            Friend Function ByteSize() As Long
                Return _owner.DiskSize() * 512
            End Function
        End Class

        Protected m_backing As VolumeBacking = Nothing
        Private m_letter As String = String.Empty

        ''' <summary>
        ''' With this constructor m_backing stays Nothing, so the size reads 0, the description is
        ''' empty and every read fails.
        ''' </summary>
        Public Sub New()
        End Sub

        ''' <summary>
        ''' The letter must be set before OpenDevice, because DisplayPath is built from it: "E"
        ''' gives \\.\E:. The backing is created only after the device is opened.
        ''' </summary>
        Friend Sub New(ByVal driveLetter As String)
            m_letter = driveLetter
            OpenDevice(DisplayPath, "Volume: ")
            m_backing = New VolumeBacking(Me)
        End Sub

        ''' <summary>
        ''' Calls MyBase rather than TryReadSector, because this class's override routes through
        ''' TryReadValue and the backing back to here, which would recurse without end.
        ''' </summary>
        Private Function ReadSector(ByVal position As Long, ByRef sector As SectorModule.Sector) As Boolean
            Return MyBase.TryReadSector(position, sector)
        End Function

        Friend Overrides ReadOnly Property DisplayPath As String
            Get
                Return "\\.\" & m_letter & ":"
            End Get
        End Property

        Friend Overrides ReadOnly Property GetDisplayName As String
            Get
                Return DisplayPath
            End Get
        End Property

        Friend Overrides ReadOnly Property GetDescription As String
            Get
                If m_backing Is Nothing Then
                    Return String.Empty
                End If
                Return m_backing.Description()
            End Get
        End Property

        Friend Overrides ReadOnly Property GetKind As Sources.DiskType
            Get
                Return Sources.DiskType.Volume
            End Get
        End Property

        Friend Overridable ReadOnly Property SizeDisplay As String
            Get
                Return BufferUtil.CreateSeparatedNumber(GetSize)
            End Get
        End Property

        Friend Overridable ReadOnly Property Category As Sources.ColumnType
            Get
                Return GetStatus
            End Get
        End Property

        ''' <summary>
        ''' Size in bytes; LengthInSectors divides it back by 512.
        ''' </summary>
        Friend Overridable ReadOnly Property GetSize As Long
            Get
                If m_backing Is Nothing Then
                    Return 0
                End If
                Return m_backing.ByteSize()
            End Get
        End Property

        ''' <summary>
        ''' With no backing the caller still gets a fresh empty sector, never a stale one, along
        ''' with False.
        ''' </summary>
        Friend Overridable Function TryReadValue(ByVal position As Long, ByRef sector As SectorModule.Sector) As Boolean
            If m_backing Is Nothing Then
                sector = New SectorModule.Sector()
                Return False
            End If
            Return m_backing.ReadSector(position, sector)
        End Function

        Friend Overrides Function TryReadSector(ByVal sector As Long, ByRef buffer As SectorModule.Sector) As Boolean
            Return TryReadValue(sector, buffer)
        End Function

        ''' <summary>
        ''' Integer division, so 512000 bytes give 1000 sectors and any remainder under 512 bytes is
        ''' dropped.
        ''' </summary>
        Friend Overrides Function LengthInSectors() As Long
            Return GetSize \ 512
        End Function

        ''' <summary>
        ''' The path and size columns are added before the base class fills in its own, so the size
        ''' is the first sub-item.
        ''' </summary>
        Friend Overridable Sub FillListViewItem(ByVal item As ListViewItem, ByVal view As ListView)
            item.Text = DisplayPath
            item.SubItems.Add(SizeDisplay)
            MyBase.FillListItem(item, view)
        End Sub

        ''' <summary>
        ''' Routes the base call through the overridable FillListViewItem, so a subclass can change
        ''' the row by overriding that method alone.
        ''' </summary>
        Friend Overrides Sub FillListItem(ByVal item As ListViewItem, ByVal list As ListView)
            FillListViewItem(item, list)
        End Sub

    End Class

End Namespace
