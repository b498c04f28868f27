Imports Sources

Friend Module RowFactory

    ''' <summary>
    ''' A list row with an optional label and no path or size of its own
    ''' </summary>
    Friend NotInheritable Class BlankRowItem
        Inherits ExecutableInfo.ExecutableItem

        Protected Label As String
        Private _kind As ColumnType = ColumnType.Other

        Public Sub New(ByVal kind As ColumnType, Optional ByVal caption As String = "")
            _kind = kind
            Label = caption
        End Sub

        ''' <summary>
        ''' The size column stays blank even when a backing source gives GetSize a non-zero length.
        ''' </summary>
        Friend Overrides ReadOnly Property SizeDisplay As String
            Get
                Return String.Empty
            End Get
        End Property

        ''' <summary>
        ''' The caption is applied after the base fill, so a non-empty caption becomes the row's
        ''' final text, while an empty one leaves the text as the base fill set it.
        ''' </summary>
        Friend Overrides Sub FillListViewItem(ByVal item As ListViewItem, ByVal view As ListView)
            MyBase.FillListViewItem(item, view)
            If Label <> String.Empty Then
                item.Text = Label
            End If
        End Sub

        Friend Overrides ReadOnly Property Category As ColumnType
            Get
                Return _kind
            End Get
        End Property

        Friend Overrides ReadOnly Property GetDescription As String
            Get
                ' With no backing source, the row has an empty description, reads fail and its
                ' size is 0.
                If m_backing Is Nothing Then
                    Return String.Empty
                End If
                Return m_backing.Description()
            End Get
        End Property

        Friend Overrides Function TryReadValue(ByVal position As Long, ByRef sector As SectorModule.Sector) As Boolean
            ' Without a backing source, the read fails, and the ByRef sector is still set to the
            ' shared sector so callers never receive Nothing.
            If m_backing Is Nothing Then
                sector = SectorModule.SharedSector
                Return False
            End If
            ' With a backing source, the sector and the success flag come straight from it.
            Return m_backing.ReadSector(position, sector)
        End Function

        Friend Overrides ReadOnly Property GetSize As Long
            Get
                If m_backing Is Nothing Then
                    Return 0
                End If
                Return m_backing.ByteSize()
            End Get
        End Property

        Friend Overrides ReadOnly Property DisplayPath As String
            Get
                Return String.Empty
            End Get
        End Property

    End Class

End Module
