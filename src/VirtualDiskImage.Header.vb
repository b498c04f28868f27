Partial Friend NotInheritable Class VirtualDiskImage

    Friend Overrides Sub Prepare()
        Close()
    End Sub

End Class
