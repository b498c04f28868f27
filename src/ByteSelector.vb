''' <summary>
''' Picks one byte from a parsed record, and builds and formats that record from a comma-separated
''' line. SelectByte returns the low byte of Sequence only when value is 190, 194 or 231 and Mode is
''' 0, and reports this through usedSequence. In every other case it returns the low byte of Index.
''' ParsedRecord reads five fields and ToString writes them back in the same order.
''' </summary>
Module ByteSelector
   Friend Function SelectByte(ByVal value As Byte, ByVal record As ParsedRecord, ByRef usedSequence As Boolean) As Byte
      Select Case value
         Case 190, 194, 231
            If record.Mode = 0 Then
               usedSequence = True
               Return CByte(CLng(record.Sequence) And 255L)
            End If
      End Select
      usedSequence = False
      Return CByte(record.Index And 255)
   End Function

   Friend NotInheritable Class ParsedRecord
      Friend Index As Integer
      Friend Width As Integer
      Friend Sequence As ULong
      Friend Mode As Integer
      Friend Enabled As Boolean

      Public Sub New()
      End Sub

      Public Sub New(ByVal line As String)
         Dim parts As String() = Split(line, ",")
         Index = CInt(parts(0))
         Width = CInt(parts(1))
         Sequence = CULng(parts(2))
         Mode = CInt(parts(3))
         Enabled = CDbl(parts(4)) <> 0
      End Sub

      Public Overrides Function ToString() As String
         Return CStr(Index) & "," & CStr(Width) & "," & CStr(Sequence) & "," & CStr(Mode) & "," & IIf(Enabled, "1", "0").ToString()
      End Function
   End Class
End Module
