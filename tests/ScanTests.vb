Imports System.Reflection

Public Class ScanTests

    ''' <summary>
    ''' A fixed seed gives the same test bytes on every run; xUnit builds a new instance for each
    ''' test, so each test starts the sequence afresh.
    ''' </summary>
    Private ReadOnly _random As New Random(7)

    ''' <summary>
    ''' A scan runs once per program run, so its results and the disks it found are cleared before
    ''' each scan here.
    ''' </summary>
    Friend Shared Sub ClearScanResults()
        ' The fields are private and shared, so they are reached by reflection; a renamed field
        ' makes GetField return Nothing and the loop fail here.
        Dim scanner As Type = GetType(MainWnd).Assembly.GetType("StorageSpacesRecovery.RecoveryScanner")
        For Each name As String In New String() {"_scanGroups", "_disksByGuid"}
            ' GetValue(Nothing) reads a shared field; Clear is then called late-bound, so any
            ' collection with a Clear method works.
            Dim results As Object = scanner.GetField(name, BindingFlags.NonPublic Or BindingFlags.Static).GetValue(Nothing)
            results.Clear()
        Next
    End Sub

    ''' <summary>
    ''' Scans the image files as Faster Scan does and returns the Pools page rows, each as its
    ''' columns joined by "|".
    ''' </summary>
    Private Shared Function Scan(ByVal ParamArray files As String()) As List(Of String)
        ClearScanResults()
        ' Sets the checked sources as the disk page would, keeping the count equal to the array
        ' length.
        EntryCodec.CheckedSources = files.Select(Function(file) CType(New FileSourceDisk(file), Sources.Context)).ToArray()
        EntryCodec.CheckedSourceCount = EntryCodec.CheckedSources.Length
        RecoveryScanner.ScanDisks(EntryCodec.CheckedSources)
        RecoveryScanner.PopulateResults(My.Forms.MainWnd.ListViewPools)
        Return Rows(My.Forms.MainWnd.ListViewPools)
    End Function

    Private Shared Function Rows(ByVal view As ListView) As List(Of String)
        ' SubItems includes the first column, so the item text leads each joined row; an empty
        ' column shows as "||", as in DiskRow.
        Return view.Items.Cast(Of ListViewItem)().Select(Function(item) String.Join("|", item.SubItems.Cast(Of ListViewItem.ListViewSubItem)().Select(Function(column) column.Text))).ToList()
    End Function

    Private Shared Function Frame(ByVal view As ListView) As LayoutXml.Frame
        ' Single fails unless exactly one row carries a Frame, so this suits scans that find one
        ' space.
        Return view.Items.Cast(Of ListViewItem)().Select(Function(item) TryCast(item.Tag, LayoutXml.Frame)).Single(Function(tag) tag IsNot Nothing)
    End Function

    Friend Shared Function ReadVolume(ByVal space As LayoutXml.Frame, ByVal sector As Long) As Byte()
        Dim block As SectorModule.Sector = Nothing
        ' TryGetBlock gives False for a sector it cannot supply, such as one past the end; the
        ' assert then fails the test.
        Assert.True(space.TryGetBlock(sector, block))
        Return block.Bytes
    End Function

    Private Function Data() As Byte()
        Dim bytes(511) As Byte
        _random.NextBytes(bytes)
        Return bytes
    End Function

    Private Shared Function DiskRow(ByVal file As String) As String
        Return file & "||" & StringUtils.FormatByteSize(New FileInfo(file).Length) & "|File: " & file
    End Function

    Private Shared Function SpaceRow(ByVal name As String, ByVal kind As LayoutTypes.BoundKind, ByVal size As Long, ByVal status As String) As String
        Return name & "|" & LayoutXml.ModeName(kind) & "|" & StringUtils.FormatByteSize(size) & "|" & status
    End Function

    ''' <summary>
    ''' Disposes the disk rows and the sources opened on the image files before the window closes,
    ''' then clears the default instance so the next test gets a new window.
    ''' </summary>
    Friend Shared Sub CloseWindow()
        DiskTests.DisposeRows(My.Forms.MainWnd.ListViewDisks)
        For Each source As Sources.Context In EntryCodec.CheckedSources
            source.Dispose()
        Next
        My.Forms.MainWnd.Close()
        My.Forms.MainWnd = Nothing
    End Sub

    <Fact>
    Public Sub FasterScanListsThePoolItsDiskAndASimpleSpaceThatReadsTheDiskSectors()
        Using images As New PoolImages(1)
            images.AddPool("Pool", 5, "Space with a name of two parts")
            images.WriteMetadata()
            Dim written As New Dictionary(Of Long, Byte())
            ' Volume sectors map to disk slabs by division: SlabSectors + 7 lands in slab 1 at
            ' offset 7, and 2 * SlabSectors - 1 is the last sector of slab 1.
            For Each sector As Long In New Long() {0, PoolImages.SlabSectors + 7, 2 * PoolImages.SlabSectors - 1}
                written(sector) = Data()
                images.Write(0, PoolImages.DiskSector(sector \ PoolImages.SlabSectors, sector Mod PoolImages.SlabSectors), written(sector))
            Next
            ClearScanResults()
            Dim window As MainWnd = My.Forms.MainWnd
            Try
                window.Show()
                ' Stops the delayed-start timer so it cannot act while the test drives the
                ' buttons.
                window.TimerDelayedStart.Enabled = False
                DiskTests.AddDiskImages(window, images.Paths(0))
                window.BtnStart.PerformClick()

                Assert.Same(window.TabSpacedb, window.MainPages.TabPages(0))
                Assert.False(window.BtnStart.Enabled Or window.BtnDisks.Enabled)
                ' Five rows: the pool, a fixed string, the disk, another fixed string, and the
                ' two-slab space.
                Assert.Equal(New String() {"Pool", StringTable.GetString(-1707687963), DiskRow(images.Paths(0)), StringTable.GetString(-1707676178), SpaceRow("Space with a name of two parts", LayoutTypes.BoundKind.Simple, 2 * PoolImages.SlabSectors * 512, "OK")}, Rows(window.ListViewPools))
                Dim space As LayoutXml.Frame = Frame(window.ListViewPools)
                For Each pair As KeyValuePair(Of Long, Byte()) In written
                    Assert.Equal(pair.Value, ReadVolume(space, pair.Key))
                Next
                ' 2 * SlabSectors is the first sector past the two slabs, so no block exists
                ' there.
                Assert.False(space.TryGetBlock(2 * PoolImages.SlabSectors, Nothing))

                ' Row 4 is the space row, the last of the five checked above; selecting it enables
                ' the save and run buttons.
                window.ListViewPools.Items(4).Selected = True
                Assert.True(window.BtnSaveLun.Enabled And window.BtnRunFenmeRio.Enabled)
            Finally
                CloseWindow()
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub AMirrorOfTwoDisksReadsFromEitherCopyAndShowsAMissingCopy()
        Using images As New PoolImages(2)
            images.AddPool("Mirrors", 1, "Mirror")
            images.WriteMetadata()
            Dim sector As Long = PoolImages.SlabSectors + 5
            Dim written As Byte() = Data()
            ' The same bytes go to both copies at slab 1, offset 5, so either disk alone can
            ' answer for volume sector SlabSectors + 5.
            images.Write(0, PoolImages.DiskSector(1, 5), written)
            images.Write(1, PoolImages.DiskSector(1, 5), written)
            Try
                Dim rows As List(Of String) = Scan(images.Paths.ToArray())
                Assert.Equal(SpaceRow("Mirror", LayoutTypes.BoundKind.Mirror, 2 * 2 * PoolImages.SlabSectors * 512, "OK"), rows.Last())
                Assert.Equal(written, ReadVolume(Frame(My.Forms.MainWnd.ListViewPools), sector))
                ' Closing here gives the second scan a new window with fresh rows.
                CloseWindow()

                ' Only the second disk is scanned, so the space reads from the copy it holds, and
                ' the first disk shows as a missing row of size 0.
                rows = Scan(images.Paths(1))
                Assert.Equal(SpaceRow("Mirror", LayoutTypes.BoundKind.Mirror, 2 * 2 * PoolImages.SlabSectors * 512, "Missing extents (can rebuild)"), rows.Last())
                Assert.Contains(DiskRow(images.Paths(1)), rows)
                Assert.Contains("Missing disk " & images.DiskGuids(0).ToString() & "||" & StringUtils.FormatByteSize(0) & "|Missing", rows)
                Assert.Equal(written, ReadVolume(Frame(My.Forms.MainWnd.ListViewPools), sector))
                Assert.True(My.Forms.MainWnd.GetFindDisksButton.Enabled)
            Finally
                CloseWindow()
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Row 0 of a three-column parity space: at unit index 0 the parity is on column 2 and units
    ''' 0 and 1 on columns 0 and 1; at index 1 the parity is on column 1 and units 2 and 3 on
    ''' columns 2 and 0.
    ''' </summary>
    <Fact>
    Public Sub AParitySpaceRebuildsTheUnitsOfAnUncheckedDisk()
        Using images As New PoolImages(3)
            images.AddPool("Parity pool", 2, "Parity", 2)
            images.WriteMetadata()
            Const Within As Integer = 3
            Dim units As Byte()() = Enumerable.Range(0, 4).Select(Function(unit) Data()).ToArray()
            ' Each inner array gives the disks taking the first unit, the second unit and the
            ' parity, for unit index 0 and index 1.
            Dim columns As Integer()() = {New Integer() {0, 1, 2}, New Integer() {2, 0, 1}}
            For index As Integer = 0 To 1
                Dim first As Byte() = units(2 * index)
                Dim second As Byte() = units(2 * index + 1)
                ' Parity is the byte-wise XOR of the two units, so either unit equals the other
                ' XOR the parity.
                Dim parity As Byte() = first.Select(Function(value, i) CByte(value Xor second(i))).ToArray()
                ' Units are 512 sectors long, so index 1 sits at disk offset 515, matching volume
                ' sectors 515 and 1027.
                Dim sector As Long = PoolImages.DiskSector(0, 512 * index + Within)
                images.Write(columns(index)(0), sector, first)
                images.Write(columns(index)(1), sector, second)
                images.Write(columns(index)(2), sector, parity)
            Next
            Try
                ' Disk 0 is left out, so units 0 and 3 must be rebuilt: unit 0 is unit 1 XOR the
                ' parity at disk offset 3.
                Dim rows As List(Of String) = Scan(images.Paths(1), images.Paths(2))
                Assert.Equal(SpaceRow("Parity", LayoutTypes.BoundKind.Parity, 2 * 3 * PoolImages.SlabSectors * 512, "Missing extents (can rebuild)"), rows.Last())
                Dim space As LayoutXml.Frame = Frame(My.Forms.MainWnd.ListViewPools)
                For unit As Integer = 0 To 3
                    Assert.Equal(units(unit), ReadVolume(space, unit * 512 + Within))
                Next
            Finally
                CloseWindow()
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub ASpaceNameWhoseCountRunsPastItsRecordGivesTheUnitsItHolds()
        Using images As New PoolImages(1)
            images.AddPoolName("Pool")
            images.AddMember(0, 0)
            ' The name's count, 40, is more than its record holds; the scan must still list the
            ' space.
            images.AddSpaceName(5, "Cut short", 40)
            images.AddExtent(5, 0, 0, 0, 0)
            images.AddExtent(5, 1, 0, 0, 1)
            images.WriteMetadata()
            Try
                ' The space still reports two extents, two slabs in size, with status OK.
                Assert.Equal(SpaceRow("Cut short", LayoutTypes.BoundKind.Simple, 2 * PoolImages.SlabSectors * 512, "OK"), Scan(images.Paths(0)).Last())
            Finally
                CloseWindow()
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub ADiskWithoutMetadataGivesTheThreeNothingFoundRows()
        ' No disks are made; the pool images only supply the folder.
        Using images As New PoolImages(0)
            Dim empty As String = Path.Combine(images.Folder, "empty.img")
            ' 1 MiB of zero bytes, 2048 sectors with no pool metadata.
            File.WriteAllBytes(empty, New Byte(1048575) {})
            Try
                Assert.Equal(New String() {StringTable.GetString(-1707676606), StringTable.GetString(-1707676229), StringTable.GetString(-1707676212)}, Scan(empty))
                ' None of the three rows carries a Frame, so no row can be opened as a space.
                Assert.True(My.Forms.MainWnd.ListViewPools.Items.Cast(Of ListViewItem)().All(Function(item) item.Tag Is Nothing))
            Finally
                CloseWindow()
            End Try
        End Using
    End Sub

End Class
