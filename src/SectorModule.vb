Module SectorModule
    ''' <summary>
    ''' One instance is shared across the module. Every user sees the same bytes.
    ''' </summary>
    Friend SharedSector As New Sector
    Friend Class Sector


        ''' <summary>
        ''' Always exactly 512 bytes. Indexes outside 0..511 throw.
        ''' </summary>
        Friend Bytes(511) As Byte
        Public Default ReadOnly Property ByteAt(ByVal index As Integer) As Byte
            Get
                Return Bytes(index)
            End Get
        End Property

        Public Sub New()
        End Sub
        Public Sub New(ByVal source() As Byte, ByVal offset As Integer)
            ' source must hold 512 bytes from offset, or Array.Copy throws.
            Array.Copy(source, offset, Bytes, 0, 512)
        End Sub

        Public Sub New(ByVal other As Sector)
            ' Copies the bytes, so the two sectors do not share a buffer afterwards.
            other.Bytes.CopyTo(Bytes, 0)
        End Sub

        ''' <summary>
        ''' Fill data in 512 byte buffer.
        ''' </summary>
        ''' <param name="data">The data structure to copy into class buffer</param>
        ''' <remarks></remarks>
        Friend Sub LoadFrom(ByVal data As Object)
            ' The marshalled size of data must be at least 512 bytes.
            Trace.Assert(Runtime.InteropServices.Marshal.SizeOf(data) >= Bytes.Length)
            Copy(Bytes, 0, CUInt(Runtime.InteropServices.Marshal.SizeOf(data)), data)
        End Sub

        ''' <summary>
        ''' Fill desired data into buffer. Structure length can be misreported to indicate primarily used portion of structure. Important if structure needs to be read completly later on.
        ''' </summary>
        ''' <param name="sectorOffset"></param>
        ''' <param name="byteLength"></param>
        ''' <param name="data"></param>
        ''' <remarks></remarks>
        Friend Sub CopyFrom(ByVal sectorOffset As Integer, ByVal byteLength As Integer, ByVal data As Object)
            ' Length must lie in 1..512.
            Trace.Assert(byteLength > 0)
            Trace.Assert(byteLength <= 512)
            Copy(Bytes, CType(sectorOffset, UInt32), CType(byteLength, UInt32), data)
        End Sub

        Friend Function Read(ByVal sectorOffset As Integer, ByVal byteLength As Integer) As Byte()
            Trace.Assert(byteLength > 0)
            Trace.Assert(byteLength <= 512)
            Dim result(byteLength - 1) As Byte
            ' sectorOffset + byteLength must not exceed 512, or Array.Copy throws. The result is a
            ' new array.
            Array.Copy(Bytes, sectorOffset, result, 0, byteLength)
            Return result
        End Function

    End Class

    ''' <summary>
    ''' Copies the first length marshalled bytes of a sequential or explicit layout object into
    ''' target, starting at offset.
    ''' </summary>
    Friend Sub Copy(ByVal target As Byte(), ByVal offset As UInteger, ByVal length As UInteger, ByVal source As Object)
        Dim size As Integer = Runtime.InteropServices.Marshal.SizeOf(source)
        Dim memory As IntPtr = Runtime.InteropServices.Marshal.AllocHGlobal(size)
        Try
            Runtime.InteropServices.Marshal.StructureToPtr(source, memory, False)
            Runtime.InteropServices.Marshal.Copy(memory, target, CInt(offset), CInt(Math.Min(length, CUInt(size))))
        Finally
            Runtime.InteropServices.Marshal.FreeHGlobal(memory)
        End Try
    End Sub

End Module
