' Reverses the byte order of signed and unsigned 16-, 32- and 64-bit integers, and
' ByteOrderConverter applies those reversals only when it is built with ByteOrder.LittleEndian.
' Five of the Swap functions take the bytes from BitConverter, copy them back to front into a new
' array and rebuild the value, so the result does not depend on the machine's own byte order.
' SwapUInt32 extracts its bytes arithmetically instead. Swapping twice returns the original value.
Partial Friend Module ByteSwap

    ''' <summary>
    ''' 4バイト符号付き整数の上下のバイトを入れ替える
    ''' </summary>
    Friend Function SwapInt32(ByVal value As Integer) As Integer

        Dim source() As Byte = BitConverter.GetBytes(value)
        Dim swapped(3) As Byte

        ' Reversing the array reverses the value whatever order GetBytes produced, so &H01020304
        ' becomes &H04030201.
        swapped(0) = source(3)
        swapped(1) = source(2)
        swapped(2) = source(1)
        swapped(3) = source(0)

        Return BitConverter.ToInt32(swapped, 0)

    End Function

    ''' <summary>
    ''' 8バイト符号無し整数の上下のバイトを入れ替える
    ''' </summary>
    Friend Function SwapUInt64(ByVal value As ULong) As ULong

        Dim source() As Byte = BitConverter.GetBytes(value)
        Dim swapped(7) As Byte

        ' Index i takes index 7 - i, so &H0102030405060708 comes back as &H0807060504030201.
        swapped(0) = source(7)
        swapped(1) = source(6)
        swapped(2) = source(5)
        swapped(3) = source(4)
        swapped(4) = source(3)
        swapped(5) = source(2)
        swapped(6) = source(1)
        swapped(7) = source(0)

        Return BitConverter.ToUInt64(swapped, 0)

    End Function

    ''' <summary>
    ''' 8バイト符号付き整数の上下のバイトを入れ替える
    ''' </summary>
    Friend Function SwapInt64(ByVal value As Long) As Long

        Dim source() As Byte = BitConverter.GetBytes(value)
        Dim swapped(7) As Byte

        swapped(0) = source(7)
        swapped(1) = source(6)
        swapped(2) = source(5)
        swapped(3) = source(4)
        swapped(4) = source(3)
        swapped(5) = source(2)
        swapped(6) = source(1)
        swapped(7) = source(0)

        Return BitConverter.ToInt64(swapped, 0)

    End Function

    ''' <summary>
    ''' 4バイト符号無し整数の上下のバイトを入れ替える
    ''' </summary>
    Friend Function SwapUInt32(ByVal value As UInteger) As UInteger

        'CDbl に変換してから UInteger にする必要がある

        Dim byte0 As Byte = CByte(value \ &H1% Mod &H100%)
        ' Each byteN is (value \ 256^N) Mod 256, because \ binds tighter than Mod; for &H12345678,
        ' byte0 to byte3 are &H78, &H56, &H34 and &H12.
        Dim byte1 As Byte = CByte(value \ &H100% Mod &H100%)
        Dim byte2 As Byte = CByte(value \ &H10000 Mod &H100%)
        Dim byte3 As Byte = CByte(value \ &H1000000 Mod &H100%)

        ' The bytes are weighted in reverse order and summed as Double, which holds the full
        ' UInteger range, whereas the Integer product &H80 * &H1000000 would overflow; the example
        ' yields &H78563412.
        Return CUInt(byte0 * CDbl(&H1000000) + byte1 * CDbl(&H10000) + _
                byte2 * CDbl(&H100) + byte3 * CDbl(&H1%))

    End Function

    ''' <summary>
    ''' 2バイト符号無し整数の上下のバイトを入れ替える
    ''' </summary>
    Friend Function SwapUInt16(ByVal value As UInt16) As UInt16

        Dim source() As Byte = BitConverter.GetBytes(value)
        Dim swapped(1) As Byte

        swapped(0) = source(1)
        swapped(1) = source(0)

        Return BitConverter.ToUInt16(swapped, 0)

    End Function

    ''' <summary>
    ''' 2バイト符号付き整数の上下のバイトを入れ替える
    ''' </summary>
    Friend Function SwapInt16(ByVal value As Int16) As Int16

        Dim source() As Byte = BitConverter.GetBytes(value)
        Dim swapped(1) As Byte

        ' &H8001 (-32767) becomes &H0180 (384), because the sign follows whichever byte ends up on
        ' top.
        swapped(0) = source(1)
        swapped(1) = source(0)

        Return BitConverter.ToInt16(swapped, 0)

    End Function

    ''' <summary>
    ''' プログラム上で Little-Endian を決定し、環境に関係なく
    ''' 値の上下のバイトを入れ替えられるようにする
    ''' </summary>
    Friend NotInheritable Class ByteOrderConverter

        ''' <summary>
        ''' The order is only set here, so one instance always converts the same way.
        ''' </summary>
        Sub New(ByVal order As ByteOrder)
            _order = order
        End Sub

        Private _order As ByteOrder

        Friend Function ConvertInt32(ByVal value As Int32) As Int32
            ' Only ByteOrder.LittleEndian triggers a swap; any other order passes the value
            ' through unchanged, and the other Convert methods follow the same rule.
            If _order = ByteOrder.LittleEndian Then Return SwapInt32(value)
            Return value
        End Function

        Friend Function ConvertInt64(ByVal value As Int64) As Int64
            If _order = ByteOrder.LittleEndian Then Return SwapInt64(value)
            Return value
        End Function

        Friend Function ConvertUInt16(ByVal value As UInt16) As UInt16
            If _order = ByteOrder.LittleEndian Then Return SwapUInt16(value)
            Return value
        End Function

        Friend Function ConvertUInt32(ByVal value As UInt32) As UInt32
            If _order = ByteOrder.LittleEndian Then Return SwapUInt32(value)
            Return value
        End Function

        Friend Function ConvertUInt64(ByVal value As UInt64) As UInt64
            If _order = ByteOrder.LittleEndian Then Return SwapUInt64(value)
            Return value
        End Function

    End Class

End Module
