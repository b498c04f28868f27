Imports System.Reflection

''' <summary>
''' Tests the window's disk list. One test lists drives from a folder named by
''' STORAGE_SPACES_DRIVES, next to an opened image, and refreshes the list twice. The other adds a
''' mix of openable and failing images, then reads the error message boxes through DialogAnswerer.
''' AddDiskImages reaches the window's non-public method by reflection. DisposeRows disposes each
''' row's Sources.Context, and each Finally calls it before the test folders are deleted.
''' </summary>
Public Class DiskTests

    ''' <summary>
    ''' Calls the window's AddDiskImages for each file, as Open Disk Image does for the chosen files.
    ''' </summary>
    Friend Shared Sub AddDiskImages(ByVal window As MainWnd, ByVal ParamArray files As String())
        ' The method is found with NonPublic or Instance. If it were renamed, GetMethod would
        ' return Nothing and the first Invoke would throw.
        Dim add As MethodInfo = GetType(MainWnd).GetMethod("AddDiskImages", BindingFlags.NonPublic Or BindingFlags.Instance)
        For Each file As String In files
            ' Each path gets its own call in the order given. An exception raised inside the
            ' method arrives wrapped in a TargetInvocationException.
            add.Invoke(window, New Object() {file})
        Next
    End Sub

    Friend Shared Sub DisposeRows(ByVal view As ListView)
        For Each item As ListViewItem In view.Items
            ' Every row's Tag must hold a Sources.Context. Any other object fails the cast, and an
            ' empty Tag fails at Dispose.
            DirectCast(item.Tag, Sources.Context).Dispose()
        Next
    End Sub

    <Fact>
    Public Sub DisksListsTheDrivesOfTheFolderAndKeepsTheOpenedImages()
        Dim folder As String = Path.Combine(Path.GetTempPath(), "drives-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        ' The sizes are 3 GiB, 5 MiB and 1 MiB. SetLength sets each length without writing any
        ' data.
        Dim sizes As New Dictionary(Of String, Long) From {{"PhysicalDrive0", 3L << 30}, {"PhysicalDrive2", 5L << 20}, {"image.img", 1L << 20}}
        For Each pair As KeyValuePair(Of String, Long) In sizes
            Using stream As New FileStream(Path.Combine(folder, pair.Key), FileMode.Create)
                stream.SetLength(pair.Value)
            End Using
        Next
        Environment.SetEnvironmentVariable("STORAGE_SPACES_DRIVES", folder)
        Using window As New MainWnd()
            Try
                AddDiskImages(window, Path.Combine(folder, "image.img"))
                ' The second round checks that clicking Disks again gives the same three rows. The
                ' opened image stays first and no drive is repeated.
                For round As Integer = 1 To 2
                    window.BtnDisks.PerformButtonClick()
                    Dim rows As List(Of String) = window.ListViewDisks.Items.Cast(Of ListViewItem)().Select(Function(item) item.Text & " " & item.SubItems(1).Text).ToList()
                    ' Drive names gain the \\.\ prefix, while the image keeps its full path. Sizes
                    ' use N0, so 1L << 20 shows as 1,048,576 under a comma-grouping culture.
                    Assert.Equal(New String() {Path.Combine(folder, "image.img") & " " & (1L << 20).ToString("N0"), "\\.\PhysicalDrive0 " & (3L << 30).ToString("N0"), "\\.\PhysicalDrive2 " & (5L << 20).ToString("N0")}, rows)
                Next
                Assert.Equal("Physical drive", window.ListViewDisks.Items(1).SubItems(2).Text)
                Assert.Same(SlotRegistry._slots(2), window.ListViewDisks.Items(2).Tag)
            Finally
                DisposeRows(window.ListViewDisks)
                Environment.SetEnvironmentVariable("STORAGE_SPACES_DRIVES", Nothing)
                Directory.Delete(folder, True)
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub AnImageThatCannotBeOpenedIsReportedAndTheOthersAreAddedChecked()
        Using images As New PoolImages(2, 0)
            Dim vhdx As String = Path.Combine(images.Folder, "disk.vhdx")
            File.WriteAllBytes(vhdx, New Byte(511) {})
            Dim missing As String = Path.Combine(images.Folder, "missing.img")
            Using window As New MainWnd(), answerer As New DialogAnswerer()
                Try
                    ' A quit left on the queue by an earlier program run in this process would end the
                    ' first message box at once, unanswered.
                    Application.DoEvents()
                    ' The VHDX file and the missing file each raise one message box.
                    ' DialogAnswerer answers each with the first button, and the two pool images
                    ' open.
                    AddDiskImages(window, vhdx, images.Paths(0), missing, images.Paths(1))
                    Assert.Equal(New String() {"Error: Cannot open disk image " & vhdx & " because of: Cannot handle VHDX files", "Error: Cannot open disk image " & missing & " because of: Unable to create virtual disk for " & missing}, answerer.Seen)
                    Assert.Equal(images.Paths, window.ListViewDisks.CheckedItems.Cast(Of ListViewItem)().Select(Function(item) item.Text))
                    Assert.Equal(2, window.ListViewDisks.Items.Count)
                    Assert.True(window.BtnStart.Enabled)
                    ' Start stays enabled while any row is checked, and it turns off only when the
                    ' last row is unchecked.
                    window.ListViewDisks.Items(0).Checked = False
                    Assert.True(window.BtnStart.Enabled)
                    window.ListViewDisks.Items(1).Checked = False
                    Assert.False(window.BtnStart.Enabled)
                Finally
                    DisposeRows(window.ListViewDisks)
                End Try
            End Using
        End Using
    End Sub

End Class
