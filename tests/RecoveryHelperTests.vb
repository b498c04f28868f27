''' <summary>
''' Start Recovery: the space's layout goes to the helper program registered under
''' HKLM\Software\Recovery Explorer Standard. Each test starts without that key and puts back what
''' was there before.
''' </summary>
Public Class RecoveryHelperTests
    Implements IDisposable

    ''' <summary>
    ''' The key is under HKLM, so the constructor and Dispose both need write access to the local
    ''' machine hive for these tests to run.
    ''' </summary>
    Private Const KeyName As String = "Software\Recovery Explorer Standard"
    ''' <summary>
    ''' Maps each value name of the key to its value as it stood before the test; stays Nothing when
    ''' the key did not exist, which tells Dispose not to recreate it.
    ''' </summary>
    Private ReadOnly _saved As Dictionary(Of String, Object)

    Public Sub New()
        ' OpenSubKey returns Nothing for an absent key, so nothing is saved and _saved stays
        ' Nothing.
        Using key As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(KeyName)
            If key IsNot Nothing Then
                _saved = key.GetValueNames().ToDictionary(Function(name) name, Function(name) key.GetValue(name))
            End If
        End Using
        ' Passing False lets the delete pass quietly when the key is already absent.
        Microsoft.Win32.Registry.LocalMachine.DeleteSubKeyTree(KeyName, False)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Deleting first drops any value the test added, so only the saved values come back.
        Microsoft.Win32.Registry.LocalMachine.DeleteSubKeyTree(KeyName, False)
        If _saved IsNot Nothing Then
            ' SetValue without a kind picks each value's registry type from the .NET type of the
            ' saved object.
            Using key As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.CreateSubKey(KeyName)
                For Each value As KeyValuePair(Of String, Object) In _saved
                    key.SetValue(value.Key, value.Value)
                Next
            End Using
        End If
        ' The next use of My.Forms.MainWnd then builds a fresh window, so list rows and selection
        ' from this test do not reach the next one.
        My.Forms.MainWnd = Nothing
    End Sub

    <Fact>
    Public Sub StartRecoveryWritesTheLayoutAndStartsTheRegisteredHelper()
        Using images As New PoolImages(1)
            images.AddPool("Pool", 5, "Vol")
            images.WriteMetadata()
            ' The trailing separator matters because the expected file path is formed by plain
            ' concatenation onto this folder.
            Dim installDir As String = Path.Combine(images.Folder, "helper") & Path.DirectorySeparatorChar
            Directory.CreateDirectory(installDir)
            ' CodeBase is a file URI, so it goes through Uri.LocalPath before the test assembly's
            ' folder can be taken from it.
            Dim tests As String = Path.GetDirectoryName(New Uri(GetType(RecoveryHelperTests).Assembly.CodeBase).LocalPath)
            Using key As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.CreateSubKey(KeyName)
                key.SetValue("Installation Dir", installDir)
                key.SetValue("Json Helper Filename", Path.GetFullPath(Path.Combine(tests, "..", "..", "..", "..", "stubs", "recovery-helper")))
            End Using

            ' The scan keeps results in shared fields, so they are emptied first; then the one
            ' space frame comes from this test's image.
            ScanTests.ClearScanResults()
            RecoveryScanner.ScanDisks({New FileSourceDisk(images.Paths(0))})
            Dim window As MainWnd = My.Forms.MainWnd
            RecoveryScanner.PopulateResults(window.ListViewPools)
            window.MainPages.SelectedTab = window.TabSpacedb
            ' Mono lists a ListView's selected items only once its window exists.
            Assert.NotEqual(IntPtr.Zero, window.ListViewPools.Handle)
            ' Only space rows carry a Frame in their Tag, and the last such row is the space of
            ' this single pool; the button acts on the selected row.
            window.ListViewPools.Items.Cast(Of ListViewItem)().Last(Function(item) TypeOf item.Tag Is LayoutXml.Frame).Selected = True
            Using answerer As New DialogAnswerer("No")
                window.BtnRunFenmeRio.PerformClick()
                ' The file name is joined to the folder with the separator string.
                Dim written As String = installDir & StringTable.GetString(-1707701519) & "strefaBlocks.xml"
                Dim log As String = Path.Combine(installDir, "recovery-helper.log")
                ' The helper runs apart from this thread, so the test pumps messages until the
                ' stub has written its log, for up to ten seconds.
                Assert.True(StartupTests.WaitFor(Function() File.Exists(log)))
                Assert.Empty(answerer.Seen)
                Assert.Equal("received: " & written, File.ReadAllText(log).Trim())
                Dim lines As String() = File.ReadAllLines(written)
                ' The BOM is stripped because the writer may put one before the declaration.
                Assert.Equal("<?xml version=""1.0"" encoding=""utf-8""?>", lines(0).TrimStart(ChrW(&HFEFF)))
                Assert.Equal("<!--" & DeviceProbe.DescribeSystem() & "-->", lines(1))
                ' The fourth line must name the scanned image file, showing that the disk path
                ' went into the layout.
                Assert.Contains(images.Paths(0), lines(3))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub WithoutTheKeyItAsksToRerunAndNoReturnsToTheWindow()
        Dim window As MainWnd = My.Forms.MainWnd
        Using answerer As New DialogAnswerer("No")
            ' With the key removed in the constructor, the export shows one dialog; answering No
            ' makes it return False and leave the window open.
            Assert.False(ReportExporter.ExportConfig(New LayoutXml.Frame(1, LayoutTypes.BoundKind.Simple, "Vol"), window))
            Assert.Equal(1, answerer.Seen.Count)
            Assert.StartsWith("Re-run?: The Windows Registry values used by this tool could not be found.", answerer.Seen(0))
        End Using
        Assert.False(window.IsDisposed)
    End Sub

End Class
