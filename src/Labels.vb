''' <summary>
''' Addresses the program opens.
''' </summary>
Friend Module Labels

    Friend Const OrderPageNoKeyURL As String = "https://order.example/storage-spaces-recovery"

End Module
