Namespace Global.Sources

    ''' <summary>
    ''' What kind of device a source is.
    ''' </summary>
    Friend Enum DiskType
        Physical
        Volume
        Vhd
        Missing
    End Enum

    ''' <summary>
    ''' The category of a disk-list row.
    ''' </summary>
    Friend Enum ColumnType
        Other
        Ntfs
    End Enum

    ''' <summary>
    ''' Base of every disk source. A subclass opens m_hGroupHandle through NativeMethods and calls
    ''' Identify; all reads go through that handle. Sector numbers count 512-byte sectors.
    ''' </summary>
    Friend MustInherit Class Context
        Implements IDisposable

        ''' <summary>
        ''' The container format of a source.
        ''' </summary>
        Friend Enum ChildKind
            Raw
            Vhd
        End Enum

        ''' <summary>
        ''' The fourth attribute of a Segment in the exported XML.
        ''' </summary>
        Friend NotInheritable Class SourceTag
            Friend Kind As Integer
        End Class

        Protected m_hGroupHandle As UInteger = UInteger.MaxValue
        Protected m_groupDescription As String = String.Empty
        Private m_byteSize As Long = 0
        Private ReadOnly m_readLock As New Object()

        ''' <summary>
        ''' Opens a device read-only, names it with the prefix and reads its size; throws when it
        ''' cannot be opened.
        ''' </summary>
        Protected Sub OpenDevice(ByVal devicePath As String, ByVal prefix As String)
            m_hGroupHandle = StorageSpacesRecovery.NativeMethods.CreateFile(devicePath, &H80000000, 3, IntPtr.Zero, 3, 0, IntPtr.Zero)
            If m_hGroupHandle = UInteger.MaxValue Then
                Throw New Exception("Unable to open " & devicePath)
            End If
            m_groupDescription = prefix & devicePath
            Identify()
        End Sub

        ''' <summary>
        ''' Reads the size of the opened source.
        ''' </summary>
        Protected Sub Identify()
            Dim highPtr As IntPtr = Runtime.InteropServices.Marshal.AllocHGlobal(4)
            Try
                Runtime.InteropServices.Marshal.WriteInt32(highPtr, 0)
                Dim low As UInteger = StorageSpacesRecovery.NativeMethods.GetFileSize(m_hGroupHandle, highPtr)
                Dim high As UInteger = CUInt(Runtime.InteropServices.Marshal.ReadInt32(highPtr))
                m_byteSize = 4294967296L * high + low
            Finally
                Runtime.InteropServices.Marshal.FreeHGlobal(highPtr)
            End Try
        End Sub

        ''' <summary>
        ''' Reads count bytes at byte position into buffer from index start. False when the handle
        ''' is closed or fewer bytes could be read.
        ''' </summary>
        Protected Function ReadAt(ByVal position As Long, ByVal buffer As Byte(), ByVal start As Integer, ByVal count As Integer) As Boolean
            If m_hGroupHandle = UInteger.MaxValue Or position < 0 Then
                Return False
            End If
            SyncLock m_readLock
                Dim high As UInteger = CUInt(position \ 4294967296L)
                Dim low As UInteger = CUInt(position Mod 4294967296L)
                StorageSpacesRecovery.NativeMethods.SetFilePointer(m_hGroupHandle, low, high, StorageSpacesRecovery.NativeMethods.MoveMethod.FileBegin)
                Dim data(count - 1) As Byte
                Dim read As Integer = 0
                If Not StorageSpacesRecovery.NativeMethods.ReadFile(m_hGroupHandle, data, count, read, IntPtr.Zero) Then
                    Return False
                End If
                Array.Copy(data, 0, buffer, start, read)
                Return read = count
            End SyncLock
        End Function

        ''' <summary>
        ''' Reads one sector into a new Sector, so readers on other threads never share the
        ''' buffer. A failed read gives a zeroed sector and False.
        ''' </summary>
        Friend Overridable Function TryReadSector(ByVal sector As Long, ByRef buffer As StorageSpacesRecovery.SectorModule.Sector) As Boolean
            Dim result As New StorageSpacesRecovery.SectorModule.Sector()
            buffer = result
            Return ReadAt(sector * 512, result.Bytes, 0, 512)
        End Function

        ''' <summary>
        ''' Returns byteCount bytes from byteOffset within the sector, in buffer when one is given.
        ''' Bytes that cannot be read stay zero.
        ''' </summary>
        Friend Function ReadSectorBytes(ByVal sector As Long, ByVal byteOffset As Integer, ByVal byteCount As Integer, ByVal buffer As Byte()) As Byte()
            If buffer Is Nothing Then
                ReDim buffer(byteCount - 1)
            End If
            ReadAt(sector * 512 + byteOffset, buffer, 0, byteCount)
            Return buffer
        End Function

        ''' <summary>
        ''' Fills buffer with sectorCount sectors from sector on.
        ''' </summary>
        Friend Sub ReadBytes(ByVal sector As Long, ByVal sectorCount As Integer, ByVal buffer As Byte())
            ReadAt(sector * 512, buffer, 0, sectorCount * 512)
        End Sub

        ''' <summary>
        ''' Length in 512-byte sectors.
        ''' </summary>
        Friend Function DiskSize() As Long
            Return m_byteSize \ 512
        End Function

        Friend Overridable Function LengthInSectors() As Long
            Return DiskSize()
        End Function

        ''' <summary>
        ''' Length in bytes.
        ''' </summary>
        Friend ReadOnly Property LengthInBytes As Long
            Get
                Return LengthInSectors() * 512
            End Get
        End Property

        ''' <summary>
        ''' The device path or file name, which LayoutXml.ParseSource reads back.
        ''' </summary>
        Friend ReadOnly Property SourcePath As String
            Get
                Return GetDisplayName
            End Get
        End Property

        ''' <summary>
        ''' The stable identity used in Segment signatures; empty when unknown.
        ''' </summary>
        Friend Overridable Function GetSerial() As String
            Return GetDescription
        End Function

        Friend Function GetTag() As SourceTag
            Dim tag As New SourceTag()
            tag.Kind = CInt(GetKind)
            Return tag
        End Function

        Friend Overridable ReadOnly Property GetDisplayName As String
            Get
                Return m_groupDescription
            End Get
        End Property

        Friend Overridable ReadOnly Property GetDescription As String
            Get
                Return m_groupDescription
            End Get
        End Property

        Friend Overridable ReadOnly Property DisplayPath As String
            Get
                Return GetDisplayName
            End Get
        End Property

        Friend Overridable ReadOnly Property GetKind As DiskType
            Get
                Return DiskType.Physical
            End Get
        End Property

        Friend Overridable ReadOnly Property GetFormat As ChildKind
            Get
                Return ChildKind.Raw
            End Get
        End Property

        Friend Overridable ReadOnly Property GetRevision As Integer
            Get
                Return 0
            End Get
        End Property

        Friend Overridable ReadOnly Property GetStatus As ColumnType
            Get
                Return ColumnType.Other
            End Get
        End Property

        ''' <summary>
        ''' Adds the interface column after the columns the subclass filled, and ties the row to
        ''' this source through its Tag.
        ''' </summary>
        Friend Overridable Sub FillListItem(ByVal item As ListViewItem, ByVal list As ListView)
            Select Case GetKind
                Case DiskType.Physical
                    item.SubItems.Add("Physical drive")
                Case DiskType.Volume
                    item.SubItems.Add("Volume")
                Case DiskType.Vhd
                    item.SubItems.Add("Disk image")
                Case Else
                    item.SubItems.Add("Missing")
            End Select
            item.Tag = Me
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            If m_hGroupHandle <> UInteger.MaxValue Then
                StorageSpacesRecovery.NativeMethods.CloseHandle(m_hGroupHandle)
                m_hGroupHandle = UInteger.MaxValue
            End If
        End Sub

    End Class

End Namespace
