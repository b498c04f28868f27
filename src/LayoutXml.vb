' Builds a tree of layout nodes from an XML document and uses it to turn a logical sector offset
' into a read on one of many backing sources. LoadTree loads the file and ParseNode walks it
' recursively. ParseNode creates one Node subclass for each recognized element and attaches the
' parsed child elements in document order; Segment leaves wrap a source opened by ParseSource.
' Each node's Span gives its logical size in sectors, and TryGetBlock passes an offset down
' through the children. Switch, ExtendedSwitch and Frame rebuild an unreadable sector by XOR of
' the other columns, while mirror-style nodes retry another copy. WriteXml, Signature and Describe
' walk the same tree to serialize it, build a comparable key and summarize it, and several nodes
' keep read state (the Frame hint, the Shuffle and Fallback preferences) that changes from call to
' call.
Imports System.Xml

Friend Module LayoutXml

    ''' <summary>
    ''' Maps each of the four bound kinds to its display string from the table; Frame.GetModeName
    ''' and therefore Frame.Describe depend on it. Any other kind, Unknown included, first fails the
    ''' assertion and then throws, so a Frame built with an unrecognized kind cannot be described.
    ''' </summary>
    Friend Function ModeName(kind As LayoutTypes.BoundKind) As String
        Select Case kind
            Case LayoutTypes.BoundKind.Parity
                Return StringTable.GetString(-1707685406)
            Case LayoutTypes.BoundKind.Simple
                Return StringTable.GetString(-1707685673)
            Case LayoutTypes.BoundKind.Mirror
                Return StringTable.GetString(-1707684797)
            Case LayoutTypes.BoundKind.Mirror3
                Return StringTable.GetString(-1707685603)
            Case Else
                Trace.Assert(False)
                Throw New Exception(StringTable.GetString(-1707685630))
        End Select
    End Function

    ''' <summary>
    ''' Finds, for one stripe row of ExtendedSwitch, the device slot that rotates by shift per cycle
    ''' from basis, and reports the pair of reserved slots through before and after. A shift of 1 or
    ''' of count - 1 widens the pair to two adjacent slots. Any other shift leaves before = after =
    ''' slot, so only one slot is reserved.
    ''' </summary>
    Friend Function NextSlot(ByVal deviceCount As Int64, ByVal row As Int64, ByVal basis As Int64, ByVal shift As Int64, ByVal stride As Int64, ByVal gap As Int64, ByVal extended As Boolean, ByRef before As Int64, ByRef after As Int64) As Int64
        Dim count As Int64 = deviceCount
        Dim cycle As Int64
        Dim slot As Int64

        If Not extended Then
            ' Integer division truncates, so the slot first moves at row gap and then every stride
            ' rows. Example: stride 2, gap 1 gives cycles 0, 1, 1, 2 for rows 0 to 3; with gap =
            ' stride, row 0 has cycle 0 and the slot starts at basis.
            cycle = (row - gap + stride) \ stride
            slot = (basis + (shift * cycle)) Mod count
        Else
            ' The extended pattern steps twice per row and ignores stride and gap, which is why
            ' the ExtendedSwitch constructor asserts that both are 1 when extended is set.
            slot = (basis + (shift * (row * 2))) Mod count

            ' A rotation of +1 moves the slot one ahead, and a rotation of count - 1 (one step
            ' backward modulo count) moves it one behind, before the pair is taken.
            If shift = 1 Then
                slot += 1
            End If

            If shift = count - 1 Then
                slot -= 1
            End If
        End If
        after = slot
        before = slot

        ' For shift = count - 1 the pair is slot and slot + 1; for shift = 1 it is slot - 1 and
        ' slot, where adding count keeps the value non-negative before Mod. Example: count 5,
        ' basis 0, shift 1, row 2, stride and gap 1, not extended: cycle 2, slot 2, before 1,
        ' after 2.
        If shift = count - 1 Then
            after += 1
        End If

        If shift = 1 Then
            before = (before - 1) + count
        End If
        ' Both ends are reduced modulo count, so slot + 1 on the last device wraps to 0.
        after = after Mod count
        before = before Mod count
        Return slot
    End Function

    ''' <summary>
    ''' An empty path returns Markers.EmptySource rather than Nothing.
    ''' </summary>
    Friend Function ParseSource(path As String) As Sources.Context
        Dim source As Sources.Context = Nothing

        If path = String.Empty Then
            Return Markers.EmptySource
        End If

        ' A path whose first four characters match the table prefix names a device instead of a
        ' file. A physical-drive path has its first 17 characters dropped before it is opened. Any
        ' other prefixed path must have a separator as its sixth character, and its fifth
        ' character alone selects an ExecutableItem; that form needs at least six characters, or
        ' the indexing throws.
        If Left(path, 4) = StringTable.GetString(-1707698856) Then
            If AppHost.IsPhysicalDrivePath(path) Then
                source = New PathSources.FileDataSource(Right(path, Len(path) - 17))
            Else
                If path(5) = StringTable.GetString(-1707694059) Then
                    source = New ExecutableInfo.ExecutableItem(CStr(path(4)))

                Else
                    ' A prefixed path that fits neither form is rejected; it is not treated as a
                    ' file.
                    Throw New Exception(StringTable.GetString(-1707685570))
                End If
            End If
        Else
            ' Any other non-empty string is opened as a file on disk.
            source = New FileSourceDisk(path)
        End If

        Return source
    End Function

    ''' <summary>
    ''' Builds one node from an element and then recurses into its children. The lowercased element
    ''' name selects the node type, and attributes are matched by lowercased name, so a later
    ''' duplicate overwrites an earlier one. Numeric attributes go through CLng or CInt, so a
    ''' non-numeric value throws. Children other than row elements are added in document order, so a
    ''' child index held by a parent, such as a Frame entry's device, is that child's position among
    ''' them.
    ''' </summary>
    Private Function ParseNode(element As XmlNode) As Node
        Dim result As Node = Nothing
        DebugLog.LogLine(element.Name)
        Dim kind As String = element.Name.ToLower()

        If kind = StringTable.GetString(-1707685694) Then
            result = New Chain()

        ElseIf kind = StringTable.GetString(-1707685598) Then
            ' Interleaver needs a non-zero unit attribute and at least two child nodes. The count
            ' covers every child node, not only elements.
            Dim unit As Int64 = 0
            For i As Integer = 0 To element.Attributes.Count - 1
                If element.Attributes(i).Name.ToLower() = StringTable.GetString(-1707684761) Then
                    unit = CLng(element.Attributes(i).Value)
                End If
            Next
            If unit = 0 Then
                Throw New Exception(StringTable.GetString(-1707685538))
            End If
            If element.ChildNodes.Count < 2 Then
                Throw New Exception(StringTable.GetString(-1707685517))
            End If
            result = New Interleaver(unit)

        ElseIf kind = StringTable.GetString(-1707686256) OrElse kind = StringTable.GetString(-1707686260) Then
            ' Both switch variants share this attribute set. When an attribute is absent, mode
            ' stays Async, placement Ptop and stride 1, and gap keeps -1 as a marker that is
            ' replaced by stride below.
            Dim size As Int64 = 0
            Dim basis As Int64 = 0
            Dim shift As Int64 = 0
            Dim stride As Int64 = 1
            Dim gap As Int64 = -1
            Dim extended As Boolean = False
            Dim mode As Synchrony = Synchrony.Async
            Dim side As PlacementSide = PlacementSide.Ptop

            For i As Integer = 0 To element.Attributes.Count - 1
                If element.Attributes(i).Name.ToLower() = StringTable.GetString(-1707684761) Then
                    size = CLng(element.Attributes(i).Value)
                End If
                If element.Attributes(i).Name.ToLower() = StringTable.GetString(-1707684503) Then
                    ' Mode values are trimmed and lowercased; an unrecognized value leaves the
                    ' earlier choice in place, Async by default.
                    If element.Attributes(i).Value.ToLower().Trim() = StringTable.GetString(-1707685275) Then
                        mode = Synchrony.Async
                    End If
                    If element.Attributes(i).Value.ToLower().Trim() = StringTable.GetString(-1707685272) Then
                        mode = Synchrony.Sync
                    End If
                End If
                If element.Attributes(i).Name.ToLower() = StringTable.GetString(-1707684975) Then
                    basis = CLng(element.Attributes(i).Value)
                End If
                If element.Attributes(i).Name.ToLower() = StringTable.GetString(-1707684980) Then
                    shift = CLng(element.Attributes(i).Value)
                End If
                If element.Attributes(i).Name.ToLower() = StringTable.GetString(-1707684931) Then
                    stride = CLng(element.Attributes(i).Value)
                End If
                If element.Attributes(i).Name.ToLower() = StringTable.GetString(-1707684951) Then
                    gap = CLng(element.Attributes(i).Value)
                End If
                If element.Attributes(i).Name.ToLower() = StringTable.GetString(-1707686216) Then
                    ' Unlike the other attributes, this value is compared exactly, without
                    ' lowercasing, so any other letter case reads as false.
                    extended = element.Attributes(i).Value = StringTable.GetString(-1707689107)
                End If
                ' Any placement value other than the one table string (after lowercasing) selects
                ' Pbottom; an absent attribute keeps Ptop.
                If element.Attributes(i).Name.ToLower() = StringTable.GetString(-1707686231) AndAlso element.Attributes(i).Value.ToLower() <> StringTable.GetString(-1707686240) Then
                    side = PlacementSide.Pbottom
                End If
            Next

            If size = 0 Then
                Throw New Exception(StringTable.GetString(-1707685538))
            End If
            ' The plain switch needs at least three child nodes and the extended one at least
            ' four. Either way each row keeps at least two data chunks after its one (Switch) or
            ' two (ExtendedSwitch) reserved slots, as in their Span formulas.
            If element.ChildNodes.Count < 3 And element.Name.ToLower() = StringTable.GetString(-1707686256) Then
                Throw New Exception(StringTable.GetString(-1707686179))
            End If
            If element.ChildNodes.Count < 4 And element.Name.ToLower() = StringTable.GetString(-1707686260) Then
                Throw New Exception(StringTable.GetString(-1707686158))
            End If
            ' basis and shift must each lie in 0 to ChildNodes.Count - 1. They are checked against
            ' the raw child-node count before any child is parsed.
            If basis < 0 Then
                Throw New Exception(StringTable.GetString(-1707686377))
            End If
            If basis >= element.ChildNodes.Count Then
                Throw New Exception(StringTable.GetString(-1707686377))
            End If
            If shift < 0 Then
                Throw New Exception(StringTable.GetString(-1707686377))
            End If
            If shift >= element.ChildNodes.Count Then
                Throw New Exception(StringTable.GetString(-1707686377))
            End If
            ' An absent gap becomes stride, so with the defaults the rotating slot first moves at
            ' row stride.
            If gap < 0 Then
                gap = stride
            End If

            ' The outer test guarantees that one of these two names matches; the assertion branch
            ' would leave result Nothing.
            If element.Name.ToLower() = StringTable.GetString(-1707686256) Then
                result = New Switch(size, basis, shift, mode, stride, gap)
            ElseIf element.Name.ToLower() = StringTable.GetString(-1707686260) Then
                result = New ExtendedSwitch(size, basis, shift, mode, side, stride, gap, extended)
            Else
                Trace.Assert(False)
            End If

        ElseIf kind = StringTable.GetString(-1707686342) Then
            ' Prefetch needs a non-zero unit size, at least three child nodes and a recognized
            ' strategy, plus a non-zero promise offset when the strategy is Promise. Undefined
            ' marks a strategy value that is missing or not recognized; the value is lowercased
            ' but not trimmed.
            Dim unitSize As Int64 = 0
            Dim strategy As Proximity = Proximity.Undefined
            Dim promiseOffset As Int64 = 0

            For i As Integer = 0 To element.Attributes.Count - 1
                If element.Attributes(i).Name.ToLower() = StringTable.GetString(-1707684761) Then
                    unitSize = CLng(element.Attributes(i).Value)
                End If
                If element.Attributes(i).Name.ToLower() = StringTable.GetString(-1707685181) Then
                    promiseOffset = CLng(element.Attributes(i).Value)
                End If
                If element.Attributes(i).Name.ToLower() = StringTable.GetString(-1707684503) Then
                    Dim value As String = element.Attributes(i).Value.ToLower()
                    If value = StringTable.GetString(-1707684508) Then
                        strategy = Proximity.Near
                    ElseIf value = StringTable.GetString(-1707686347) Then
                        strategy = Proximity.Promise
                    End If
                End If
            Next

            If unitSize = 0 Then
                Throw New Exception(StringTable.GetString(-1707686361))
            End If
            If element.ChildNodes.Count < 3 Then
                Throw New Exception(StringTable.GetString(-1707686277))
            End If
            If strategy = Proximity.Undefined Then
                Throw New Exception(StringTable.GetString(-1707685985))
            End If
            ' And evaluates both sides. The offset check matters only for Promise, since Near
            ' never uses the promise offset in Prefetch.TryGetBlock.
            If strategy = Proximity.Promise And promiseOffset = 0 Then
                Throw New Exception(StringTable.GetString(-1707685954))
            End If
            result = New Prefetch(unitSize, strategy, promiseOffset)

        ElseIf kind = StringTable.GetString(-1707685744) Then
            ' An absent path, offset or length stays empty or zero.
            Dim sourcePath As String = String.Empty
            Dim offset As Int64 = 0
            Dim length As Int64 = 0

            For i As Integer = 0 To element.Attributes.Count - 1
                If element.Attributes(i).Name.ToLower() = StringTable.GetString(-1707685747) Then
                    sourcePath = element.Attributes(i).Value
                End If
                If element.Attributes(i).Name.ToLower() = StringTable.GetString(-1707685702) Then
                    offset = CLng(element.Attributes(i).Value)
                End If
                If element.Attributes(i).Name.ToLower() = StringTable.GetString(-1707685707) Then
                    length = CLng(element.Attributes(i).Value)
                End If
            Next

            ' An empty path gives Markers.EmptySource, so the Nothing check below does not fire for
            ' it.
            Dim source As Sources.Context = ParseSource(sourcePath)
            If source Is Nothing Then
                Throw New Exception(StringTable.GetString(-1707685932) & sourcePath)
            End If
            ' A length of 0 or an absent length takes the whole source as reported by
            ' LengthInSectors.
            If length = 0 Then
                length = source.LengthInSectors()
            End If
            ' offset is stored as given and added to every read in Segment.TryGetBlock; nothing
            ' here checks it against the source length.
            result = New Segment(offset, length, source)

        ElseIf kind = StringTable.GetString(-1707685892) Then
            ' The width must be at least 1, and the kind attribute must name one of the four bound
            ' kinds; width -1 and Unknown mark absent values. The Frame exists before its rows are
            ' read, so that SetEntry can fill it.
            Dim width As Integer = -1
            Dim frameKind As LayoutTypes.BoundKind = LayoutTypes.BoundKind.Unknown

            For i As Integer = 0 To element.Attributes.Count - 1
                If element.Attributes(i).Name.ToLower() = StringTable.GetString(-1707685501) Then
                    width = CInt(element.Attributes(i).Value)
                End If
                If element.Attributes(i).Name.ToLower() = StringTable.GetString(-1707685443) Then
                    Dim value As String = element.Attributes(i).Value.ToLower()
                    If value = StringTable.GetString(-1707685462) Then
                        frameKind = LayoutTypes.BoundKind.Simple
                    ElseIf value = StringTable.GetString(-1707685467) Then
                        frameKind = LayoutTypes.BoundKind.Mirror
                    ElseIf value = StringTable.GetString(-1707685424) Then
                        frameKind = LayoutTypes.BoundKind.Mirror3
                    ElseIf value = StringTable.GetString(-1707684975) Then
                        frameKind = LayoutTypes.BoundKind.Parity
                    End If
                End If
            Next

            If width < 1 Or frameKind = LayoutTypes.BoundKind.Unknown Then
                Throw New Exception(StringTable.GetString(-1707685920))
            End If
            result = New Frame(width, frameKind, StringTable.GetString(-1707691538))

            ' Row children are consumed here and never become nodes; the general child loop below
            ' skips them by the same name. Each row carries a key and a separated list of exactly
            ' width entries.
            For i As Integer = 0 To element.ChildNodes.Count - 1
                Dim child As XmlNode = element.ChildNodes(i)
                If child.Name.ToLower() = StringTable.GetString(-1707685427) Then
                    Dim rowKey As String = String.Empty
                    Dim entries As String = String.Empty

                    For j As Integer = 0 To child.Attributes.Count - 1
                        If child.Attributes(j).Name.ToLower() = StringTable.GetString(-1707686140) Then
                            rowKey = child.Attributes(j).Value
                        End If
                        If child.Attributes(j).Name.ToLower() = StringTable.GetString(-1707686096) Then
                            entries = child.Attributes(j).Value
                        End If
                    Next

                    Dim parts As String() = Split(entries, StringTable.GetString(-1707700185))
                    If parts.Length <> width Then
                        Throw New Exception(StringTable.GetString(-1707686109))
                    End If

                    For j As Integer = 0 To width - 1
                        Dim entry As Integer = 0
                        ' One table token marks a column with no copy and becomes -1. Other parts
                        ' are converted after the same table prefix that the row key gets, so
                        ' entries and key share one notation.
                        If parts(j).ToLower() = StringTable.GetString(-1707686057) Then
                            entry = -1
                        Else
                            entry = CInt(StringTable.GetString(-1707697172) & parts(j))
                        End If
                        ' SetEntry raises the span to cover this row, so Frame.Span follows the
                        ' highest row key seen, not the number of rows present.
                        DirectCast(result, Frame).SetEntry(CLng(StringTable.GetString(-1707697172) & rowKey), j, entry)
                    Next
                End If
            Next
        End If

        ' An unrecognized element stops here, before its children are visited, so nothing beneath
        ' it is parsed.
        If result Is Nothing Then
            Return Nothing
        End If

        If element.ChildNodes Is Nothing Then
            Return result
        End If

        ' Children are parsed recursively. Any child node that maps to no type, text or comment
        ' nodes included, makes the whole parse throw, so a layout node may contain only
        ' recognized elements.
        For i As Integer = 0 To element.ChildNodes.Count - 1
            If element.ChildNodes(i).Name.ToLower() = StringTable.GetString(-1707685427) Then
                Continue For
            End If
            Dim child As Node = ParseNode(element.ChildNodes(i))
            If child Is Nothing Then
                Throw New Exception(StringTable.GetString(-1707686080))
            End If
            result.AddChild(child)
        Next

        Return result
    End Function

    ''' <summary>
    ''' Loads the layout file and returns the first top-level node that parses to a layout node, or
    ''' Nothing if none does. A top-level node that matches no node type, such as the XML
    ''' declaration, comes back from ParseNode as Nothing, and the loop moves on. An exception
    ''' raised inside a recognized root's subtree propagates to the caller.
    ''' </summary>
    Friend Function LoadTree(path As String) As Node
        Dim document As New XmlDocument()
        ' Clearing the resolver stops the loader from fetching external resources, such as DTDs,
        ' that the file refers to.
        document.XmlResolver = Nothing
        document.Load(path)

        For i As Integer = 0 To document.ChildNodes.Count - 1
            Dim n As XmlNode = document.ChildNodes(i)
            DebugLog.LogFormat(StringTable.GetString(-1707686033), n.Name, n.ChildNodes.Count, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

            ' Attributes is Nothing for non-element nodes, hence the check before logging them.
            If Not n.Attributes Is Nothing Then
                For j As Integer = 0 To n.Attributes.Count - 1
                    DebugLog.LogFormat(StringTable.GetString(-1707686754), n.Attributes(j).Name, n.Attributes(j).Value, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                Next
            End If

            Dim root As Node = ParseNode(n)
            If Not root Is Nothing Then
                Return root
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' A rotating layout with two reserved device slots per row, placed by NextSlot. A read maps
    ''' the logical offset to a data device. When that read fails and extended is off, the sector is
    ''' rebuilt by XOR of the remaining devices, leaving out the target and one more index chosen by
    ''' the placement side. Shared parameters live in the Descriptor fields; _side and _extended are
    ''' the extra state.
    ''' </summary>
    Friend Class ExtendedSwitch
        Inherits Descriptor

        Private _side As PlacementSide = PlacementSide.Ptop
        Private _extended As Boolean

        ''' <summary>
        ''' A non-positive size becomes 1, so the divisions in TryGetBlock never divide by zero; a
        ''' negative basis or shift only trips the assertions. With extended set, stride and gap
        ''' must be 1, because NextSlot's extended pattern ignores them.
        ''' </summary>
        Public Sub New(ByVal size As Int64, ByVal basis As Int64, ByVal shift As Int64, ByVal mode As Synchrony, ByVal side As PlacementSide, ByVal stride As Int64, ByVal gap As Int64, ByVal extended As Boolean)
            If size <= 0 Then
                size = 1
            End If
            _size = size
            _shift = shift
            _basis = basis
            _side = side
            _stride = stride
            _gap = gap

            Trace.Assert((_basis >= 0))
            Trace.Assert((_shift >= 0))
            _mode = mode
            _extended = extended

            If _extended Then
                Trace.Assert(GetStride() = 1)
                Trace.Assert(GetGap() = 1)
            End If
        End Sub

        Friend Overrides Function Describe() As String
            ' The format string receives, in order: mode, child count, size, basis, shift, stride,
            ' gap, side and the extended flag.
            Return String.Format(StringTable.GetString(-1707684904), _mode.ToString, _children.Count, _size, _basis, _shift, _stride, _gap, _side.ToString, _extended)
        End Function

        Friend Function GetPlacement() As PlacementSide
            Return _side
        End Function

        ''' <summary>
        ''' Capacity is the smallest non-zero child span times count - 2; the two reserved slots per
        ''' row take no logical space. The first loop takes the maximum only to seed the minimum, so
        ''' zero-span children are ignored. With one child or fewer, or all spans zero, the result
        ''' is 0. Example: spans 100, 0, 80, 90, 100 give 80 * 3 = 240.
        ''' </summary>
        Friend Overrides ReadOnly Property Span As Int64
            Get
                Dim total As Int64 = 0
                If _children.Count <= 1 Then Return 0

                For i As Integer = 0 To _children.Count - 1
                    total = Math.Max(total, _children.Item(i).Span)
                Next

                For j As Integer = 0 To _children.Count - 1
                    If _children.Item(j).Span > 0 Then
                        total = Math.Min(total, _children.Item(j).Span)
                    End If
                Next

                Return (total * (_children.Count - 2))
            End Get
        End Property

        Friend Overrides Function TryGetBlock(ByVal offset As Int64, ByRef block As SectorModule.Sector) As Boolean
            block = SectorModule.SharedSector

            If offset < 0 Then Return False

            If offset >= Span Then
                Return False
            End If

            Dim count As Int64 = _children.Count
            If count <= 1 Then Return False

            ' unit is the index of the size-sector chunk, within is the position inside that
            ' chunk, and row is the stripe row holding count - 2 chunks. Example: size 16, five
            ' children, offset 100: unit 6, within 4, row 2.
            Dim unit As Int64 = offset \ GetSize()
            Dim within As Int64 = offset Mod GetSize()
            Dim row As Int64 = unit \ (count - 2)
            Dim target As Int64 = 0
            Dim upper As Int64 = 0
            Dim lower As Int64 = 0
            ' lower and upper receive NextSlot's before and after, the pair reserved in this row.
            ' parityIndex is NextSlot's returned slot, which is used again for the skip index.
            Dim parityIndex As Int64 = NextSlot(count, row, GetBasis(), GetShift(), GetStride(), GetGap(), _extended, lower, upper)

            Dim dataIndex As Int64

            Select Case _mode

                Case Synchrony.Async

                    target = 0
                    dataIndex = 0
                    ' Async walks device indexes from 0, stepping over the reserved pair, until
                    ' unit Mod (count - 2) data devices have been passed. Example: count 5, lower
                    ' 1, upper 2, unit Mod 3 = 1: index 0 is data 0, 1 and 2 are skipped, and
                    ' index 3 is data 1, so target is 3.
                    Do
                        If target = upper Or target = lower Then
                            ' Skip them.
                            target += 1
                        Else
                            If dataIndex = unit Mod (count - 2) Then Exit Do
                            target += 1
                            dataIndex += 1
                        End If
                    Loop

                Case Synchrony.Sync

                    ' Sync starts counting just after upper and wraps. Example: upper 2, count 5,
                    ' unit Mod 3 = 1 gives target (2 + 1 + 1) Mod 5 = 4.
                    target = (upper + 1 + (unit Mod (count - 2))) Mod count

                Case Else
                    Throw New Exception(StringTable.GetString(-1707685077))
            End Select
            Trace.Assert(target >= 0)
            Trace.Assert(target < count)

            ' Every device keeps row r at the same child offset, so one offset serves both the
            ' target read and every read used in the rebuild.
            Dim childOffset As Int64 = row * GetSize() + within

            ' Query data.
            If _children.Item(CInt(target)).TryGetBlock(childOffset, block) Then
                Return True
            End If

            ' Error correction.
            If _extended Then Return False

            ' In extended mode a failed data read is final. Otherwise each entry of blocks starts
            ' as the shared sector, so entries that are never read still hold a sector when
            ' everything is XORed below.
            Dim blocks(_children.Count - 1) As SectorModule.Sector
            Dim skipIndex As Int64
            For i As Integer = LBound(blocks) To UBound(blocks)
                blocks(i) = SectorModule.SharedSector
            Next

            ' The second excluded index depends on placement. Ptop steps back shift positions from
            ' parityIndex, wrapping by adding count; Pbottom uses parityIndex itself. Example:
            ' count 5, parityIndex 2, shift 1 gives 1 for Ptop.
            If _side = PlacementSide.Ptop Then
                skipIndex = (parityIndex - GetShift() + count) Mod count
            Else
                skipIndex = parityIndex
            End If

            For i As Integer = 0 To _children.Count - 1

                ' Every device other than the target and the skip index must read successfully, or
                ' the rebuild gives up and returns False.
                If Not i = target And Not i = skipIndex Then

                    ' Query data.
                    If _children.Item(i).TryGetBlock(childOffset, blocks(i)) = False Then
                        Return False
                    End If

                End If
            Next

            ' A fresh sector accumulates the byte-wise XOR of all 512 bytes from every entry of
            ' blocks, including the two that kept the shared sector.
            block = New SectorModule.Sector
            For i As Integer = 0 To _children.Count - 1
                For j As Integer = 0 To 511
                    block.Bytes(j) = block.Bytes(j) Xor blocks(i).Bytes(j)
                Next
            Next

            Return True
        End Function

        ''' <summary>
        ''' Writes size, mode, basis, shift, stride, gap and placement (as the enum name) as
        ''' attributes, writes the extended flag only when it is set, then writes the children in
        ''' order through the base class, all inside one element.
        ''' </summary>
        Friend Overrides Sub WriteXml(writer As XmlWriter)
            writer.WriteStartElement(StringTable.GetString(-1707685043))

            writer.WriteStartAttribute(StringTable.GetString(-1707684761))
            writer.WriteValue(_size)
            writer.WriteEndAttribute()

            writer.WriteStartAttribute(StringTable.GetString(-1707684503))

            Select Case _mode
                Case Synchrony.Sync
                    writer.WriteValue(StringTable.GetString(-1707685272))
                Case Synchrony.Async
                    writer.WriteValue(StringTable.GetString(-1707685275))
                Case Else
                    Trace.Assert(False)
            End Select

            writer.WriteEndAttribute()

            writer.WriteStartAttribute(StringTable.GetString(-1707684975))
            writer.WriteValue(_basis)
            writer.WriteEndAttribute()

            writer.WriteStartAttribute(StringTable.GetString(-1707684980))
            writer.WriteValue(_shift)
            writer.WriteEndAttribute()

            writer.WriteStartAttribute(StringTable.GetString(-1707684931))
            writer.WriteValue(_stride)
            writer.WriteEndAttribute()

            writer.WriteStartAttribute(StringTable.GetString(-1707684951))
            writer.WriteValue(_gap)
            writer.WriteEndAttribute()

            writer.WriteStartAttribute(StringTable.GetString(-1707684999))
            writer.WriteValue(GetPlacement().ToString)
            writer.WriteEndAttribute()

            If _extended Then
                writer.WriteStartAttribute(StringTable.GetString(-1707685008))
                writer.WriteValue(StringTable.GetString(-1707689107))
                writer.WriteEndAttribute()
            End If

            MyBase.WriteXml(writer)

            writer.WriteEndElement()
        End Sub

        ''' <summary>
        ''' The key joins the type tag with every parameter that affects the mapping, then adds the
        ''' children's signatures. If any child's signature is empty, the base part is empty and the
        ''' result holds only this node's own fields.
        ''' </summary>
        Friend Overrides Function Signature() As String
            Dim text As String = StringTable.GetString(-1707685043)
            text &= _size.ToString & StringTable.GetString(-1707684775)
            text &= _shift.ToString & StringTable.GetString(-1707684775)
            text &= _basis.ToString & StringTable.GetString(-1707684775)
            text &= _stride.ToString & StringTable.GetString(-1707684775)
            text &= _gap.ToString & StringTable.GetString(-1707684775)
            text &= _mode.ToString & StringTable.GetString(-1707684775)
            text &= GetPlacement().ToString & StringTable.GetString(-1707684775)
            text &= _extended.ToString & StringTable.GetString(-1707684775)
            text &= MyBase.Signature
            Return text
        End Function
    End Class

    ''' <summary>
    ''' Stripes the logical space across all children round robin, in chunks of _unit sectors, with
    ''' no redundancy.
    ''' </summary>
    Friend Class Interleaver : Inherits Node
        Private _unit As Int64 = 1

        ''' <summary>
        ''' A non-positive unit becomes 1, so the divisions in TryGetBlock never divide by zero.
        ''' </summary>
        Public Sub New(ByVal unit As Int64)
            If unit <= 0 Then
                unit = 1
            End If
            _unit = unit
        End Sub

        Friend Function GetUnit() As Int64
            Return _unit
        End Function

        Friend Overrides Function TryGetBlock(ByVal offset As Int64, ByRef block As SectorModule.Sector) As Boolean
            block = SectorModule.SharedSector
            If _children.Count = 0 Then Return False
            If offset < 0 Then Return False

            If offset >= Span Then
                Return False
            End If

            ' AU pointer. Global.
            Dim unit As Int64 = offset \ GetUnit()
            ' Use this AU.
            Dim device As Int64 = unit Mod _children.Count
            ' So find which index is.
            Dim row As Int64 = unit \ _children.Count
            ' Example: unit 128, three children, offset 1000: chunk 7 goes to device 7 Mod 3 = 1
            ' at row 2, so the child offset is 2 * 128 + 1000 Mod 128 = 256 + 104 = 360.
            Dim childOffset As Int64 = row * GetUnit() + offset Mod GetUnit()

            Return _children.Item(CInt(device)).TryGetBlock(childOffset, block)
        End Function

        Friend Overrides Function Signature() As String
            Return StringTable.GetString(-1707684757) & GetUnit().ToString & StringTable.GetString(-1707684775) & MyBase.Signature
        End Function

        Friend Overrides ReadOnly Property Span As Int64
            Get
                ' Smallest size multiplied by number of devices.
                Dim total As Int64 = 0

                ' While total is still 0 the next span is taken as it is; after that only positive
                ' spans can lower it. The result therefore uses the smallest non-zero span, and
                ' sectors beyond that size on larger children are never addressed.
                For i As Integer = 0 To _children.Count - 1
                    If total = 0 Then
                        total = _children.Item(i).Span

                    Else
                        If _children.Item(i).Span > 0 Then
                            total = Math.Min(total, _children.Item(i).Span)
                        End If
                    End If
                Next

                Return total * _children.Count
            End Get
        End Property

        Friend Overrides Sub WriteXml(writer As XmlWriter)
            writer.WriteStartElement(StringTable.GetString(-1707684757))

            writer.WriteStartAttribute(StringTable.GetString(-1707684761))
            writer.WriteValue(_unit)
            writer.WriteEndAttribute()

            MyBase.WriteXml(writer)

            writer.WriteEndElement()
        End Sub

        Friend Overrides Function Describe() As String
            Return StringTable.GetString(-1707684457) & CStr(_children.Count) & StringTable.GetString(-1707684480) & CStr(_unit)
        End Function
    End Class

    ''' <summary>
    ''' Maps stripe rows to per-column entries. Bits.Unpack splits an entry into a child index and a
    ''' slot; -1 means the column has no copy. Per row, each column carries 1024 units of 512, that
    ''' is 524288.
    ''' </summary>
    Friend Class Frame : Inherits Node
        ''' <summary>
        ''' Maps each row key to exactly _width entries. A row's list is created on its first
        ''' SetEntry with every column set to -1; ParseNode fills the table through SetEntry.
        ''' </summary>
        Friend _rows As New Dictionary(Of Integer, List(Of Integer))

        Private _width As Int64
        Private _kind As LayoutTypes.BoundKind = LayoutTypes.BoundKind.Simple
        ''' <summary>
        ''' Only grows: SetEntry raises it to cover the highest row written, using the per-row size
        ''' of the current kind.
        ''' </summary>
        Private _span As Int64 = 0
        Private _label As String = StringTable.GetString(-1707691538)
        ''' <summary>
        ''' The copy to try first in mirror reads. It persists across reads and is shared by all
        ''' rows: a failed attempt moves it to the next copy, and a success leaves it where it is
        ''' for later reads.
        ''' </summary>
        Private _hint As Integer = 0
        ''' <summary>
        ''' Cache for Signature; SetEntry empties it so that the next call rebuilds the text.
        ''' </summary>
        Private _signature As String = String.Empty

        ''' <summary>
        ''' The constructor does not check width or kind; ParseNode rejects a width below 1 and the
        ''' Unknown kind before calling it.
        ''' </summary>
        Public Sub New(ByVal width As Integer, ByVal kind As LayoutTypes.BoundKind, Optional ByVal label As String = "Unknown")
            _width = width
            _kind = kind
            _label = label
        End Sub

        Friend Function GetLabel() As String
            Return _label
        End Function

        Friend Function GetWidth() As Integer
            Return CInt(_width)
        End Function

        Friend Function GetMode() As LayoutTypes.BoundKind
            Return _kind
        End Function

        Friend Function GetModeName() As String
            Return ModeName(_kind)
        End Function

        ''' <summary>
        ''' Logical sectors per row: 524288 per data column, with width, width \ 2, width \ 3 or
        ''' width - 1 data columns depending on the kind. Example: a Parity frame of width 5 gives 4
        ''' * 524288 = 2097152.
        ''' </summary>
        Friend Function GetBlockUnits() As Int64
            Dim units As Int64
            Select Case _kind
                Case LayoutTypes.BoundKind.Simple
                    units = GetWidth()
                Case LayoutTypes.BoundKind.Mirror
                    units = GetWidth() \ 2
                Case LayoutTypes.BoundKind.Mirror3
                    units = GetWidth() \ 3
                Case LayoutTypes.BoundKind.Parity
                    units = GetWidth() - 1
                Case Else
                    Trace.Assert(False)
            End Select

            Return 524288 * units
        End Function

        ''' <summary>
        ''' Converts a row count to sectors with the same per-row figure.
        ''' </summary>
        Friend Function ScaleBlocks(count As Int64) As Int64
            Return count * GetBlockUnits()
        End Function

        ''' <summary>
        ''' Example: a Parity frame of width 4 given an entry for row 2 gets extent 3 * 3 * 524288 =
        ''' 4718592. If that is the largest extent so far it becomes Span, even when rows 0 and 1
        ''' were never set.
        ''' </summary>
        Public Sub SetEntry(ByVal row As Int64, ByVal column As Integer, ByVal value As Integer)
            _signature = String.Empty
            ' A new row starts with every column at -1, so columns never written read as having no
            ' copy.
            If Not _rows.ContainsKey(CInt(row)) Then
                _rows.Add(CInt(row), New List(Of Integer))

                For i As Integer = 0 To CInt(_width - 1)
                    _rows.Item(CInt(row)).Add(-1)
                Next
            End If

            ' column must be below _width, or the list index throws.
            _rows.Item(CInt(row)).Item(column) = value
            Dim extent As Int64 = 0

            Select Case _kind

                Case LayoutTypes.BoundKind.Simple
                    extent = (row + 1) * _width * 524288

                Case LayoutTypes.BoundKind.Mirror
                    extent = ((row + 1) * _width * 524288) \ 2

                Case LayoutTypes.BoundKind.Mirror3
                    extent = ((row + 1) * _width * 524288) \ 3

                Case LayoutTypes.BoundKind.Parity
                    extent = (row + 1) * (_width - 1) * 524288

                Case Else
                    Trace.Assert(False)
            End Select

            _span = Math.Max(_span, extent)
        End Sub

        ''' <summary>
        ''' Combines the mode name, width, child count, redundancy state and two sizes.
        ''' CountCompleteRows and Span both count sectors, so they are multiplied by 512 before they
        ''' are formatted as byte sizes.
        ''' </summary>
        Friend Overrides Function Describe() As String
            Dim state As String = StringTable.GetString(-1707685872)

            Select Case AssessRedundancy()

                Case Redundancy.Healthy
                    state = StringTable.GetString(-1707685874)
                Case Redundancy.Invalid
                    state = StringTable.GetString(-1707685829)
                Case Redundancy.Partial
                    state = StringTable.GetString(-1707685841)
            End Select

            Dim pattern As String = StringTable.GetString(-1707685800)
            Return String.Format(pattern, GetModeName(), GetWidth(), _children.Count, state, StringUtils.FormatByteSize(CountCompleteRows() * 512), StringUtils.FormatByteSize(Span * 512))
        End Function

        Friend Overrides ReadOnly Property Span As Int64
            Get
                Return _span
            End Get
        End Property

        ''' <summary>
        ''' A row counts as complete when every column has an entry, or, for Parity, when exactly
        ''' one is absent, since TryGetBlock can rebuild that column. The result is complete rows
        ''' times 524288 times the full width, so every column is counted, redundant ones included.
        ''' </summary>
        Friend Function CountCompleteRows() As Int64
            Dim complete As Int64 = 0

            For Each key As Integer In _rows.Keys
                Dim missing As Int64 = 0
                For i As Integer = 0 To CInt(_width - 1)

                    ' Device param is not in stripe.
                    If _rows.Item(key).Item(i) < 0 Then
                        missing += 1
                    End If
                Next

                If missing = 0 Or (
                    missing = 1 And _kind = LayoutTypes.BoundKind.Parity) Then
                    complete += 1
                End If
            Next

            Return complete * 524288 * _width
        End Function

        ''' <summary>
        ''' Maps a logical sector through the row table. The offset is split into 512-sector units,
        ''' each row holds 1024 units per data column, and consecutive units rotate across the
        ''' columns. Bits.Unpack splits an entry into a child index and a slot. The child offset is
        ''' slot * 524288 plus the fixed 264192 plus the unit's position inside the column; all four
        ''' kinds use that same base, so a change must be made in every branch.
        ''' </summary>
        Friend Overrides Function TryGetBlock(ByVal offset As Int64, ByRef block As SectorModule.Sector) As Boolean
            block = SectorModule.SharedSector
            If offset < 0 Then Return False

            ' End of file.
            If offset >= _span Then Return False

            Select Case _kind

                Case LayoutTypes.BoundKind.Simple

                    ' Example: width 4, offset 5000: unit 9, within 392, row 0, sectorIndex 9 \ 4
                    ' = 2, column 9 Mod 4 = 1. The read goes to slot * 524288 + 264192 + 1024 +
                    ' 392 on the entry's child.
                    Dim unit As Int64 = offset \ 512
                    Dim within As Int64 = offset Mod 512
                    Dim row As Int64 = unit \ (_width * 1024)
                    Dim sectorIndex As Int64 = (unit Mod (_width * 1024)) \ _width
                    Dim column As Int64 = unit Mod _width

                    ' A row that was never set, or a column holding -1, fails the read; Simple has
                    ' no other copy to fall back on.
                    If Not _rows.ContainsKey(CInt(row)) Then
                        Return (False)
                    End If

                    Dim entry As Integer = _rows.Item(CInt(row)).Item(CInt(column))
                    If entry < 0 Then
                        Return (False)
                    End If
                    Dim device As Integer
                    Dim slot As Int64
                    Bits.Unpack(entry, device, slot)
                    Dim childOffset As Int64 = slot * 524288 + 264192 + (512 * sectorIndex) + within

                    Return _children.Item(device).TryGetBlock(childOffset, block)

                Case LayoutTypes.BoundKind.Mirror
                    ' Try the first copy; if it fails, try the second one.
                    ' If both fail, the operation fails.
                    Trace.Assert((_width Mod 2) = 0)
                    Dim unit As Int64 = offset \ 512
                    Dim within As Int64 = offset Mod 512

                    ' Each pair of adjacent columns holds the same data, so a row advances per
                    ' half the width. Example: width 4, unit 5: half 2, row 0, sectorIndex 2, pair
                    ' 1, so columns 2 and 3 are tried.
                    Dim half As Int64 = _width \ 2
                    Dim row As Int64 = unit \ (half * 1024)
                    Dim sectorIndex As Int64 = (unit Mod (half * 1024)) \ half
                    Dim pair As Int64 = unit Mod half

                    If Not _rows.ContainsKey(CInt(row)) Then
                        Return (False)
                    End If

                    Dim device As Integer
                    Dim slot As Int64
                    Dim childOffset As Int64

                    For attempt As Integer = 0 To 2 - 1

                        ' The first column tried comes from _hint, so it depends on earlier reads.
                        ' A column holding -1 also moves the hint on, just like a failed read.
                        Dim column As Integer = CInt((pair * 2) + _hint)
                        Dim entry As Integer = _rows.Item(CInt(row)).Item(column)

                        If entry >= 0 Then
                            Bits.Unpack(entry, device, slot)
                            childOffset = slot * 524288 + 264192 + (512 * sectorIndex) + within

                            ' query data
                            If _children.Item(device).TryGetBlock(childOffset, block) Then
                                Return True
                            End If
                        End If

                        ' Shift the hint offset.
                        _hint = (_hint + 1) Mod 2
                    Next

                    Return False

                Case LayoutTypes.BoundKind.Mirror3
                    Trace.Assert((_width Mod 3) = 0)
                    Dim unit As Int64 = offset \ 512
                    Dim within As Int64 = offset Mod 512
                    ' Same scheme with three adjacent copies; the hint cycles through 0, 1 and 2,
                    ' and at most three columns are tried.
                    Dim third As Int64 = _width \ 3
                    Dim row As Int64 = unit \ (third * 1024)
                    Dim sectorIndex As Int64 = (unit Mod (third * 1024)) \ third
                    Dim triple As Int64 = unit Mod third

                    If Not _rows.ContainsKey(CInt(row)) Then
                        Return (False)
                    End If

                    Dim device As Integer
                    Dim slot As Int64
                    Dim childOffset As Int64

                    For attempt As Integer = 0 To 3 - 1
                        Dim column As Integer = CInt((triple * 3) + _hint)
                        Dim entry As Integer = _rows.Item(CInt(row)).Item(column)

                        If entry >= 0 Then
                            Bits.Unpack(entry, device, slot)
                            childOffset = slot * 524288 + 264192 + (512 * sectorIndex) + within

                            ' query data
                            If _children.Item(device).TryGetBlock(childOffset, block) Then
                                Return True
                            End If
                        End If

                        _hint = (_hint + 1) Mod 3
                    Next

                    Return False

                Case LayoutTypes.BoundKind.Parity

                    ' Example: width 4, unit 4: row 0, sectorIndex 4 \ 3 = 1, parity column (3 +
                    ' 3) Mod 4 = 2, data column (2 + 1 + 1) Mod 4 = 0.
                    Dim unit As Int64 = offset \ 512
                    Dim within As Int64 = offset Mod 512

                    Dim row As Int64 = unit \ ((_width - 1) * 1024)
                    Dim sectorIndex As Int64 = (unit Mod ((_width - 1) * 1024)) \ (_width - 1)
                    ' The parity column starts at the last column and moves back one column per
                    ' unit step (width - 1 is -1 modulo width); the data columns follow it and
                    ' wrap around.
                    Dim parityColumn As Int64 = ((_width - 1) + ((_width - 1) * sectorIndex)) Mod _width
                    Dim column As Int64 = (parityColumn + 1 + (unit Mod (_width - 1))) Mod _width

                    If Not _rows.ContainsKey(CInt(row)) Then
                        Return (False)
                    End If

                    ' If the part exists, query it.
                    If (_rows.Item(CInt(row)).Item(CInt(column)) >= 0) Then

                        Dim entry As Integer = _rows.Item(CInt(row)).Item(CInt(column))
                        Dim device As Integer
                        Dim slot As Int64
                        Bits.Unpack(entry, device, slot)
                        Dim childOffset As Int64 = slot * 524288 + 264192 + (512 * sectorIndex) + within

                        If _children.Item(device).TryGetBlock(childOffset, block) Then
                            Return True
                        End If

                    End If

                    ' Error correction
                    Dim rebuilt As New SectorModule.Sector
                    ' piece is reused for every column. The rebuild XORs the same sector position
                    ' from each other column, parity included, into rebuilt.
                    Dim piece As SectorModule.Sector = SectorModule.SharedSector

                    ' Find missing stripe.
                    For i As Integer = 0 To CInt(_width - 1)
                        If Not i = column Then

                            Dim partEntry As Integer = _rows.Item(CInt(row)).Item(i)
                            ' Another column with no entry, or any failed read, makes the sector
                            ' unrecoverable, since the XOR needs every other column.
                            If partEntry < 0 Then
                                Return False
                            End If
                            Dim partDevice As Integer
                            Dim partSlot As Int64
                            Bits.Unpack(partEntry, partDevice, partSlot)
                            Dim partOffset As Int64 = partSlot * 524288 + 264192 + (512 * sectorIndex) + within

                            If Not _children.Item(partDevice).TryGetBlock(partOffset, piece) Then
                                Return (False)
                            End If

                            For j As Integer = 0 To 511
                                rebuilt.Bytes(j) = piece.Bytes(j) Xor rebuilt.Bytes(j)
                            Next
                        End If
                    Next

                    ' Done.
                    block = rebuilt
                    Return True

                Case Else
                    Trace.Assert(False)
            End Select
        End Function

        ''' <summary>
        ''' Keys are sorted first, so the text depends only on the row contents and not on
        ''' dictionary insertion order. The builder capacity is only a sizing estimate. The cached
        ''' text is returned until SetEntry clears it.
        ''' </summary>
        Friend Overrides Function Signature() As String
            If _signature <> String.Empty Then
                Return _signature
            End If

            Dim text As New System.Text.StringBuilder(CInt(1000 + _rows.Count * (_width + 1) * 20))
            Dim keys(_rows.Keys.Count - 1) As Integer
            _rows.Keys.CopyTo(keys, 0)
            Array.Sort(keys)

            text.Append(CByte(_kind).ToString)
            text.Append(StringTable.GetString(-1707684775))

            For i As Integer = 0 To keys.Length - 1
                Dim key As Integer = keys(i)
                text.Append(key.ToString(StringTable.GetString(-1707699859)))
                text.Append(StringTable.GetString(-1707684775))

                For j As Integer = 0 To CInt(_width - 1)
                    text.Append(_rows.Item(key).Item(j).ToString(StringTable.GetString(-1707699859)))
                    If j <> _width - 1 Then
                        text.Append(";"c)
                    End If
                Next

                text.Append(StringTable.GetString(-1707684775))
            Next

            text.Append(MyBase.Signature)
            _signature = text.ToString
            Return _signature
        End Function

        ''' <summary>
        ''' Writes width and kind, then the child nodes, then one row element per key in ascending
        ''' order. Entries are joined by the same separator ParseNode splits on and formatted with
        ''' the same format string that Signature uses.
        ''' </summary>
        Friend Overrides Sub WriteXml(writer As XmlWriter)
            writer.WriteStartElement(StringTable.GetString(-1707685473))

            writer.WriteStartAttribute(StringTable.GetString(-1707685501))
            writer.WriteValue(_width)
            writer.WriteEndAttribute()

            writer.WriteStartAttribute(StringTable.GetString(-1707685443))

            Select Case _kind
                Case LayoutTypes.BoundKind.Simple
                    writer.WriteValue(StringTable.GetString(-1707685462))
                Case LayoutTypes.BoundKind.Mirror
                    writer.WriteValue(StringTable.GetString(-1707685467))
                Case LayoutTypes.BoundKind.Mirror3
                    writer.WriteValue(StringTable.GetString(-1707685424))
                Case LayoutTypes.BoundKind.Parity
                    writer.WriteValue(StringTable.GetString(-1707684975))
                Case Else
                    Trace.Assert(False)
            End Select

            writer.WriteEndAttribute()

            MyBase.WriteXml(writer)

            Dim keys(_rows.Keys.Count - 1) As Integer
            _rows.Keys.CopyTo(keys, 0)
            Array.Sort(keys)

            For i As Integer = 0 To keys.Length - 1
                Dim key As Integer = keys(i)
                Dim entries As String = String.Empty

                For j As Integer = 0 To CInt(_width - 1)
                    entries &= _rows.Item(key).Item(j).ToString(StringTable.GetString(-1707699859))
                    If j <> _width - 1 Then
                        entries &= StringTable.GetString(-1707700185)
                    End If
                Next

                writer.WriteStartElement(StringTable.GetString(-1707685427))

                writer.WriteStartAttribute(StringTable.GetString(-1707685381))
                writer.WriteValue(key.ToString(StringTable.GetString(-1707699859)))
                writer.WriteEndAttribute()

                writer.WriteStartAttribute(StringTable.GetString(-1707685385))
                writer.WriteValue(entries)
                writer.WriteEndAttribute()

                writer.WriteEndElement()
            Next

            writer.WriteEndElement()
        End Sub

        ''' <summary>
        ''' Treats the child at index as missing when it is a Segment whose source is a
        ''' Markers.DiskCatalog. Every child indexed this way must be a Segment, or DirectCast
        ''' throws.
        ''' </summary>
        Private Function IsMissing(index As Integer) As Boolean
            Return TypeOf DirectCast(_children.Item(index), Segment)._source Is Markers.DiskCatalog
        End Function

        ''' <summary>
        ''' Reports Healthy, Partial or Invalid across all rows. An entry counts as absent when it
        ''' is -1 or when IsMissing reports its child.
        ''' </summary>
        Friend Function AssessRedundancy() As Redundancy
            Dim state As Redundancy = Redundancy.Healthy

            Select Case _kind
                Case LayoutTypes.BoundKind.Mirror, LayoutTypes.BoundKind.Mirror3
                    Dim copies As Integer = 2
                    If _kind = LayoutTypes.BoundKind.Mirror3 Then
                        copies = 3
                    End If
                    ' Columns are taken in groups of copies; any absent copy lowers the state to
                    ' Partial, and a group with no present copy returns Invalid at once. Width
                    ' must be a multiple of copies, or the inner index runs past the end of the
                    ' row.
                    For Each key As Integer In _rows.Keys
                        Dim column As Integer = 0
                        While column < GetWidth()

                            Dim found As Boolean = False
                            For i As Integer = column To column + copies - 1
                                If _rows.Item(key).Item(i) < 0 Then
                                    state = Redundancy.Partial
                                Else
                                    Dim device As Integer
                                    Dim slot As Int64
                                    Bits.Unpack(_rows.Item(key).Item(i), device, slot)
                                    ' Part is missing.
                                    If IsMissing(device) Then
                                        state = Redundancy.Partial
                                    Else
                                        found = True
                                    End If
                                End If
                            Next

                            If Not found Then
                                Return Redundancy.Invalid
                            End If
                            column += copies
                        End While
                    Next

                ' Parity tolerates one absent column per row, reported as Partial, and Simple
                ' tolerates none. Two or more absent columns in any row return Invalid
                ' immediately.
                Case LayoutTypes.BoundKind.Parity, LayoutTypes.BoundKind.Simple
                    For Each key As Integer In _rows.Keys
                        Dim missing As Integer = 0
                        For i As Integer = 0 To (GetWidth() - 1)
                            If _rows.Item(key).Item(i) < 0 Then
                                missing += 1

                            Else
                                Dim device As Integer
                                Dim slot As Int64
                                Bits.Unpack(_rows.Item(key).Item(i), device, slot)
                                If IsMissing(device) Then
                                    missing += 1
                                End If
                            End If
                        Next
                        If missing > 1 Then
                            Return Redundancy.Invalid
                        End If
                        If missing = 1 Then
                            If _kind = LayoutTypes.BoundKind.Simple Then
                                Return Redundancy.Invalid
                            End If
                            state = Redundancy.Partial
                        End If
                    Next

                Case Else
                    Trace.Assert(False)
            End Select

            Return state
        End Function

    End Class

    ''' <summary>
    ''' Leaf node: a window of _length sectors starting at _offset inside one source.
    ''' </summary>
    Friend Class Segment : Inherits Node

        Private _offset As Int64
        Private _length As Int64
        ''' <summary>
        ''' Friend so that Frame.IsMissing can inspect the source's type.
        ''' </summary>
        Friend _source As Sources.Context = Nothing

        Public Sub New(ByVal offset As Int64, ByVal length As Int64, ByVal source As Sources.Context)
            _offset = offset
            _length = length
            _source = source
        End Sub

        Friend Overrides ReadOnly Property Span As Int64
            Get
                Return _length
            End Get
        End Property

        ''' <summary>
        ''' A read fails for a negative offset, for an offset at or past the length, or when there
        ''' is no source. Otherwise the source is read at offset + _offset; example: _offset 2048
        ''' and offset 10 read source sector 2058.
        ''' </summary>
        Friend Overrides Function TryGetBlock(ByVal offset As Int64, ByRef block As SectorModule.Sector) As Boolean

            block = SectorModule.SharedSector

            If offset < 0 Then Return False
            If offset >= Span Then
                Return False
            End If

            If _source Is Nothing Then Return False
            Return _source.TryReadSector(offset + _offset, block)
        End Function

        Friend Function GetOffset() As Int64
            Return _offset
        End Function

        ''' <summary>
        ''' An empty serial gives an empty signature. Node.Signature, which forms the base part of
        ''' every parent's signature, then drops the signatures of all siblings as well.
        ''' </summary>
        Friend Overrides Function Signature() As String
            If _source Is Nothing Then
                Return StringTable.GetString(-1707685023) & _offset.ToString & StringTable.GetString(-1707694059) & _length.ToString
            End If

            If _source.GetSerial() = String.Empty Then
                Return String.Empty
            End If

            Return _source.GetSerial() & StringTable.GetString(-1707694059) & _offset.ToString & StringTable.GetString(-1707694059) & _length.ToString
        End Function

        ''' <summary>
        ''' Two segments match when offset and length are equal and their sources are both Nothing,
        ''' equal by Equals, or share a non-empty serial. When both serials are empty, the drive
        ''' numbers decide, which works only when both sources are FileDataSource; a failed cast
        ''' returns False.
        ''' </summary>
        Friend Function SameAs(other As Segment) As Boolean
            If Not other._offset = _offset Then Return False
            If Not other._length = _length Then Return False

            If other._source Is Nothing = True Then
                Return _source Is Nothing
            End If

            If _source Is Nothing = True Then
                Return other._source Is Nothing
            End If

            If other._source.Equals(_source) = True Then
                Return True
            End If

            If Not _source.GetSerial() = other._source.GetSerial() Then Return False

            ' Reads as "the serial is not empty": equal non-empty serials are taken as the same
            ' source.
            If _source.GetSerial() = String.Empty = False Then Return True

            Try
                Return CType(_source, PathSources.FileDataSource).GetDriveNumber() = CType(other._source, PathSources.FileDataSource).GetDriveNumber()
            Catch ex As Exception
                Return False
            End Try
        End Function

        ''' <summary>
        ''' A Segment adds itself, so GatherLeaves on any ancestor lists the segments depth-first,
        ''' in document order.
        ''' </summary>
        Protected Overrides Sub CollectLeaves(leaves As List(Of Segment))
            leaves.Add(Me)
        End Sub

        ''' <summary>
        ''' Writes path, offset, length and the source's tag kind; this needs a source that is not
        ''' Nothing.
        ''' </summary>
        Friend Overrides Sub WriteXml(writer As XmlWriter)
            writer.WriteStartElement(StringTable.GetString(-1707685744))

            writer.WriteStartAttribute(StringTable.GetString(-1707685747))
            writer.WriteValue(_source.SourcePath())
            writer.WriteEndAttribute()

            writer.WriteStartAttribute(StringTable.GetString(-1707685702))
            writer.WriteValue(_offset)
            writer.WriteEndAttribute()

            writer.WriteStartAttribute(StringTable.GetString(-1707685707))
            writer.WriteValue(_length)
            writer.WriteEndAttribute()

            writer.WriteStartAttribute(StringTable.GetString(-1707685724))
            writer.WriteValue(_source.GetTag().Kind)
            writer.WriteEndAttribute()

            writer.WriteEndElement()
        End Sub

        Friend Overrides Function Describe() As String
            Return StringTable.GetString(-1707685673)
        End Function
    End Class

    ''' <summary>
    ''' Concatenates its children: each child covers the logical range that follows the spans of all
    ''' earlier children.
    ''' </summary>
    Friend Class Chain : Inherits Node

        Friend Overrides ReadOnly Property Span As Int64
            Get
                Dim total As Int64 = 0
                For i As Integer = 0 To _children.Count - 1
                    total += _children.Item(i).Span
                Next
                Return total
            End Get
        End Property

        ''' <summary>
        ''' Walks the children, subtracting each span until the offset falls inside one. Example:
        ''' spans 100 and 50, offset 120: the first child is skipped and offset 20 is read from the
        ''' second; any offset of 150 or more fails. Zero-span children are passed over naturally.
        ''' </summary>
        Friend Overrides Function TryGetBlock(ByVal offset As Int64, ByRef block As SectorModule.Sector) As Boolean
            block = SectorModule.SharedSector
            If offset < 0 Then Return False

            For i As Integer = 0 To _children.Count - 1
                If offset < _children.Item(i).Span Then
                    Return _children.Item(i).TryGetBlock(offset, block)
                End If
                offset -= _children.Item(i).Span
            Next

            Return False
        End Function

        Friend Overrides Sub WriteXml(writer As XmlWriter)
            writer.WriteStartElement(StringTable.GetString(-1707685694))

            MyBase.WriteXml(writer)

            writer.WriteEndElement()
        End Sub

        Friend Overrides Function Signature() As String
            Return StringTable.GetString(-1707685633) & MyBase.Signature
        End Function

        Friend Overrides Function Describe() As String
            Return StringTable.GetString(-1707685644) & CStr(_children.Count) & StringTable.GetString(-1707685657)
        End Function
    End Class

    ''' <summary>
    ''' Consecutive groups of _setSize children hold the same data. The logical space is striped
    ''' across the groups in _chunk-sector chunks, and a read tries the group member that last
    ''' succeeded before trying the others.
    ''' </summary>
    Friend Class Shuffle : Inherits Node

        Private _chunk As Int64 = 1
        Private _setSize As Int64 = 1
        Private _repeat As Int64 = 1
        Private _skew As Int64 = 0

        ''' <summary>
        ''' Maps a group index to the member that last served a read; an entry is created with
        ''' member 0 the first time its group is read.
        ''' </summary>
        Private _preferred As New Dictionary(Of Integer, Integer)

        Public Sub New(ByVal chunk As Int64, ByVal setSize As Int64, ByVal repeat As Int64, ByVal skew As Int64)
            If chunk <= 0 Then
                chunk = 1
            End If
            ' The assertions allow only repeat 1 and skew 0; both are still stored, so Signature
            ' and WriteXml record them.
            Trace.Assert(repeat = 1)
            Trace.Assert(skew = 0)
            _repeat = repeat
            _skew = skew
            _setSize = setSize
            _chunk = chunk
        End Sub

        Friend Function GetChunk() As Int64
            Return _chunk
        End Function

        Friend Function GetGroups() As Int64
            Return _setSize
        End Function

        Friend Function GetRepeat() As Int64
            Return _repeat
        End Function

        Friend Function GetSkew() As Int64
            Return _skew
        End Function

        Friend Overrides Function TryGetBlock(ByVal offset As Int64, ByRef block As SectorModule.Sector) As Boolean
            block = SectorModule.SharedSector
            If _children.Count = 0 Then Return False
            ' The child count must be a multiple of the group size; sets is the number of groups
            ' the data is striped over.
            Trace.Assert(_children.Count Mod GetGroups() = 0)
            Dim sets As Int64 = _children.Count \ GetGroups()

            If offset < 0 Then Return False
            If offset >= Span Then
                Return False
            End If

            ' AU pointer. Global.
            Dim unit As Int64 = offset \ GetChunk()

            ' Example: four children, group size 2, chunk 64, offset 200: chunk 3, sets 2, row 1,
            ' group 1 (children 2 and 3), child offset 64 + 8 = 72.
            Dim row As Int64 = unit \ sets
            Dim childOffset As Int64 = (row * GetChunk()) + (offset Mod GetChunk())
            Dim setIndex As Int64 = unit Mod sets
            Dim first As Int64 = setIndex * GetGroups()

            If Not _preferred.ContainsKey(CInt(setIndex)) Then
                _preferred.Item(CInt(setIndex)) = 0
            End If
            If _children.Item(CInt(first + _preferred.Item(CInt(setIndex)))).TryGetBlock(childOffset, block) Then
                Return True
            End If

            ' The other members of the group are tried in order, skipping the one already tried;
            ' the first success becomes the group's preferred member.
            For i As Integer = 0 To CInt(GetGroups() - 1)
                If (Not _preferred.Item(CInt(setIndex)) = i) AndAlso (_children.Item(CInt(first + i)).TryGetBlock(childOffset, block)) Then
                    _preferred.Item(CInt(setIndex)) = i
                    Return True
                End If
            Next

            Return False
        End Function

        Friend Overrides Function Signature() As String
            Return StringTable.GetString(-1707684434) & GetChunk().ToString & StringTable.GetString(-1707684775) & CStr(GetGroups()) & StringTable.GetString(-1707684775) & CStr(GetRepeat()) & StringTable.GetString(-1707684775) & CStr(GetSkew()) & StringTable.GetString(-1707684775) & MyBase.Signature
        End Function

        ''' <summary>
        ''' The smallest non-zero child span times the number of groups (children \ group size),
        ''' divided by repeat. Example: four children of 1000 sectors in groups of 2 give 2000.
        ''' </summary>
        Friend Overrides ReadOnly Property Span As Int64
            Get
                Dim total As Int64 = 0

                For i As Integer = 0 To _children.Count - 1
                    If total = 0 Then
                        total = _children.Item(i).Span

                    Else
                        If _children.Item(i).Span > 0 Then
                            total = Math.Min(total, _children.Item(i).Span)
                        End If
                    End If
                Next
                Return (total * _children.Count) \ GetGroups() \ GetRepeat()
            End Get
        End Property

        Friend Overrides Sub WriteXml(writer As XmlWriter)
            writer.WriteStartElement(StringTable.GetString(-1707684434))

            writer.WriteStartAttribute(StringTable.GetString(-1707684761))
            writer.WriteValue(_chunk)
            writer.WriteEndAttribute()

            writer.WriteStartAttribute(StringTable.GetString(-1707684391))
            writer.WriteValue(GetGroups())
            writer.WriteEndAttribute()

            writer.WriteStartAttribute(StringTable.GetString(-1707684408))
            writer.WriteValue(GetRepeat())
            writer.WriteEndAttribute()

            writer.WriteStartAttribute(StringTable.GetString(-1707684360))
            writer.WriteValue(GetSkew())
            writer.WriteEndAttribute()

            MyBase.WriteXml(writer)

            writer.WriteEndElement()
        End Sub

        Friend Overrides Function Describe() As String
            Return String.Format(StringTable.GetString(-1707684376), _children.Count, _chunk, GetGroups(), GetRepeat(), GetSkew())
        End Function
    End Class

    ''' <summary>
    ''' Base of every layout node: holds the ordered child list that subclasses index into, and the
    ''' default traversal of children for leaves, signatures and XML.
    ''' </summary>
    Friend MustInherit Class Node

        ''' <summary>
        ''' Child nodes.
        ''' </summary>
        Friend _children As New List(Of Node)

        ''' <summary>
        ''' Reads one sector at a logical offset. The implementations here first set block to the
        ''' shared sector, then return False when the offset is out of range or no copy can be read.
        ''' </summary>
        Friend MustOverride Function TryGetBlock(ByVal offset As Int64, ByRef block As SectorModule.Sector) As Boolean

        ''' <summary>
        ''' Logical size in sectors; the implementations here reject offsets at or beyond it.
        ''' </summary>
        Friend MustOverride ReadOnly Property Span As Int64

        Friend MustOverride Function Describe() As String

        Friend Sub AddChild(child As Node)
            _children.Add(child)
        End Sub

        ''' <summary>
        ''' Recurses into the children in order; Segment overrides this to add itself.
        ''' </summary>
        Protected Overridable Sub CollectLeaves(leaves As List(Of Segment))
            For i As Integer = 0 To _children.Count - 1
                _children.Item(i).CollectLeaves(leaves)
            Next
        End Sub

        ''' <summary>
        ''' Clears the list before collecting, so a caller can reuse one list.
        ''' </summary>
        Friend Sub GatherLeaves(leaves As List(Of Segment))
            leaves.Clear()
            CollectLeaves(leaves)
        End Sub

        ''' <summary>
        ''' Joins the child signatures, each preceded by the separator; if any child's signature is
        ''' empty, the whole result is empty.
        ''' </summary>
        Friend Overridable Function Signature() As String
            Dim text As String = String.Empty
            For Each child As Node In _children
                If child.Signature = String.Empty Then
                    Return String.Empty
                Else
                    text &= StringTable.GetString(-1707684775) & child.Signature
                End If
            Next
            Return text
        End Function

        ''' <summary>
        ''' Writes the children in order; subclasses wrap this in their own element and attributes.
        ''' </summary>
        Friend Overridable Sub WriteXml(writer As XmlWriter)
            For i As Integer = 0 To _children.Count - 1
                _children.Item(i).WriteXml(writer)
            Next
        End Sub
    End Class

    ''' <summary>
    ''' A rotating single-parity layout. Each row of count devices holds count - 1 data chunks and
    ''' one parity chunk, whose position moves by shift per cycle starting from basis. A failed data
    ''' read is rebuilt by XOR of all the other devices in the row.
    ''' </summary>
    Friend Class Switch
        Inherits Descriptor

        ''' <summary>
        ''' Stride and gap default to 1 here, but ParseNode always passes both; a non-positive size
        ''' becomes 1.
        ''' </summary>
        Public Sub New(ByVal size As Int64, ByVal basis As Int64, ByVal shift As Int64, ByVal mode As Synchrony, Optional ByVal stride As Int64 = 1, Optional ByVal gap As Int64 = 1)
            If size <= 0 Then
                size = 1
            End If
            _size = size
            _shift = shift
            _basis = basis
            _stride = stride
            _gap = gap

            Trace.Assert((_basis >= 0))
            Trace.Assert((_shift >= 0))
            _mode = mode
        End Sub

        ''' <summary>
        ''' The smallest non-zero child span times count - 1; one child or fewer gives 0. Example:
        ''' spans 100, 80, 90 give 80 * 2 = 160.
        ''' </summary>
        Friend Overrides ReadOnly Property Span As Int64
            Get
                Dim total As Int64 = 0
                If _children.Count <= 1 Then Return 0

                For i As Integer = 0 To _children.Count - 1
                    total = Math.Max(total, _children.Item(i).Span)
                Next

                For j As Integer = 0 To _children.Count - 1
                    If _children.Item(j).Span > 0 Then
                        total = Math.Min(total, _children.Item(j).Span)
                    End If
                Next

                Return (total * (_children.Count - 1))
            End Get
        End Property

        Friend Overrides Function TryGetBlock(ByVal offset As Int64, ByRef block As SectorModule.Sector) As Boolean
            block = SectorModule.SharedSector

            If offset < 0 Then Return False
            If offset >= Span Then
                Return False
            End If

            Dim count As Int64 = _children.Count
            If count <= 1 Then
                Return False
            End If

            ' AU pointer.
            Dim unit As Int64 = offset \ GetSize()
            Dim within As Int64 = offset Mod GetSize()

            Dim row As Int64 = unit \ (count - 1)
            Dim target As Int64 = 0
            ' Same cycle formula as NextSlot's non-extended branch: the parity slot first moves at
            ' row gap and then every stride rows.
            Dim cycle As Int64 = (row - _gap + _stride) \ _stride

            ' Example: four children, basis 3, shift 3, stride and gap 1, chunk 4: row 1, cycle 1,
            ' parityIndex (3 + 3) Mod 4 = 2.
            Dim parityIndex As Int64 = (_basis + _shift * cycle) Mod count

            Select Case _mode

                ' Async keeps data in device order and steps over the parity device. With
                ' parityIndex 2, data index 1 goes to device 1 and data index 2 to device 3.
                Case Synchrony.Async
                    If unit Mod (count - 1) < parityIndex Then
                        target = unit Mod (count - 1)
                    Else
                        target = (unit Mod (count - 1)) + 1
                    End If

                ' Sync starts just after the parity device and wraps: parityIndex 2 and data index
                ' 1 give (2 + 1 + 1) Mod 4 = 0.
                Case Synchrony.Sync
                    target = (parityIndex + 1 + (unit Mod (count - 1))) Mod count

                Case Else
                    Throw New Exception(StringTable.GetString(-1707685133))
            End Select
            Trace.Assert(target >= 0)
            Trace.Assert(target < count)
            Dim childOffset As Int64 = row * GetSize() + within

            If _children.Item(CInt(target)).TryGetBlock(childOffset, block) Then
                Return True
            End If

            ' query error correction
            Dim blocks(_children.Count - 1) As SectorModule.Sector
            For i As Integer = LBound(blocks) To UBound(blocks)
                blocks(i) = SectorModule.SharedSector
            Next

            ' The rebuild needs every other device, parity included; one more failure makes the
            ' sector unreadable.
            For i As Integer = 0 To _children.Count - 1

                ' Query all the other devices.
                If Not i = target Then
                    If _children.Item(i).TryGetBlock(childOffset, blocks(i)) = False Then
                        Return False
                    End If
                End If
            Next

            ' XORs all entries byte by byte; the target's entry was never read and still holds the
            ' shared sector.
            block = New SectorModule.Sector

            For i As Integer = 0 To _children.Count - 1
                For j As Integer = 0 To 511
                    block.Bytes(j) = block.Bytes(j) Xor blocks(i).Bytes(j)
                Next
            Next

            Return True
        End Function

        ''' <summary>
        ''' Same field list as ExtendedSwitch minus placement and the extended flag, under this
        ''' type's own tag.
        ''' </summary>
        Friend Overrides Function Signature() As String
            Dim text As String = StringTable.GetString(-1707685355)
            text &= _size.ToString & StringTable.GetString(-1707684775)
            text &= _shift.ToString & StringTable.GetString(-1707684775)
            text &= _basis.ToString & StringTable.GetString(-1707684775)
            text &= _stride.ToString & StringTable.GetString(-1707684775)
            text &= _gap.ToString & StringTable.GetString(-1707684775)
            text &= _mode.ToString & StringTable.GetString(-1707684775)
            text &= MyBase.Signature
            Return text
        End Function

        Friend Overrides Function Describe() As String
            Return String.Format(StringTable.GetString(-1707685375), _mode.ToString, _children.Count, _size, _basis, _shift, _stride, _gap)
        End Function

        ''' <summary>
        ''' The attribute ids for size, mode, basis, shift, stride and gap match the ones ParseNode
        ''' reads for the switch variants.
        ''' </summary>
        Friend Overrides Sub WriteXml(writer As XmlWriter)
            writer.WriteStartElement(StringTable.GetString(-1707685355))

            writer.WriteStartAttribute(StringTable.GetString(-1707684761))
            writer.WriteValue(_size)
            writer.WriteEndAttribute()

            writer.WriteStartAttribute(StringTable.GetString(-1707684503))

            Select Case _mode
                Case Synchrony.Sync
                    writer.WriteValue(StringTable.GetString(-1707685272))
                Case Synchrony.Async
                    writer.WriteValue(StringTable.GetString(-1707685275))
                Case Else
                    Trace.Assert(False)
            End Select

            writer.WriteEndAttribute()

            writer.WriteStartAttribute(StringTable.GetString(-1707684975))
            writer.WriteValue(_basis)
            writer.WriteEndAttribute()

            writer.WriteStartAttribute(StringTable.GetString(-1707684980))
            writer.WriteValue(_shift)
            writer.WriteEndAttribute()

            writer.WriteStartAttribute(StringTable.GetString(-1707684931))
            writer.WriteValue(_stride)
            writer.WriteEndAttribute()

            writer.WriteStartAttribute(StringTable.GetString(-1707684951))
            writer.WriteValue(_gap)
            writer.WriteEndAttribute()

            MyBase.WriteXml(writer)

            writer.WriteEndElement()
        End Sub
    End Class

    ''' <summary>
    ''' Parameters shared by the two switch layouts: chunk size, rotation basis and shift, cycle
    ''' stride and gap, and the Sync or Async data order.
    ''' </summary>
    Friend MustInherit Class Descriptor
        Inherits Node

        Protected _size As Int64 = 1
        Protected _stride As Int64 = 1
        Protected _gap As Int64 = 1
        Protected _shift As Int64 = 0
        Protected _basis As Int64 = 0
        Protected _mode As Synchrony = Synchrony.Async

        Friend Function GetSize() As Int64
            Return _size
        End Function

        Friend Function GetShift() As Int64
            Return _shift
        End Function

        Friend Function GetStride() As Int64
            Return _stride
        End Function

        Friend Function GetGap() As Int64
            Return _gap
        End Function

        Friend Function GetBasis() As Int64
            Return _basis
        End Function

        Friend Function GetMode() As Synchrony
            Return _mode
        End Function
    End Class

    ''' <summary>
    ''' A node with no capacity: every read fails, and it writes an empty element.
    ''' </summary>
    Friend Class EmptyNode : Inherits Node

        Friend Overrides ReadOnly Property Span As Int64
            Get
                Return 0
            End Get
        End Property

        Friend Overrides Function TryGetBlock(ByVal offset As Int64, ByRef block As SectorModule.Sector) As Boolean
            block = SectorModule.SharedSector
            Return False
        End Function

        Friend Overrides Sub WriteXml(writer As XmlWriter)
            writer.WriteStartElement(StringTable.GetString(-1707684738))

            writer.WriteEndElement()
        End Sub

        Friend Overrides Function Describe() As String
            Return StringTable.GetString(-1707684738)
        End Function
    End Class

    ''' <summary>
    ''' Keeps two copies of each chunk across the children and reads the second copy when the first
    ''' fails. Near places the two copies in consecutive positions of the device round robin.
    ''' Promise puts the second copy promiseOffset devices along and one row further down.
    ''' </summary>
    Friend Class Prefetch : Inherits Node

        Private _unitSize As Int64 = 1
        Private _strategy As Proximity
        Private _promiseOffset As Int64 = 0

        Public Sub New(ByVal unitSize As Int64, ByVal strategy As Proximity, ByVal promiseOffset As Int64)
            If unitSize <= 0 Then
                unitSize = 1
            End If
            _unitSize = unitSize
            _strategy = strategy
            _promiseOffset = promiseOffset
        End Sub

        Friend Overrides Function Describe() As String
            Return String.Format(StringTable.GetString(-1707684566), GetStrategy(), GetPromiseOffset(), _children.Count)
        End Function

        Friend Function GetUnitSize() As Int64
            Return _unitSize
        End Function

        Friend Function GetStrategy() As Proximity
            Return _strategy
        End Function

        Friend Function GetPromiseOffset() As Int64
            Return _promiseOffset
        End Function

        ''' <summary>
        ''' Half of the smallest non-zero child span times the child count, since each chunk is
        ''' stored twice; one child or fewer gives 0.
        ''' </summary>
        Friend Overrides ReadOnly Property Span As Int64
            Get
                Dim total As Int64 = 0
                If _children.Count <= 1 Then Return 0

                For i As Integer = 0 To _children.Count - 1
                    total = Math.Max(total, _children.Item(i).Span)
                Next

                For j As Integer = 0 To _children.Count - 1
                    If _children.Item(j).Span > 0 Then
                        total = Math.Min(total, _children.Item(j).Span)
                    End If
                Next

                Return (total * _children.Count) \ 2
            End Get
        End Property

        Friend Overrides Function TryGetBlock(ByVal offset As Int64, ByRef block As SectorModule.Sector) As Boolean
            block = SectorModule.SharedSector

            If offset < 0 Then Return False
            If offset >= Span Then
                Return False
            End If

            Dim count As Int64 = _children.Count
            If count <= 1 Then Return False

            Dim unit As Int64 = offset \ GetUnitSize()
            Dim within As Int64 = offset Mod GetUnitSize()
            Dim device As Int64
            Dim row As Int64

            Select Case GetStrategy()
                Case Proximity.Near
                    ' Near gives chunk u position 2u in the round robin. Example with three
                    ' children: chunk 2 maps to device 1, row 1, with its copy on device 2, row 1;
                    ' chunk 1 maps to device 2, row 0, with its copy wrapping to device 0, row 1.
                    device = (unit * 2) Mod count
                    row = (unit * 2) \ count
                Case Proximity.Promise
                    ' Promise puts chunk u on device u Mod count at the even row 2 * (u \ count),
                    ' and its copy on the odd row below. Example: three children, offset 1, chunk
                    ' 4: device 1, row 2; copy on device 2, row 3.
                    device = unit Mod count
                    row = (unit \ count) * 2
                Case Else
                    Trace.Assert(False)
            End Select

            Dim childOffset As Int64 = row * GetUnitSize() + within
            If _children.Item(CInt(device)).TryGetBlock(childOffset, block) Then
                Return True
            End If

            Select Case GetStrategy()
                Case Proximity.Near
                    device += 1
                    If device >= count Then
                        device = 0
                        row += 1
                    End If
                Case Proximity.Promise
                    ' Only this one alternative is tried; if both copies fail, the read fails.
                    device = (device + GetPromiseOffset()) Mod count
                    row += 1
                Case Else
                    Trace.Assert(False)
            End Select

            childOffset = row * GetUnitSize() + within
            If _children.Item(CInt(device)).TryGetBlock(childOffset, block) Then
                Return True
            End If

            Return False
        End Function

        Friend Overrides Function Signature() As String
            Dim text As String = StringTable.GetString(-1707684482)
            text &= _unitSize.ToString & StringTable.GetString(-1707684775)
            text &= _promiseOffset.ToString & StringTable.GetString(-1707684775)
            text &= _strategy.ToString & StringTable.GetString(-1707684775)
            text &= MyBase.Signature
            Return text
        End Function

        Friend Overrides Sub WriteXml(writer As XmlWriter)
            writer.WriteStartElement(StringTable.GetString(-1707684482))

            writer.WriteStartAttribute(StringTable.GetString(-1707684761))
            writer.WriteValue(_unitSize)
            writer.WriteEndAttribute()

            writer.WriteStartAttribute(StringTable.GetString(-1707684503))

            Select Case _strategy
                Case Proximity.Near
                    writer.WriteValue(StringTable.GetString(-1707684508))
                Case Proximity.Promise
                    writer.WriteValue(StringTable.GetString(-1707685231))
                Case Else
                    Trace.Assert(False, StringTable.GetString(-1707685245))
            End Select

            writer.WriteEndAttribute()

            writer.WriteStartAttribute(StringTable.GetString(-1707685181))
            writer.WriteValue(_promiseOffset)
            writer.WriteEndAttribute()

            MyBase.WriteXml(writer)

            writer.WriteEndElement()
        End Sub
    End Class

    ''' <summary>
    ''' Every child covers the whole logical space. A read goes to the child that last succeeded and
    ''' falls back to the others in order.
    ''' </summary>
    Friend Class Fallback : Inherits Node

        ''' <summary>
        ''' Remembers the last child that served a read; only a successful fallback changes it.
        ''' </summary>
        Private _current As Integer = 0

        ''' <summary>
        ''' The largest child span, so an offset past a smaller child's end is still passed to that
        ''' child, where it simply fails.
        ''' </summary>
        Friend Overrides ReadOnly Property Span As Int64
            Get
                Dim total As Int64 = 0
                For i As Integer = 0 To _children.Count - 1
                    total = Math.Max(total, _children.Item(i).Span)
                Next
                Return total
            End Get
        End Property

        Friend Overrides Function TryGetBlock(ByVal offset As Int64, ByRef block As SectorModule.Sector) As Boolean
            block = SectorModule.SharedSector

            If offset < 0 Then Return False
            If offset >= Span Then
                Return False
            End If
            If _children.Count = 0 Then Return False

            If _current < _children.Count AndAlso _children.Item(_current).TryGetBlock(offset, block) Then
                Return True
            End If

            For i As Integer = 0 To _children.Count - 1
                If i <> _current AndAlso _children.Item(i).TryGetBlock(offset, block) Then
                    _current = i
                    Return True
                End If
            Next

            Return False
        End Function

        Friend Overrides Function Signature() As String
            Return StringTable.GetString(-1707684784) & MyBase.Signature
        End Function

        Friend Overrides Function Describe() As String
            Return StringTable.GetString(-1707684797)
        End Function
    End Class

    ''' <summary>
    ''' Undefined is the parser's marker for a missing or unrecognized strategy; Near and Promise
    ''' choose the copy placement in Prefetch.
    ''' </summary>
    Friend Enum Proximity
        Undefined = 0
        Near = 1
        Promise = 2
    End Enum

    ''' <summary>
    ''' Sync numbers the data devices from just after the reserved slot, wrapping around; Async
    ''' numbers them in device order, skipping the reserved ones.
    ''' </summary>
    Friend Enum Synchrony
        Sync = 0
        Async = 1
    End Enum

    ''' <summary>
    ''' Chooses which extra index ExtendedSwitch leaves out of its rebuild: Ptop steps back shift
    ''' positions from the slot, and Pbottom uses the slot itself.
    ''' </summary>
    Friend Enum PlacementSide
        Ptop = 0
        Pbottom = 1
    End Enum

    ''' <summary>
    ''' AssessRedundancy starts at Healthy, may move to Partial, and returns Invalid as soon as a
    ''' row cannot be served.
    ''' </summary>
    Friend Enum Redundancy
        Healthy = 0
        [Partial] = 1
        Invalid = 2
    End Enum

End Module
