''' <summary>
''' Helpers for walking a separator-delimited string with 1-based VB string functions, adding a
''' trailing separator once, scaling a byte count to a unit and checking for a non-empty string.
''' </summary>
Module StringUtils

    Structure ParsedRow
        Dim Part1, Part2, Part3, Part4, Part5, Part6 As String
    End Structure

    ''' <summary>
    ''' start is 1-based. The return value is where the next field begins, or Len(text) + 1 once no
    ''' separator remains. Example: "ab;cd" with ";" from 1 gives "ab" and 4, then "cd" and 6.
    ''' </summary>
    Function FindNextField(ByRef text As String, ByRef field As String, ByRef separator As String, ByVal start As Int64) As Int64
        Dim found As Int64

        found = InStr(CInt(start), text, separator) ' search for name starting at start
        If found > 0 Then
            field = Mid(text, start, found - start) ' extract name from string
            Return (found + Len(separator))
        Else
            field = Right(text, Len(text) - start + 1) ' name does end with string end
            Return (Len(text) + 1)
        End If
    End Function

    Function AppendSeparatorIfMissing(ByVal text As String) As String
        Return (IIf(Right(text, 1) = StringTable.GetString(-1707701519), text, text & StringTable.GetString(-1707701519)))
    End Function

    Function FormatByteSize(ByVal size As Double) As String

        ' Each larger unit starts at ten of that unit, so 20480 is shown divided by 1024.
        If size < 10240 Then
            Return size.ToString(StringTable.GetString(-1707696368)) & StringTable.GetString(-1707696369)

        ElseIf size < 10485760 Then
            Return (size / 1024).ToString(StringTable.GetString(-1707696378)) & StringTable.GetString(-1707696323)
        ElseIf size < 10737418240 Then
            Return (size / 1024 / 1024).ToString(StringTable.GetString(-1707696378)) & StringTable.GetString(-1707696341)
        Else
            Return (size / 1024 / 1024 / 1024).ToString(StringTable.GetString(-1707696378)) & StringTable.GetString(-1707696351)
        End If
    End Function

    Function HasContent(ByVal text As String) As Boolean
        If text Is Nothing OrElse text.Length <= 0 Then
            Return False
        End If
        Return True
    End Function

End Module
