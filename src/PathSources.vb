Namespace PathSources

    ''' <summary>
    ''' A physical drive, opened read-only as \\.\PhysicalDriveN. The constructor throws when the
    ''' drive cannot be opened.
    ''' </summary>
    Friend NotInheritable Class FileDataSource
        Inherits Sources.Context

        Private m_driveNumber As String = String.Empty

        Friend Sub New(ByVal driveNumber As String)
            m_driveNumber = driveNumber
            OpenDevice(GetDisplayName, "Drive: ")
        End Sub

        ''' <summary>
        ''' The drive number, which identifies the drive when GetSerial() has nothing.
        ''' </summary>
        Friend Function GetDriveNumber() As String
            Return m_driveNumber
        End Function

        Friend Overrides ReadOnly Property GetDisplayName As String
            Get
                Return "\\.\PhysicalDrive" & m_driveNumber
            End Get
        End Property

        ''' <summary>
        ''' Model column, then the size in bytes, then the base columns.
        ''' </summary>
        Friend Overrides Sub FillListItem(ByVal item As ListViewItem, ByVal list As ListView)
            item.Text = GetDisplayName
            item.SubItems.Add(BufferUtil.CreateSeparatedNumber(DiskSize() * 512))
            MyBase.FillListItem(item, list)
        End Sub

    End Class

End Namespace
