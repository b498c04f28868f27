Imports System.Diagnostics
Imports System.Xml

''' <summary>
''' Two hand-made pools, scanned once for all the save tests: the simple space "SaveSimple" on one
''' disk with two slab rows and data at a few places, and the mirror "SaveMirror" of which only the
''' first member is given.
''' </summary>
Public NotInheritable Class SavedPools
    Implements IDisposable

    Friend ReadOnly Simple As New PoolImages(1)
    Friend ReadOnly Mirror As New PoolImages(2)

    Public Sub New()
        Simple.AddPool("SavePool", 5, "SaveSimple")
        Simple.WriteMetadata()
        ' Data at the start, across the first 2 MiB boundary and in the last sector of the space.
        Dim random As New Random(1)
        For Each place As Long() In {New Long() {0, 0, 128}, New Long() {0, 4090, 12}, New Long() {1, 524287, 1}}
            Dim data(CInt(place(2)) * 512 - 1) As Byte
            random.NextBytes(data)
            Simple.Write(0, PoolImages.DiskSector(place(0), place(1)), data)
        Next

        Mirror.AddPool("MirrorPool", 6, "SaveMirror")
        Mirror.WriteMetadata(0)

        ' Frames left by other tests' scans would hide these ones as duplicates.
        ScanTests.ClearScanResults()
        RecoveryScanner.ScanDisks({New FileSourceDisk(Simple.Paths(0)), New FileSourceDisk(Mirror.Paths(0))})
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Simple.Dispose()
        Mirror.Dispose()
    End Sub

End Class

Public Class SaveTests
    Implements IClassFixture(Of SavedPools)

    Private ReadOnly _pools As SavedPools
    Private ReadOnly _window As MainWnd = My.Forms.MainWnd

    Public Sub New(ByVal pools As SavedPools)
        _pools = pools
    End Sub

    ''' <summary>
    ''' Lists the scanned pools in this thread's main window, shows the pools page and selects the
    ''' named space, as the user does before opening the save menu.
    ''' </summary>
    Private Function SelectSpace(ByVal name As String) As LayoutXml.Frame
        ' Handles what is still queued for this thread, as the idle program would; a window closed
        ' by an earlier test can leave a quit message that would end the next dialog at once.
        Application.DoEvents()
        RecoveryScanner.PopulateResults(_window.ListViewPools)
        _window.MainPages.TabPages.Clear()
        _window.MainPages.TabPages.Add(_window.TabSpacedb)
        ' The list keeps a selection only once its window exists, as it does on screen.
        Assert.NotEqual(IntPtr.Zero, _window.ListViewPools.Handle)
        Dim item As ListViewItem = _window.ListViewPools.Items.Cast(Of ListViewItem)().Last(Function(i) TypeOf i.Tag Is LayoutXml.Frame AndAlso CType(i.Tag, LayoutXml.Frame).GetLabel() = name)
        item.Selected = True
        Return CType(item.Tag, LayoutXml.Frame)
    End Function

    ''' <summary>
    ''' Clicks the menu item while a file dialog answerer types target (or cancels when cancel).
    ''' </summary>
    Private Shared Sub SaveAs(ByVal menu As ToolStripItem, ByVal target As String, Optional ByVal cancel As Boolean = False)
        Using New FileDialogAnswerer(target, cancel)
            menu.PerformClick()
        End Using
    End Sub

    Private Shared Function Run(ByVal program As String, ByVal arguments As String) As String
        Dim info As New ProcessStartInfo(program, arguments)
        info.UseShellExecute = False
        info.RedirectStandardOutput = True
        info.RedirectStandardError = True
        Using process As Process = Process.Start(info)
            Dim output As String = process.StandardOutput.ReadToEnd() & process.StandardError.ReadToEnd()
            process.WaitForExit()
            Assert.True(process.ExitCode = 0, program & " " & arguments & ": " & output)
            Return output
        End Using
    End Function

    Private Function RawImage() As String
        Dim raw As String = Path.Combine(_pools.Simple.Folder, "space.img")
        If Not File.Exists(raw) Then
            SaveAs(_window.SaveToRawSectorbysectorImageFileToolStripMenuItem, raw)
        End If
        Return raw
    End Function

    ''' <summary>
    ''' Checks that qemu-img reads the image in the given format and converts it to a copy of the
    ''' raw image.
    ''' </summary>
    Private Sub AssertQemuReadsTheRawImage(ByVal image As String, ByVal format As String)
        Assert.Contains("file format: " & format, Run("qemu-img", "info """ & image & """"))
        Dim converted As String = image & ".raw"
        Run("qemu-img", "convert -f " & format & " -O raw """ & image & """ """ & converted & """")
        Run("cmp", """" & RawImage() & """ """ & converted & """")
    End Sub

    <Fact>
    Public Sub ExportWritesTheLayoutAsXmlAndCancelWritesNothing()
        SelectSpace("SaveSimple")
        Dim target As String = Path.Combine(_pools.Simple.Folder, "layout.xml")
        SaveAs(_window.ExportFenmeRioXMLFileToolStripMenuItem, target, True)
        Assert.False(File.Exists(target))

        SaveAs(_window.ExportFenmeRioXMLFileToolStripMenuItem, target)
        Dim document As New XmlDocument()
        document.Load(target)
        Dim frame As XmlElement = document.DocumentElement
        Assert.Equal(StringTable.GetString(-1707685473), frame.Name)
        Assert.Equal("1", frame.GetAttribute(StringTable.GetString(-1707685501)))
        Assert.Equal(StringTable.GetString(-1707685462), frame.GetAttribute(StringTable.GetString(-1707685443)))
        Dim disk As XmlElement = CType(frame.SelectSingleNode(StringTable.GetString(-1707685744)), XmlElement)
        Assert.Equal(_pools.Simple.Paths(0), disk.GetAttribute(StringTable.GetString(-1707685747)))
        Assert.Equal(2, frame.SelectNodes(StringTable.GetString(-1707685427)).Count)
    End Sub

    <Fact>
    Public Sub TheRawImageHoldsWhatTheSpaceReadsAtEachOffset()
        Dim frame As LayoutXml.Frame = SelectSpace("SaveSimple")
        Dim raw As String = RawImage()
        Assert.Equal(frame.Span * 512, New FileInfo(raw).Length)
        Using stream As New FileStream(raw, FileMode.Open, FileAccess.Read)
            For Each sector As Long In {0L, 127L, 128L, 4095L, 4096L, 4101L, 524288L, frame.Span - 1}
                Dim expected As Byte() = ScanTests.ReadVolume(frame, sector)
                Dim actual(511) As Byte
                stream.Position = sector * 512
                stream.Read(actual, 0, 512)
                Assert.Equal(expected, actual)
            Next
        End Using
    End Sub

    <Fact>
    Public Sub QemuReadsTheVhdAsTheRawImage()
        SelectSpace("SaveSimple")
        Dim vhd As String = Path.Combine(_pools.Simple.Folder, "space.vhd")
        SaveAs(_window.SaveToVHDToolStripMenuItem, vhd)
        AssertQemuReadsTheRawImage(vhd, "vpc")
    End Sub

    <Fact>
    Public Sub QemuReadsTheVhdxAsTheRawImage()
        SelectSpace("SaveSimple")
        Dim vhdx As String = Path.Combine(_pools.Simple.Folder, "space.vhdx")
        SaveAs(_window.SaveToVHDXToolStripMenuItem, vhdx)
        Run("qemu-img", "check -f vhdx """ & vhdx & """")
        AssertQemuReadsTheRawImage(vhdx, "vhdx")
    End Sub

    <Fact>
    Public Sub AMirrorWithAMemberMissingAsksFirstAndNoSavesNothing()
        SelectSpace("SaveMirror")
        Dim target As String = Path.Combine(_pools.Mirror.Folder, "mirror.img")
        Using answerer As New DialogAnswerer("No")
            SaveAs(_window.SaveToRawSectorbysectorImageFileToolStripMenuItem, target)
            Assert.Equal({"Warning: The redundancy of this volume is insufficient. Continue anyway?"}, answerer.Seen)
        End Using
        Assert.False(File.Exists(target))
    End Sub

    ''' <summary>
    ''' Answers the file dialogs shown while it lives: types target as the file name, then clicks
    ''' Save, or Cancel when cancel is set.
    ''' </summary>
    Private NotInheritable Class FileDialogAnswerer
        Implements IDisposable

        Private WithEvents _timer As New Timer() With {.Interval = 50}
        Private ReadOnly _target As String
        Private ReadOnly _cancel As Boolean

        Friend Sub New(ByVal target As String, ByVal cancel As Boolean)
            _target = target
            _cancel = cancel
            _timer.Start()
        End Sub

        Private Sub Answer(ByVal sender As Object, ByVal e As EventArgs) Handles _timer.Tick
            For Each form As Form In Application.OpenForms.Cast(Of Form)().ToList()
                If Not form.Visible OrElse form.GetType().Name <> "DialogForm" Then
                    Continue For
                End If
                Dim controls As List(Of Control) = form.Controls.Cast(Of Control)().ToList()
                controls.OfType(Of ComboBox)().First(Function(c) c.DropDownStyle = ComboBoxStyle.DropDown).Text = _target
                controls.OfType(Of Button)().First(Function(b) b.Text = If(_cancel, "Cancel", "Save")).PerformClick()
            Next
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            _timer.Dispose()
        End Sub

    End Class

End Class
