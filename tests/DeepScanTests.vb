Imports System.Reflection

Public Class DeepScanTests

    ''' <summary>
    ''' Empties the deep-scan state, as on a fresh start, and checks the image disks.
    ''' </summary>
    Friend Shared Sub StartState(ByVal images As PoolImages)
        DeepScan.Scanned.Clear()
        DeepScan.Volumes.Clear()
        DeepScan.Items.Clear()
        EntryCodec.SlabStructures.Clear()
        EntryCodec.PointerTargets.Clear()
        EntryCodec.SlabReferences.Clear()
        EntryCodec.SlabReferrers.Clear()
        BatchCodec.SlabStates.Clear()
        BatchCodec.SlabLinks.Clear()
        ClusterBuilder.Results.Clear()
        CancelState.Cancelled = False
        EntryCodec.CheckedSources = images.Paths.Select(Function(p) CType(New FileSourceDisk(p), Sources.Context)).ToArray()
        EntryCodec.CheckedSourceCount = EntryCodec.CheckedSources.Length
    End Sub

    Friend Shared Function FileRecord(ByVal number As Long) As Byte()
        Dim record(511) As Byte
        Text.Encoding.ASCII.GetBytes("FILE").CopyTo(record, 0)
        record(6) = 3
        BitConverter.GetBytes(CUInt(number)).CopyTo(record, 44)
        Return record
    End Function

    ''' <summary>
    ''' Writes an NTFS volume of a space whose metadata is gone: a boot sector at volume sector 0
    ''' (MFT at cluster mftCluster, 8 sectors a cluster) and, in the first units of each of the
    ''' six rows, a FILE record numbered by its place after the MFT start, at sector shift of
    ''' its unit. Slab row r of column c lies on disks(c) in image slab firstSlab + r.
    ''' </summary>
    Friend Shared Function WriteVolume(ByVal images As PoolImages, ByVal kind As LayoutTypes.BoundKind, ByVal disks As Integer(), ByVal firstSlab As Integer, ByVal mftCluster As Integer, ByVal shift As Integer) As Dictionary(Of Long, Long)
        Dim width As Integer = disks.Length
        Dim dataColumns As Integer = If(kind = LayoutTypes.BoundKind.Parity, width - 1, width)
        Dim written As New Dictionary(Of Long, Long)
        Dim boot(511) As Byte
        Text.Encoding.ASCII.GetBytes("NTFS    ").CopyTo(boot, 3)
        BitConverter.GetBytes(CUShort(512)).CopyTo(boot, 11)
        boot(13) = 8
        BitConverter.GetBytes(CLng(mftCluster)).CopyTo(boot, 48)
        boot(510) = &H55
        boot(511) = &HAA
        images.Write(disks(0), PoolImages.DiskSector(firstSlab, 0), boot)
        For row As Integer = 0 To 5
            For unit As Integer = 0 To width - 1
                Dim v As Long = (CLng(row) * dataColumns * 1024 + unit) * 512 + shift
                Dim number As Long = (v - mftCluster * 8) \ 2
                Dim r As Long, column As Integer, sector As Long
                DeepScan.Place(v, kind, width, r, column, sector)
                images.Write(disks(column), PoolImages.DiskSector(firstSlab + r, sector), FileRecord(number))
                written.Add(v, number)
            Next
        Next
        Return written
    End Function

    Private Shared ReadOnly Hidden As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Instance

    ''' <summary>
    ''' A main window past its Load handler, as the program shows it, without the start-up
    ''' listing of the computer's disks.
    ''' </summary>
    Friend Shared Function LoadedWindow() As MainWnd
        Dim window As New MainWnd()
        GetType(MainWnd).GetMethod("cMain_Load", Hidden).Invoke(window, {Nothing, EventArgs.Empty})
        window.TimerDelayedStart.Enabled = False
        Return window
    End Function

    ''' <summary>
    ''' Runs a private handler of the window whose folder dialogs are answered OK, on the first
    ''' folder until a message box is answered and on the next one after it; returns the message
    ''' boxes it showed.
    ''' </summary>
    Friend Shared Function RunWithFolder(ByVal window As MainWnd, ByVal handler As String, ByVal ParamArray folders As String()) As List(Of String)
        Dim pending As New Queue(Of String)(folders)
        window.FolderBrowserDeepScan.SelectedPath = pending.Dequeue()
        Dim shown As New List(Of Form)
        Dim seen As Integer = 0
        Using clicker As New Timer() With {.Interval = 250}, answerer As New DialogAnswerer()
            answerer.Answering = Sub()
                                     If pending.Count > 0 Then window.FolderBrowserDeepScan.SelectedPath = pending.Dequeue()
                                 End Sub
            ' A dialog is answered on the tick after the one that first sees it, once it has
            ' settled on the folder.
            AddHandler clicker.Tick, Sub()
                                         For Each dialog As Form In Application.OpenForms.Cast(Of Form)().Where(Function(f) f.Visible AndAlso f.Text = "Browse For Folder").ToList()
                                             If Not shown.Contains(dialog) Then
                                                 shown.Add(dialog)
                                                 seen += 1
                                             Else
                                                 shown.Remove(dialog)
                                                 dialog.AcceptButton.PerformClick()
                                             End If
                                         Next
                                     End Sub
            clicker.Start()
            Dim parameters As Object() = If(handler = "RunDeepScan", Nothing, {Nothing, EventArgs.Empty})
            ' Mono's folder dialog now and then returns Cancel without showing; the handler then
            ' ends at once, and is run again.
            For attempt As Integer = 1 To 3
                GetType(MainWnd).GetMethod(handler, Hidden).Invoke(window, parameters)
                If seen > 0 Then Exit For
            Next
            Return answerer.Seen
        End Using
    End Function

    ''' <summary>
    ''' Runs Deep Scan's work (RunDeepScan, or the handler of Load... that leads to it) in the
    ''' window past both gates: the licence check and the signature download, whose loaded flag is
    ''' set as after a successful download.
    ''' </summary>
    Friend Shared Function RunBehindTheGates(ByVal window As MainWnd, ByVal handler As String, ByVal ParamArray folders As String()) As List(Of String)
        Dim loaded As FieldInfo = GetType(FileSignatures).GetField("loaded", BindingFlags.NonPublic Or BindingFlags.Static)
        loaded.SetValue(Nothing, True)
        Try
            Return RunWithFolder(window, handler, folders)
        Finally
            loaded.SetValue(Nothing, False)
        End Try
    End Function

    ''' <summary>
    ''' Adds a file signature of these bytes, every mask bit set, at a fixed offset in the sector,
    ''' as the loaded definitions do; returns its index.
    ''' </summary>
    Private Shared Function AddFixedSignature(ByVal offset As Integer, ByVal bytes As Byte()) As Integer
        Dim mask As Byte() = bytes.Select(Function(b) CByte(255)).ToArray()
        GetType(FileSignatures).GetMethod("AddSignature", BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, {StringTable.GetString(-1707699622), mask, bytes, False, offset, 512})
        Return GetType(FileSignatures).GetField("signatures", BindingFlags.NonPublic Or BindingFlags.Static).GetValue(Nothing).Count - 1
    End Function

    ''' <summary>
    ''' A signature of two and one of three leading bytes at offset 509: each is found in the
    ''' first sector, and its first three bytes at the end of the last sector, where it would run
    ''' past the buffer, are skipped.
    ''' </summary>
    <Fact>
    Public Sub FixedOffsetSignaturesRunningPastTheBufferAreNotFound()
        Dim bytes As Byte()() = {New Byte() {&H12, &H34, 0, &H56}, New Byte() {&HAB, &HCD, &HEF, 1}}
        Dim rule As New FileSignatures.NameSignatureRule() With {.SignatureIndices = bytes.Select(Function(sig) AddFixedSignature(509, sig)).ToList()}
        EntryCodec.SlabStructures.Clear()
        EntryCodec.SlabStructures.Add(0, New List(Of Fingerprints.Fingerprint) From {rule})
        Try
            FileSignatures.BuildSignatureTables()
            For i As Integer = 0 To bytes.Length - 1
                Dim data(1023) As Byte
                bytes(i).CopyTo(data, 509)
                Array.Copy(bytes(i), 0, data, 1021, 3)
                Dim found As HashSet(Of Integer) = FileSignatures.FindMatches(data)(rule.SignatureIndices(i))
                Assert.True(found.Contains(0) And found.Count = 1)
            Next
        Finally
            EntryCodec.SlabStructures.Clear()
            For Each name As String In {"signatures", "signaturesByName", "twoByteSignatures", "threeByteSignatures"}
                GetType(FileSignatures).GetField(name, BindingFlags.NonPublic Or BindingFlags.Static).GetValue(Nothing).Clear()
            Next
        End Try
    End Sub

    ''' <summary>
    ''' A segment block (tag 18538067, size 1024) in the last sector of a 262144-byte buffer, as
    ''' at the end of a slab, whose first child (114D9B74, size 1024) runs past it is no header.
    ''' </summary>
    <Fact>
    Public Sub ASegmentWhoseFirstChildRunsPastTheBufferIsNoHeader()
        Dim data(262143) As Byte
        Dim p As Integer = data.Length - 512
        Dim block As Byte() = {&H18, &H53, &H80, &H67, &H44, 0, &H11, &H4D, &H9B, &H74, &H44, 0}
        block.CopyTo(data, p)
        Assert.Null(Signatures.TaggedBlockSignature.ParseBlocks(data, p))
    End Sub

    <Fact>
    Public Sub TheDeepScanFindsAParitySpaceWithoutMetadataAndListsItOnTheVolumesPage()
        Using images As New PoolImages(3, 6), data As New PoolImages(0)
            Dim written As Dictionary(Of Long, Long) = WriteVolume(images, LayoutTypes.BoundKind.Parity, {0, 1, 2}, 0, 2, 16)
            For disk As Integer = 0 To 2
                images.WipeHeader(disk)
            Next
            StartState(images)
            Dim window As MainWnd = LoadedWindow()
            Try
                Assert.Empty(RunBehindTheGates(window, "RunDeepScan", data.Folder))
                Assert.True(File.Exists(Path.Combine(data.Folder, "deepscan.dat")))

                Dim frame As LayoutXml.Frame = ClusterBuilder.Results.Single()
                Assert.Equal(LayoutTypes.BoundKind.Parity, frame.GetMode())
                Assert.Equal(3, frame.GetWidth())
                For Each record As KeyValuePair(Of Long, Long) In written
                    Dim block As SectorModule.Sector = Nothing
                    Assert.True(frame.TryGetBlock(record.Key, block))
                    Assert.Equal(FileRecord(record.Value), block.Bytes)
                Next
                For Each label As Label In {window.LabelP1, window.LabelP2, window.LabelP3}
                    Assert.EndsWith(" - done", label.Text)
                Next

                Assert.Same(window.TabVolumes, window.MainPages.TabPages(0))
                Dim row As ListViewItem = window.ListViewVolumes.Items.Cast(Of ListViewItem)().Single()
                Assert.Equal(LayoutXml.ModeName(LayoutTypes.BoundKind.Parity), row.SubItems(1).Text)
                Assert.Equal("Size: " & StringUtils.FormatByteSize(6L * 2 * 268435456), row.SubItems(3).Text)
                Assert.Same(frame, row.Tag)
            Finally
                window.Dispose()
                Launcher._mainWindow = Nothing
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub ThePlanForAParityVolumeNamesNoOtherLayout()
        ' The records the parity test writes, fed to Planner as the scan's layout phase feeds it.
        Planner.ResetIndexes()
        Planner.SimpleCandidates.Clear()
        Planner.ParityCandidates.Clear()
        For row As Integer = 0 To 5
            For unit As Integer = 0 To 2
                Dim v As Long = (row * 2048L + unit) * 512 + 16
                Dim r As Long, column As Integer, sector As Long
                DeepScan.Place(v, LayoutTypes.BoundKind.Parity, 3, r, column, sector)
                Planner.AddSecondaryEntry(EntryCodec.NtfsFsStartType.Mft, (v - 16) \ 2, 0, sector)
                Planner.AddPrimaryEntry(EntryCodec.NtfsFsStartType.Mft, (v - 16) \ 2, 0, v)
            Next
        Next
        Planner.RunAnalysis()
        Assert.Empty(Planner.SimpleCandidates.Concat(Planner.ParityCandidates).Where(Function(c) c.Kind <> LayoutTypes.BoundKind.Parity OrElse c.Period <> 3))
    End Sub

    <Fact>
    Public Sub StopEndsTheDeepScanAndReturnsToThePoolsPage()
        Using images As New PoolImages(3, 6), data As New PoolImages(0)
            WriteVolume(images, LayoutTypes.BoundKind.Parity, {0, 1, 2}, 0, 2, 16)
            StartState(images)
            Dim window As MainWnd = LoadedWindow()
            Using stopper As New Timer() With {.Interval = 100}
                ' Stop is pressed once the engine runs, as the user does on the progress page.
                AddHandler stopper.Tick, Sub()
                                             If Not DeepScan.IsFinished() AndAlso window.BtnStop.Enabled Then window.BtnStop.PerformClick()
                                         End Sub
                stopper.Start()
                Try
                    Assert.Empty(RunBehindTheGates(window, "RunDeepScan", data.Folder))
                    Assert.True(CancelState.Cancelled)
                    Assert.Empty(ClusterBuilder.Results)
                    Assert.InRange(DeepScan.Scanned.Count, 0, 17)
                    Assert.Same(window.TabSpacedb, window.MainPages.TabPages(0))
                    Assert.True(window.BtnDeepScan.Enabled)
                Finally
                    CancelState.Cancelled = False
                    window.Dispose()
                    Launcher._mainWindow = Nothing
                End Try
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub DeepScanRefusesAFolderThatIsNotEmpty()
        Using images As New PoolImages(1, 0)
            Using window As MainWnd = LoadedWindow()
                window.BtnDeepScan.Enabled = True
                Assert.Equal({"Error: Please select an empty folder."}, RunWithFolder(window, "RunDeepScan", images.Folder))
                Assert.True(window.BtnDeepScan.Enabled)
            End Using
            Assert.False(File.Exists(Path.Combine(images.Folder, "deepscan.dat")))
        End Using
    End Sub

    <Fact>
    Public Sub DeepScanAsUsersSeeItStopsAtTheSignatureDownload()
        Using images As New PoolImages(1, 0), data As New PoolImages(0)
            StartState(images)
            Using window As MainWnd = LoadedWindow()
                Dim seen As String = RunWithFolder(window, "RunDeepScan", data.Folder).Single()
                Assert.StartsWith("Error: Cannot start the deep scan: ", seen)
                Assert.True(seen.Length > "Error: Cannot start the deep scan: ".Length)
            End Using
            Assert.Empty(Directory.GetFiles(data.Folder))
        End Using
    End Sub

End Class
