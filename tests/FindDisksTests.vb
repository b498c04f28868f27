Public Class FindDisksTests
    Implements IDisposable

    Private Const Unit As Integer = 262144

    ''' <summary>
    ''' Each test opens a window of its own and closes it, with the disks it opened, at its end.
    ''' </summary>
    Public Sub New()
        My.Forms.MainWnd = Nothing
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ScanTests.CloseWindow()
    End Sub

    ''' <summary>
    ''' Slab 0 of a column of a three-column parity space: each 256 KiB unit holds low-nibble data,
    ''' high-nibble data or their XOR where the parity rotation puts it, so parity units have the
    ''' highest entropy.
    ''' </summary>
    Private Shared Function ParitySlab(ByVal column As Integer) As Byte()
        Dim units(2)() As Byte
        For kind As Integer = 0 To 2
            units(kind) = New Byte(Unit - 1) {}
            For i As Integer = 0 To Unit - 1
                units(kind)(i) = CByte(i And {15, 240, 255}(kind))
            Next
        Next
        Dim slab(1024 * Unit - 1) As Byte
        For index As Integer = 0 To 1023
            Dim parityColumn As Integer = (2 + 2 * index) Mod 3
            Buffer.BlockCopy(units((column - parityColumn + 2) Mod 3), 0, slab, index * Unit, Unit)
        Next
        Return slab
    End Function

    ''' <summary>
    ''' A slab of mirror data: every 256 KiB unit holds the bytes 1 to 251 over and over.
    ''' </summary>
    Private Shared Function MirrorSlab() As Byte()
        Dim slab(1024 * Unit - 1) As Byte
        For i As Integer = 0 To Unit - 1
            slab(i) = CByte(i Mod 251 + 1)
        Next
        For index As Integer = 1 To 1023
            Buffer.BlockCopy(slab, 0, slab, index * Unit, Unit)
        Next
        Return slab
    End Function

    ''' <summary>
    ''' Names the images as the drives the program lists, opens the window, checks every drive and
    ''' scans them.
    ''' </summary>
    Private Shared Function ScanInWindow(ByVal images As PoolImages) As MainWnd
        ScanTests.ClearScanResults()
        For i As Integer = 0 To images.Paths.Count - 1
            Dim drive As String = Path.Combine(images.Folder, "PhysicalDrive" & i.ToString())
            File.Move(images.Paths(i), drive)
            images.Paths(i) = drive
        Next
        Environment.SetEnvironmentVariable("STORAGE_SPACES_DRIVES", images.Folder)
        Dim window As MainWnd = My.Forms.MainWnd
        window.Show()
        Assert.True(StartupTests.WaitFor(Function() window.ListViewDisks.Items.Count = images.Paths.Count))
        For Each item As ListViewItem In window.ListViewDisks.Items
            item.Checked = True
        Next
        window.BtnStart.PerformClick()
        Environment.SetEnvironmentVariable("STORAGE_SPACES_DRIVES", Nothing)
        Return window
    End Function

    ''' <summary>
    ''' Does what Find Disks does behind the licence gate and waits until the search enables Close.
    ''' Returns the space with the given name.
    ''' </summary>
    Private Shared Function SearchBehindTheGate(ByVal window As MainWnd, ByVal space As String) As LayoutXml.Frame
        CancelState.Cancelled = False
        window.BtnCloseFindDisks.Enabled = False
        window.MainPages.TabPages.Clear()
        window.MainPages.TabPages.Add(window.TabFindDisksProgress)
        Dim frames As New List(Of LayoutXml.Frame)
        For Each item As ListViewItem In window.ListViewPools.Items
            If item.Tag IsNot Nothing Then
                frames.Add(CType(item.Tag, LayoutXml.Frame))
            End If
        Next
        CombinationSearch.StartSearch(New List(Of Sources.Context)(EntryCodec.CheckedSources), frames)
        Assert.True(StartupTests.WaitFor(Function() window.BtnCloseFindDisks.Enabled, 120))
        Return frames.Single(Function(frame) frame.GetLabel() = space)
    End Function

    Private Shared Function LogLines(ByVal window As MainWnd) As List(Of String)
        Return window.ListViewFindDisksLog.Items.Cast(Of ListViewItem)().Select(Function(item) item.SubItems(1).Text).ToList()
    End Function

    <Fact>
    Public Sub FindDisksPutsTheParityMemberWithoutHeaderBackInItsSpace()
        Using images As New PoolImages(3)
            images.AddPool("Parity pool", 1, "Parity space", 2)
            images.WriteMetadata()
            images.WipeHeader(2)
            For column As Integer = 0 To 2
                images.Write(column, PoolImages.DiskSector(0, 0), ParitySlab(column))
            Next

            Dim window As MainWnd = ScanInWindow(images)
            Dim space As LayoutXml.Frame = SearchBehindTheGate(window, "Parity space")
            Assert.Contains("Checking physical disk structure (attempt 1): 1, 2", LogLines(window))
            Assert.Equal("Disks located: 1", LogLines(window).Last())
            Assert.StartsWith("Step ", window.LabelFindDisksProgress.Text)

            window.BtnCloseFindDisks.PerformClick()
            Dim row As ListViewItem = window.ListViewPools.Items.Cast(Of ListViewItem)().Single(Function(item) item.Tag Is space)
            Assert.Equal("OK", row.SubItems(3).Text)
            Assert.Equal(EntryCodec.CheckedSources, space._children.Select(Function(child) CType(child, LayoutXml.Segment)._source))
            ' A finished search locks further searching for the rest of the process.
            RecoveryScanner._readOnlyMode = False
        End Using
    End Sub

    <Fact>
    Public Sub FindDisksFindsTheMirrorCopyWithoutHeader()
        Using images As New PoolImages(2)
            images.AddPool("Mirror pool", 1, "Mirror space")
            images.WriteMetadata()
            images.WipeHeader(1)
            Dim slab As Byte() = MirrorSlab()
            images.Write(0, PoolImages.DiskSector(0, 0), slab)
            images.Write(1, PoolImages.DiskSector(0, 0), slab)

            Dim window As MainWnd = ScanInWindow(images)
            Dim space As LayoutXml.Frame = SearchBehindTheGate(window, "Mirror space")
            Assert.Contains("Checking partition layout: 1, 2", LogLines(window))
            Assert.Same(EntryCodec.CheckedSources(1), CType(space._children(1), LayoutXml.Segment)._source)
            Assert.Equal(LayoutXml.Redundancy.Healthy, space.AssessRedundancy())
        End Using
    End Sub

    <Fact>
    Public Sub FindDisksFindsAMirrorCopyOnALaterDiskThanItsOtherCopy()
        ' Both copies of the second pair of a four-column mirror lack their header. Member 2, the
        ' copy to locate, lies on disk 3 at slab r, after its other copy (member 3) on disk 2 at
        ' slab r + 1.
        Using images As New PoolImages(4, 3)
            images.AddPoolName("Mirror pool")
            For member As Integer = 0 To 3
                images.AddMember(member, {0, 1, 3, 2}(member))
            Next
            images.AddSpaceName(1, "Mirror space")
            Dim slab As Byte() = MirrorSlab()
            For row As Integer = 0 To 1
                For column As Integer = 0 To 3
                    images.AddExtent(1, row * 2, column, column, row + If(column = 3, 1, 0))
                Next
                images.Write(3, PoolImages.DiskSector(row, 0), slab)
                images.Write(2, PoolImages.DiskSector(row + 1, 0), slab)
            Next
            images.WriteMetadata(0, 1)

            Dim window As MainWnd = ScanInWindow(images)
            Dim space As LayoutXml.Frame = SearchBehindTheGate(window, "Mirror space")
            Assert.Equal("Disks located: 1", LogLines(window).Last())
            Assert.Same(EntryCodec.CheckedSources(3), CType(space._children(2), LayoutXml.Segment)._source)
        End Using
    End Sub

    <Fact>
    Public Sub TransformListsTheParityRowsAndMirrorCopiesThatLackAMember()
        ' A parity space (child 2 missing; row 1 lacks a column) and a mirror (children 1 and 2
        ' missing; row 0 keeps a copy, row 1 none), as DescribeFrames writes them.
        Dim frames As String = String.Join(vbCrLf, "2",
            "4", "3", "2,", "2", "0, 2, 1048578, 2097154,", "1, -1, 1048579, 2097155,",
            "2", "2", "1, 2,", "2", "0, 2, 1048578,", "1, 1048579, 2097155,")
        Assert.Equal(String.Join(vbCrLf, "1", "2", "0, 0, 1, 2, 3, True", "1, 2, 1048578, -1", "1, -1, 1048579, 2097155"), Tokenizer.Transform(2, frames))
    End Sub

    <Fact>
    Public Sub FindDisksStopsAtTheLicenceDialogAndSearchesNothing()
        Dim window As MainWnd = My.Forms.MainWnd
        window.Show()
        Assert.True(StartupTests.WaitFor(Function() Not window.TimerDelayedStart.Enabled))
        Dim page As TabPage = window.MainPages.TabPages(0)
        Dim shown As Boolean = False
        Using closer As New Windows.Forms.Timer()
            AddHandler closer.Tick, Sub()
                                        For Each dialog As LicenseDialog In Application.OpenForms.OfType(Of LicenseDialog)().ToList()
                                            shown = True
                                            dialog.Cancel_Button.PerformClick()
                                        Next
                                    End Sub
            closer.Interval = 50
            closer.Start()
            ' As after a scan that found a space lacking a member.
            window.BtnFindDisks.Enabled = True
            window.BtnFindDisks.PerformClick()
        End Using
        Assert.True(shown, "shown")
        Assert.Same(page, window.MainPages.TabPages(0))
        Assert.True(window.BtnFindDisks.Enabled, "enabled")
        Assert.False(window.BtnStop.Enabled)
    End Sub

End Class
