''' <summary>
''' Keeps one shared ExtentMapper that stores symbol entries keyed by start offset; its lookup
''' returns -1 for any offset.
''' </summary>
Module ExtentHelper
   Friend Instance As New ExtentMapper()

   Friend NotInheritable Class ExtentMapper
      Friend Function AddExtent(ByVal start As Long, ByVal extents As SortedDictionary(Of Long, ImageParser.SymbolEntry), ByVal count As Integer, ByRef used As HashSet(Of Long)) As Boolean
         ' Indexer assignment replaces any entry already stored at this start instead of throwing,
         ' as Add would on a duplicate key.
         extents(start) = New ImageParser.SymbolEntry With {.Start = start, .[End] = -1L}
         Return False
      End Function

      Friend Function FindExtent(ByVal offset As Long, ByVal count As Integer) As Long
         Return -1L
      End Function
   End Class
End Module
