''' <summary>
''' Returns pseudo-random Longs by scaling NextDouble. For positive max, NextLongBelow gives 0
''' through max − 1, and NextLongInRange shifts that range to start at min.
''' </summary>
Module RandomHelper
   Private _random As New Random()

   Friend Function NextLongBelow(ByVal max As Long) As Long
      Return CLng(Math.Floor(max * _random.NextDouble()))
   End Function

   Friend Function NextLongInRange(ByVal min As Long, ByVal max As Long) As Long
      Return NextLongBelow(max - min) + min
   End Function
End Module
