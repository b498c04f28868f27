''' <summary>
''' Layout kinds and the references the disk search works through.
''' </summary>
Friend Module LayoutTypes

    ''' <summary>
    ''' The layout of a space. The values fit in four bits (PackedFields) and are the indexes of
    ''' the layout guess in RecoveryScanner.
    ''' </summary>
    Friend Enum BoundKind As Byte
        Unknown = 0
        Simple = 1
        Mirror = 2
        Mirror3 = 3
        Parity = 4
    End Enum

    ''' <summary>
    ''' A parity row with a missing member: the frame's index and the row's key in its groups.
    ''' </summary>
    Friend NotInheritable Class GroupRef
        Friend FrameIndex As Integer
        Friend GroupKey As Integer
        Friend MissingCount As Integer
        Friend ColumnIndex As Integer
        Friend Width As Integer
        Friend IsParity As Boolean
        Friend IsChecked As Boolean

        Public Sub New(ByVal frameIndex As Integer, ByVal groupKey As Integer, ByVal missingCount As Integer, ByVal columnIndex As Integer, ByVal width As Integer, ByVal isParity As Boolean, ByVal isChecked As Boolean)
            Me.FrameIndex = frameIndex
            Me.GroupKey = groupKey
            Me.MissingCount = missingCount
            Me.ColumnIndex = columnIndex
            Me.Width = width
            Me.IsParity = isParity
            Me.IsChecked = isChecked
        End Sub
    End Class

    ''' <summary>
    ''' A mirror copy whose partner is missing. FirstRef is the present copy's entry and SecondRef
    ''' the missing one's (kind 1); without a present copy FirstRef is -1 and SecondRef and ThirdRef
    ''' are the two entries to compare (kind 2).
    ''' </summary>
    Friend NotInheritable Class PairRef
        Friend FrameIndex As Integer
        Friend FirstRef As Integer
        Friend SecondRef As Integer
        Friend ThirdRef As Integer

        Public Sub New(ByVal frameIndex As Integer, ByVal firstRef As Integer, ByVal secondRef As Integer, ByVal thirdRef As Integer)
            Me.FrameIndex = frameIndex
            Me.FirstRef = firstRef
            Me.SecondRef = secondRef
            Me.ThirdRef = thirdRef
        End Sub

        Friend Function GetKind() As Integer
            If FirstRef >= 0 Then
                Return 1
            End If
            Return 2
        End Function
    End Class

End Module
