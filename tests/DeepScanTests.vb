Imports System.Reflection

Public Class DeepScanTests

    ''' <summary>
    ''' Empties the deep-scan state, as on a fresh start, and checks the image disks.
    ''' </summary>
    Friend Shared Sub StartState(ByVal images As PoolImages)
        bl.Scanned.Clear()
        bl.Volumes.Clear()
        bl.Items.Clear()
        EntryCodec.agj.Clear()
        EntryCodec.ags.Clear()
        EntryCodec.agm.Clear()
        EntryCodec.agl.Clear()
        BatchCodec.aam.Clear()
        BatchCodec.aaq.Clear()
        ClusterBuilder.Results.Clear()
        CancelState.bhz = False
        EntryCodec.ago = images.Paths.Select(Function(p) CType(New FileSourceDisk(p), Sources.Context)).ToArray()
        EntryCodec.agp = EntryCodec.ago.Length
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
                bl.Place(v, kind, width, r, column, sector)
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
    ''' Runs a private handler of the window whose folder dialog is answered OK on folder; returns
    ''' the message boxes it showed.
    ''' </summary>
    Friend Shared Function RunWithFolder(ByVal window As MainWnd, ByVal handler As String, ByVal folder As String) As List(Of String)
        window.FolderBrowserDeepScan.SelectedPath = folder
        Dim shown As New List(Of Form)
        Using clicker As New Timer() With {.Interval = 250}, answerer As New DialogAnswerer()
            ' The dialog is answered on the tick after the one that first sees it, once it has
            ' settled on the folder.
            AddHandler clicker.Tick, Sub()
                                         For Each dialog As Form In Application.OpenForms.Cast(Of Form)().Where(Function(f) f.Visible AndAlso f.Text = "Browse For Folder").ToList()
                                             If shown.Contains(dialog) Then dialog.AcceptButton.PerformClick() Else shown.Add(dialog)
                                         Next
                                     End Sub
            clicker.Start()
            Dim parameters As Object() = If(handler = "RunDeepScan", Nothing, {Nothing, EventArgs.Empty})
            ' Mono's folder dialog now and then returns Cancel without showing; the handler then
            ' ends at once, and is run again.
            For attempt As Integer = 1 To 3
                GetType(MainWnd).GetMethod(handler, Hidden).Invoke(window, parameters)
                If shown.Count > 0 Then Exit For
            Next
            Return answerer.Seen
        End Using
    End Function

    ''' <summary>
    ''' Runs Deep Scan's work in the window past both gates: the licence check and the signature
    ''' download, whose loaded flag is set as after a successful download.
    ''' </summary>
    Private Shared Function RunBehindTheGates(ByVal window As MainWnd, ByVal folder As String) As List(Of String)
        Dim loaded As FieldInfo = GetType(MainWnd).Assembly.GetType("StorageSpacesRecovery.FileSignatures").GetField("loaded", BindingFlags.NonPublic Or BindingFlags.Static)
        loaded.SetValue(Nothing, True)
        Try
            Return RunWithFolder(window, "RunDeepScan", folder)
        Finally
            loaded.SetValue(Nothing, False)
        End Try
    End Function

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
                Assert.Empty(RunBehindTheGates(window, data.Folder))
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
    Public Sub StopEndsTheDeepScanAndReturnsToThePoolsPage()
        Using images As New PoolImages(3, 6), data As New PoolImages(0)
            WriteVolume(images, LayoutTypes.BoundKind.Parity, {0, 1, 2}, 0, 2, 16)
            StartState(images)
            Dim window As MainWnd = LoadedWindow()
            Using stopper As New Timer() With {.Interval = 100}
                ' Stop is pressed once the engine runs, as the user does on the progress page.
                AddHandler stopper.Tick, Sub()
                                             If Not bl.xt() AndAlso window.BtnStop.Enabled Then window.BtnStop.PerformClick()
                                         End Sub
                stopper.Start()
                Try
                    Assert.Empty(RunBehindTheGates(window, data.Folder))
                    Assert.True(CancelState.bhz)
                    Assert.Empty(ClusterBuilder.Results)
                    Assert.InRange(bl.Scanned.Count, 0, 17)
                    Assert.Same(window.TabSpacedb, window.MainPages.TabPages(0))
                    Assert.True(window.BtnDeepScan.Enabled)
                Finally
                    CancelState.bhz = False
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
