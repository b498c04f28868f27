' Computes a CRC checksum over a byte array using a reflected, table-driven algorithm plugged into
' HashAlgorithm. ComputeCrc32 builds the algorithm with its own polynomial, and the parameterless
' constructor uses a different one. Initialize resets the running value to all ones and rebuilds
' the 256-entry table. HashCore then folds in each byte, and HashFinal returns the complemented
' result.
Imports System.Security.Cryptography

Module Crc32Helper
   Friend Function ComputeCrc32(ByVal data As Byte()) As UInteger
      Dim crc As New Crc32Algorithm(&H82F63B78)
      Dim hash As Byte() = crc.ComputeHash(data)
      ' HashFinal wrote the complemented value with GetBytes, so reading it back with the same
      ' byte order gives the same 32 bits as an unsigned number.
      Return BitConverter.ToUInt32(hash, 0)
   End Function

   Friend NotInheritable Class Crc32Algorithm
      Inherits HashAlgorithm

      Private _table As Integer()
      Private _crc As Integer = -1
      Private _polynomial As Integer

      Public Sub New()
         HashSizeValue = 32
         _polynomial = &HEDB88320
         Initialize()
      End Sub

      Public Sub New(ByVal polynomial As Integer)
         HashSizeValue = 32
         _polynomial = polynomial
         Initialize()
      End Sub

      Protected Overrides Sub HashCore(ByVal array As Byte(), ByVal ibStart As Integer, ByVal cbSize As Integer)
         For i As Integer = 0 To cbSize - 1
            ' The low byte of the running CRC XOR the input byte always falls in 0..255, so it is
            ' a valid table index.
            Dim index As Integer = (_crc And 255) Xor array(ibStart + i)
            ' This is a logical right shift by 8 on a signed Integer. Clearing the low byte makes
            ' the division by 256 exact, and masking with &HFFFFFF drops the sign bits that the
            ' division carries down.
            _crc = ((_crc And &HFFFFFF00) \ 256) And &HFFFFFF
            _crc = _crc Xor _table(index)
         Next
      End Sub

      Protected Overrides Function HashFinal() As Byte()
         Return BitConverter.GetBytes(Not _crc)
      End Function

      Public Overrides Sub Initialize()
         _crc = -1
         _table = BuildTable(_polynomial)
      End Sub

      Private Shared Function BuildTable(ByVal polynomial As Integer) As Integer()
         Dim table(255) As Integer
         For i As Integer = 0 To 255
            Dim value As Integer = i
            For bit As Integer = 0 To 7
               If (value And 1) = 1 Then
                  ' This is a logical right shift by 1. Clearing bit 0 makes the division exact,
                  ' and the &H7FFFFFFF mask clears the sign bit that a negative value would keep.
                  value = Convert.ToInt32(((value And &HFFFFFFFE) \ 2L) And &H7FFFFFFFL)
                  value = value Xor polynomial
               Else
                  value = Convert.ToInt32(((value And &HFFFFFFFE) \ 2L) And &H7FFFFFFFL)
               End If
            Next
            table(i) = value
         Next
         Return table
      End Function
   End Class
End Module
