''' <summary>
''' Packs five layout fields into one Long and reads them back using the bit layout noted inside
''' Pack. Pack masks each field and multiplies it into place. Unpack and the single-field getters
''' divide and mask, sign-extending interleave and stripes, which are stored in two's complement.
''' SelfTest round-trips positive and negative samples.
''' </summary>
Friend Module PackedFields

    Friend Function Pack(ByVal stripes As Long, _
                                   ByVal kind As LayoutTypes.BoundKind, _
                                   ByVal column As Long, _
                                   ByVal interleave As Long, _
                                   ByVal stride As Long) As Long

        Dim packed As Long = Nothing

        ' Nothing here is zero, so stride must be positive and column non-negative; values wider
        ' than their field lose their high bits silently, so a stride of 16 packs as 0.
        Trace.Assert(stride > Nothing)
        Trace.Assert(column >= Nothing)

        'stride       4 bits <<  0
        'interleave   4 bits <<  4
        'column      20 bits <<  8
        'type         4 bits << 28
        'stripes     31 bits << 32

        packed = packed Or ((stride And &HFL) * &H1L)
        packed = packed Or ((interleave And &HFL) * &H10L)
        packed = packed Or ((column And &HFFFFFL) * &H100L)
        packed = packed Or (CLng(CByte(kind) And &HFUL) * &H10000000L)
        ' The 31-bit mask keeps bit 63 clear, so the product cannot overflow and a packed value is
        ' never negative; -&H276A masks to &H7FFFD896.
        packed = packed Or ((stripes And &H7FFFFFFFL) * &H100000000L)

        Pack = packed

    End Function
    Friend Sub Unpack(ByVal value As Long, ByRef stripes As Long, ByRef kind As LayoutTypes.BoundKind, ByRef column As Long, ByRef interleave As Long, ByRef stride As Long)

        'stride       4 bits <<  0
        'interleave   4 bits <<  4
        'column      20 bits <<  8
        'type         4 bits << 28
        'stripes     31 bits << 32

        stride = value \ &H1L And &HFL
        ' Division acts as a right shift because \ binds tighter than And and Pack's output is
        ' never negative.
        interleave = value \ &H10L And &HFL
        column = value \ &H100L And &HFFFFFL
        kind = CType(CByte(value \ &H10000000L And &HFL), LayoutTypes.BoundKind)
        stripes = value \ &H100000000L And &H7FFFFFFFL

        ' Bit 30 marks negative stripes, so &H7FFFD896 reads back as -&H276A; interleave uses bit
        ' 3, so a stored 9 reads back as -7, giving ranges of -2^30 to 2^30 - 1 and -8 to 7.
        If stripes And &H40000000L Then stripes = stripes Or Not &H7FFFFFFFL
        If interleave And &H8L Then interleave = interleave Or Not &HFL
    End Sub


    ''' <summary>
    ''' Returns the stride field without unpacking the rest.
    ''' </summary>
    Friend Function GetLowNibble(ByVal value As Long) As Long

        Return value \ &H1L And &HFL

    End Function
    Friend Function GetKind(ByVal value As Long) As LayoutTypes.BoundKind

        Return CType(CByte(value \ &H10000000L And &HFL), LayoutTypes.BoundKind)

    End Function
    Friend Function GetSlot(ByVal value As Long) As Long

        Return value \ &H100L And &HFFFFFL

    End Function
    ''' <summary>
    ''' Reads interleave with the same sign extension as Unpack.
    ''' </summary>
    Friend Function GetSignedNibble(ByVal value As Long) As Long
        Dim result As Long = value \ &H10L And &HFL

        If result And &H8L Then result = result Or Not &HFL


        Return result

    End Function
    ''' <summary>
    ''' Reads stripes, sign-extended from bit 30 as in Unpack.
    ''' </summary>
    Friend Function GetSignedValue(ByVal value As Long) As Long
        Dim result As Long = value \ &H100000000L And &H7FFFFFFFL

        If result And &H40000000L Then result = result Or Not &H7FFFFFFFL

        Return result


    End Function
    Friend Function Describe(ByVal value As Long) As String

        Dim stripes As Long
        Dim kind As LayoutTypes.BoundKind
        Dim column As Long, interleave As Long, stride As Long

        Unpack(value, stripes, kind, column, interleave, stride)

        ' The table format receives stripes, kind, column, interleave and stride as arguments 0 to
        ' 4.
        Dim format As String = StringTable.GetString(-1707684307)

        Return String.Format(format, stripes, kind, column, interleave, stride)

    End Function
    Friend Sub SelfTest()

        Dim stripes As Long = 0
        Dim interleave As Long = 0
        Dim stride As Long = 0
        Dim column As Long = 0
        Dim kind As LayoutTypes.BoundKind = LayoutTypes.BoundKind.Unknown
        Dim packed As Long

        packed = Pack(&H1L, LayoutTypes.BoundKind.Parity, &H20L, &H7L, &H8L)
        Unpack(packed, stripes, kind, column, interleave, stride)
        Trace.Assert(stripes = &H1L)
        Trace.Assert(kind = LayoutTypes.BoundKind.Parity)
        Trace.Assert(column = &H20L)
        Trace.Assert(interleave = &H7L)
        Trace.Assert(stride = &H8L)


        packed = Pack(-&H276AL, LayoutTypes.BoundKind.Parity, &H20L, -&H7L, &H8L)
        Unpack(packed, stripes, kind, column, interleave, stride)
        Trace.Assert(stripes = -&H276AL)
        Trace.Assert(kind = LayoutTypes.BoundKind.Parity)
        Trace.Assert(column = &H20L)
        Trace.Assert(interleave = -&H7L)
        Trace.Assert(stride = &H8L)

        ' -1 and -2 store as &H7FFFFFFF and &HE and must come back unchanged.
        packed = Pack(-&H1L, LayoutTypes.BoundKind.Parity, &H20L, -&H2L, &H8L)
        Unpack(packed, stripes, kind, column, interleave, stride)
        Trace.Assert(stripes = -&H1L)
        Trace.Assert(kind = LayoutTypes.BoundKind.Parity)
        Trace.Assert(column = &H20L)
        Trace.Assert(interleave = -&H2L)
        Trace.Assert(stride = &H8L)


    End Sub

End Module
