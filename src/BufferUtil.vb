Imports System.Runtime.InteropServices

''' <summary>
''' Buffer and number helpers shared by the scanners and the image writers.
''' </summary>
Friend Module BufferUtil

    ''' <summary>
    ''' True when every byte of the buffer is zero.
    ''' </summary>
    Friend Function IsAllZeros(ByVal data As Byte()) As Boolean
        For i As Integer = 0 To data.Length - 1
            If data(i) <> 0 Then
                Return False
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' The number with digit grouping, for example 1,048,576.
    ''' </summary>
    Friend Function CreateSeparatedNumber(ByVal value As Long) As String
        Return value.ToString("N0")
    End Function

    ''' <summary>
    ''' Copies the marshalled bytes of a sequential or explicit layout class to the start of the
    ''' buffer.
    ''' </summary>
    Friend Sub StructToBytes(ByVal source As Object, ByVal target As Byte())
        SectorModule.Copy(target, 0, CUInt(Marshal.SizeOf(source)), source)
    End Sub

End Module
