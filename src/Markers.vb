''' <summary>
''' Stand-in sources for disks that are not there.
''' </summary>
Friend Module Markers

    ''' <summary>
    ''' The source of an empty path.
    ''' </summary>
    Friend ReadOnly EmptySource As Sources.Context = New DiskCatalog(String.Empty)

    ''' <summary>
    ''' A pool member whose disk is not among the checked ones. It has no handle, so every read
    ''' fails, and segments over it count as missing.
    ''' </summary>
    Friend NotInheritable Class DiskCatalog
        Inherits Sources.Context

        Private ReadOnly m_identifier As String

        Friend Sub New(ByVal identifier As String)
            m_identifier = identifier
            m_groupDescription = "Missing disk " & identifier
        End Sub

        Friend Shared Function Create(ByVal name As String) As DiskCatalog
            Return New DiskCatalog(name)
        End Function

        ''' <summary>
        ''' The member's identifier from the pool metadata (its disk GUID when known).
        ''' </summary>
        Friend Function GetIdentifier() As String
            Return m_identifier
        End Function

        Friend Overrides Function GetSerial() As String
            Return String.Empty
        End Function

        Friend Overrides ReadOnly Property GetDescription As String
            Get
                Return "Missing"
            End Get
        End Property

        Friend Overrides ReadOnly Property GetKind As Sources.DiskType
            Get
                Return Sources.DiskType.Missing
            End Get
        End Property

    End Class

End Module
