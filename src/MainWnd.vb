' Drives a disk recovery workflow from one window. It lists disk sources, scans the checked ones
' into a pool list, and can search combinations for missing disks or run a deep scan that fills a
' volume list. A frame selected in either list can then be exported as XML, a raw image, VHD or
' VHDX. Only one tab page is attached at a time, and every switch goes through ShowInTabPage. The
' handlers share EntryCodec.CheckedSources, CancelState.Cancelled and
' RecoveryScanner._readOnlyMode. A timer turns the three phase progress values into bars and
' remaining-time labels, and a cached checksum gates the licensed scans.
#Region "Imports"

Imports System.IO
Imports System.Text
Imports System.Xml

#End Region

''' <summary>
''' Event handlers move the user through the pages, and the nested comparers sort the volume list by
''' the columns that ShowStoragePoolInfoTree fills.
''' </summary>
Public Class MainWnd

#Region "Member variables"

    ''' <summary>
    ''' These references keep the pages reachable after Load removes them from MainPages, so
    ''' ShowInTabPage can attach them again later.
    ''' </summary>
    Private tabDisksVar As TabPage = Nothing
    Private tabDeepScanVar As TabPage = Nothing
    Private tabVolumesVar As TabPage = Nothing
    Private tabSpacedbVar As TabPage = Nothing
    Private tabFindDisksVar As TabPage = Nothing

    ''' <summary>
    ''' Per-phase start time of the remaining-time estimate. Nothing means no baseline yet, and the
    ''' first nonzero progress seen by ShowRemainingTime sets it.
    ''' </summary>
    Private dtP1Start As DateTime = Nothing
    Private dtP2Start As DateTime = Nothing
    Private dtP3Start As DateTime = Nothing
    ''' <summary>
    ''' Progress value at the moment the start time was taken, so the estimate counts only the work
    ''' done since then.
    ''' </summary>
    Private iP1BeforeStart As Integer = 0
    Private iP2BeforeStart As Integer = 0
    Private iP3BeforeStart As Integer = 0
    ''' <summary>
    ''' Progress value behind the last estimate shown. A tick with the same value keeps the label
    ''' text unchanged.
    ''' </summary>
    Private iP1BeforeDone As Integer = 0
    Private iP2BeforeDone As Integer = 0
    Private iP3BeforeDone As Integer = 0

    ''' <summary>
    ''' Checksum for which a license was last accepted, letting CheckLicense return at once while
    ''' BlockHasher.Checksum still matches it.
    ''' </summary>
    Private strLicensedChecksum As String = String.Empty

#End Region

    Public Sub New()

        ' Call required by Windows Form Designer
        InitializeComponent()

    End Sub

    ''' <summary>
    ''' Rebuilds the disk list from the slot registry, then adds one row per source that is not a
    ''' FileSourceDisk. File images enter the list only through AddDiskImages. The timer also calls
    ''' this with Nothing arguments, and neither argument is read.
    ''' </summary>
    Private Sub BtnDisks_ButtonClick( _
            ByVal sender As Object, _
            ByVal e As System.EventArgs) _
            Handles BtnDisks.ButtonClick

        SlotRegistry.SyncSlotsWithListView(ListViewDisks)
        SlotRegistry.InitializeSlots(True)

        ' Each row is filled by the source itself, and FillListItem receives the list view so the
        ' row can match its columns.
        For Each oSource As Sources.Context In SlotRegistry._slots.Values
            If Not TypeOf oSource Is FileSourceDisk Then
                Dim oListItem As New ListViewItem()
                oSource.FillListItem(oListItem, ListViewDisks)
                ListViewDisks.Items.Add(oListItem)
            End If
        Next

        ProgressDialog.HideProgress()
    End Sub

    Private Sub ListViewDisks_ItemChecked( _
            ByVal sender As Object, _
            ByVal e As System.Windows.Forms.ItemCheckedEventArgs) _
            Handles ListViewDisks.ItemChecked

        ' Start stays enabled only while at least one disk is checked, which is the condition
        ' btnStart_Click asserts.
        BtnStart.Enabled = ListViewDisks.CheckedIndices.Count > 0

    End Sub

    ''' <summary>
    ''' Shows exactly one page by removing all others, so MainPages.SelectedTab is always tabNew
    ''' afterwards, and GetSelectedFrame relies on that.
    ''' </summary>
    Private Sub ShowInTabPage(ByVal tabNew As TabPage)
        ' Remove selection from list boxes
        ListViewPools.SelectedItems.Clear()
        ' Clearing a selection raises ListViewLayouts_SelectedIndexChanged, which disables the
        ' save and export buttons, so a selection on a page about to be hidden cannot stay active.
        ListViewVolumes.SelectedItems.Clear()

        ' Set the new visible tab page
        ' No page is selected while they are removed: Mono's TabControl would otherwise look up
        ' the removed selected page when the focus moves on.
        MainPages.SelectedIndex = -1
        MainPages.TabPages.Clear()
        MainPages.TabPages.Add(tabNew)
        MainPages.SelectedIndex = 0
    End Sub

    ''' <summary>
    ''' Registers the form with Launcher, hides the tab headers, fits the page area under the
    ''' toolbar and leaves only the disk page attached. The first disk scan is deferred to
    ''' TimerDelayedStart.
    ''' </summary>
    Private Sub cMain_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Provide a reference to ourself
        Launcher._mainWindow = Me

        ' Set the window title with version info
        Text = "Storage Spaces Recovery " + DeviceProbe.GetMajorVersion().ToString()

        ' This will hide tabs - quite convenient to cope when screen is low resultion
        With MainPages
            ' Owner draw with a fixed 1-pixel item height leaves the header strip almost no room,
            ' so pages are switched only from code.
            .DrawMode = TabDrawMode.OwnerDrawFixed
            .ItemSize = New Size(0, 1) ' Dirty hack so that tabs takes no place
            .SizeMode = TabSizeMode.Fixed

            ' Tool strip (with big icons) can be quite big, shrink page
            .Top = ToolStrip1.Bottom - (.Height - TabSpacedb.Height) + 1
            ' Stretches the control to one pixel above the bottom of the client area.
            .Height = ClientRectangle.Bottom - .Top - 1

            ' Remember the initial pages
            tabDisksVar = TabDisks
            tabDeepScanVar = TabDeepScanProgress
            tabVolumesVar = TabVolumes
            tabSpacedbVar = TabSpacedb
            tabFindDisksVar = TabFindDisksProgress

            ' Start with tab on physical disks
            .TabPages.Remove(TabDeepScanProgress)
            .TabPages.Remove(TabVolumes)
            .TabPages.Remove(TabSpacedb)
            .TabPages.Remove(TabFindDisksProgress)
        End With

        ' The pages hold rich text boxes, which are reachable through the Get...RichTextBox
        ' accessors near the end of the class.
        RtfTextInitializer.LoadRtfContent()

        ' make sure we can display the progress....
        TimerDelayedStart.Enabled = True

    End Sub

    ''' <summary>
    ''' Records the checked sources, resets progress, shows the pool page and runs hashing, disk
    ''' scanning and result listing in that order on the calling thread. Both lists are written to
    ''' the trace log before and after the scan.
    ''' </summary>
    Private Sub btnStart_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnStart.Click
        Dim ListViewReference As ListView = ListViewDisks

        Trace.Assert(ListViewReference.CheckedItems.Count > 0)

        ' Create array of checked disk images
        Dim iIndex As Integer = 0
        ' ReDim takes the upper bound, so Count - 1 gives exactly Count slots. For example, 3
        ' checked items give indices 0 to 2, filled in CheckedItems order.
        ReDim EntryCodec.CheckedSources(ListViewReference.CheckedItems.Count - 1)
        EntryCodec.CheckedSourceCount = EntryCodec.CheckedSources.Length
        For Each oItem As ListViewItem In ListViewReference.CheckedItems
            ' Each row's Tag holds its Sources.Context, as set by FillListItem, and the cast
            ' throws if a row carries another type.
            EntryCodec.CheckedSources(iIndex) = CType(oItem.Tag, Sources.Context)
            iIndex += 1
        Next

        ' Dump to trace output
        TraceLog.WriteLine("Images to scan")
        DumpListView(ListViewDisks)
        ResetProgress()

        ' Switch to disks in pool
        ShowInTabPage(tabSpacedbVar)

        ' Disable start button
        BtnStart.Enabled = False
        ' Disk enumeration is locked once a scan has started. Start can become enabled again only
        ' through the ItemChecked handler.
        BtnDisks.Enabled = False

        ' This is the only place in the form that calls ComputeAll, while CheckLicense compares
        ' BlockHasher.Checksum later.
        BlockHasher.ComputeAll(EntryCodec.CheckedSources)
        RecoveryScanner.ScanDisks(EntryCodec.CheckedSources)
        RecoveryScanner.PopulateResults(ListViewPools)

        TraceLog.WriteLine("Pools to scan")
        DumpListView(ListViewPools)
    End Sub

    ''' <summary>
    ''' Writes one trace line per row. The line holds a checked marker, two spaces per indent level
    ''' plus two more, and each subitem text followed by ", ".
    ''' </summary>
    Private Sub DumpListView(ByVal oListView As ListView)
        Dim iIndex As Integer
        For iIndex = 0 To oListView.Items.Count - 1
            With oListView
                Dim oItem As ListViewItem = .Items.Item(iIndex)
                Dim strTraceLine As String = " Item"
                If oItem.Checked Then
                    strTraceLine = " Item (checked)"
                End If
                Dim iIndent As Integer
                ' The loop runs IndentCount + 1 times, so an unindented row still gets two spaces.
                For iIndent = 0 To oItem.IndentCount
                    strTraceLine += "  "
                Next
                Dim iSub As Integer
                For iSub = 0 To oItem.SubItems.Count - 1
                    strTraceLine = strTraceLine + oItem.SubItems(iSub).Text + ", "
                Next
                ' TrimEnd removes only trailing white space, so a row with subitems "A" and "B" is
                ' written as " Item  A, B," and keeps its last comma.
                TraceLog.WriteLine(strTraceLine.TrimEnd())
            End With
        Next
    End Sub

    ''' <summary>
    ''' Builds one volume row per ClusterBuilder result, then switches to the volume page. Column 0
    ''' holds the 1-based number, 1 the mode name, 2 the redundancy text, 3 the span size and 4 the
    ''' complete-rows size, which is the order ListViewVolumes_ColumnClick assumes.
    ''' </summary>
    Private Sub ShowStoragePoolInfoTree()
        ' Only this scan's volumes are listed.
        ListViewVolumes.Items.Clear()
        Dim iPool As Integer
        For iPool = 0 To ClusterBuilder.Results.Count - 1
            Dim oListItem As New ListViewItem()
            oListItem.Text = CStr(iPool + 1)
            oListItem.SubItems.Add(ClusterBuilder.Results(iPool).GetModeName())

            Dim iRowsPresent As Integer = 0
            Dim iRow As Integer
            ' Counts how many of the keys 0 through 5 are present in _rows; four or more selects
            ' the first label.
            For iRow = 0 To 5
                If ClusterBuilder.Results(iPool)._rows.ContainsKey(iRow) Then
                    iRowsPresent += 1
                End If
            Next

            If iRowsPresent > 3 Then
                oListItem.SubItems.Add("Redundancy: at least 5 copies")
            Else
                oListItem.SubItems.Add("Redundancy: at most 4 copies")
            End If
            ' Both counts are multiplied by 512 before formatting. For example, a Span of 2048 is
            ' formatted as 1048576 bytes, and the 512L literal keeps the product in Long.
            oListItem.SubItems.Add("Size: " + StringUtils.FormatByteSize(ClusterBuilder.Results(iPool).Span() * 512L))
            oListItem.SubItems.Add("Size: " + StringUtils.FormatByteSize(ClusterBuilder.Results(iPool).CountCompleteRows() * 512L))
            ' The Tag holds the result frame, which SizeComparer, GetSelectedFrame and the
            ' selection handler cast back to LayoutXml.Frame.
            oListItem.Tag = ClusterBuilder.Results(iPool)
            ListViewVolumes.Items.Add(oListItem)
        Next

        ShowInTabPage(tabVolumesVar)
    End Sub

    ''' <summary>
    ''' Runs only once: the timer disables itself before starting disk enumeration, so a later tick
    ''' cannot repeat it. The form is enabled only after the list has been filled.
    ''' </summary>
    Private Sub TimerDelayedStart_Tick( _
        ByVal sender As System.Object, _
        ByVal e As System.EventArgs) _
        Handles TimerDelayedStart.Tick

        My.Forms.SplashScreen.Hide()
        TimerDelayedStart.Enabled = False

        ' Kick start the whole process
        BtnDisks_ButtonClick(Nothing, Nothing)
        Me.Enabled = True

    End Sub

    ''' <summary>
    ''' Opens one image file and adds it as a checked row. If the constructor throws, the user sees
    ''' the reason and no row is added.
    ''' </summary>
    Private Sub AddDiskImages(ByVal strFileName As String)
        Dim oImage As FileSourceDisk
        Try
            oImage = New FileSourceDisk(strFileName)
        Catch oException As Exception
            System.Windows.Forms.MessageBox.Show(Me, "Cannot open disk image " + strFileName + " because of: " + oException.Message, "Error", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Exclamation)
            Return
        End Try

        Dim oListItem As New System.Windows.Forms.ListViewItem()
        oImage.FillListItem(oListItem, ListViewDisks)
        ListViewDisks.Items.Add(oListItem)
        ' Select new item (we choosed it via explorer)
        oListItem.Checked = True
    End Sub

    ''' <summary>
    ''' Adds every file chosen in a multi-select dialog. A file that fails to open is reported on
    ''' its own and does not stop the rest.
    ''' </summary>
    Private Sub OpenDiskImages_Click( _
            ByVal sender As System.Object, _
            ByVal e As System.EventArgs) _
            Handles mOpenDiskImage.Click
        If OpenFileDialogImage.ShowDialog() <> DialogResult.OK Then
            Return
        End If

        Dim arFileNames As String() = OpenFileDialogImage.FileNames
        Dim iIndex As Integer
        For iIndex = 0 To arFileNames.Length - 1
            AddDiskImages(arFileNames(iIndex))
        Next
    End Sub

    ''' <summary>
    ''' Updates one phase label from its current progress. The ByRef state lives in the form fields
    ''' of that phase, so each phase keeps its own baseline. A progress of 0 leaves the label
    ''' untouched, and PhaseDone shows "done". Any other value either sets the baseline or, once
    ''' progress has moved past the baseline and above 5 percent, shows a time estimate.
    ''' </summary>
    Private Sub ShowRemainingTime(ByVal strPhaseText As String, ByRef dtPStart As DateTime, ByVal iPProgress As Integer, ByRef iPBeforeStart As Integer, ByRef iPBeforeDone As Integer, ByVal oLabel As Label)
        If iPProgress <> 0 Then
            ' PhaseDone is the value that marks a phase as complete.
            If iPProgress = ProgressReporter.PhaseDone Then
                oLabel.Visible = True
                oLabel.Text = strPhaseText + " - done"
            Else
                Dim strRemaining As String = String.Empty

                ' Nothing for a DateTime is its default value, so this branch runs on the first
                ' nonzero tick after ResetProgress.
                If System.DateTime.Compare(dtPStart, Nothing) = 0 Then
                    ' Lets start collecting data for now....
                    dtPStart = Now
                    iPBeforeStart = iPProgress
                Else
                    ' Do we have something to work with here?
                    If iPProgress <> iPBeforeStart Then
                        ' VB's / is floating-point division, so no integer truncation happens.
                        ' With PhaseDone at 1000, an estimate appears only from progress 51
                        ' onward.
                        If (iPProgress / ProgressReporter.PhaseDone) > 0.05 Then
                            If iPProgress <> iPBeforeDone Then
                                ' Anything done yet?
                                Dim dtElapsed As TimeSpan = Now.Subtract(dtPStart)
                                Dim dElapsedSeconds As Double = dtElapsed.TotalSeconds
                                ' Remaining time is elapsed time per unit since the baseline,
                                ' multiplied by the units left. Example with PhaseDone of 1000:
                                ' baseline 100, now 300 after 60 s, gives 60 / 200 * 700 = 210 s.
                                Dim dRoughEstimate As Double = dElapsedSeconds / (iPProgress - iPBeforeStart) * (ProgressReporter.PhaseDone - iPProgress)
                                strRemaining = " - approximately " + AppHost.FormatDuration(dRoughEstimate) + " remaining"
                                iPBeforeDone = iPProgress
                            Else
                                ' On an unchanged value the current label text, which already
                                ' holds the previous estimate, is reused, so the estimate stays on
                                ' screen.
                                strPhaseText = oLabel.Text
                                strRemaining = String.Empty
                            End If
                        End If
                    End If
                End If

                oLabel.Visible = True
                oLabel.Text = (strPhaseText + strRemaining).Trim()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Polls all three phase values and refreshes the bars and labels. RunDeepScan also calls it
    ''' directly, before starting the timer and after stopping it, so the first and final values are
    ''' shown.
    ''' </summary>
    Private Sub TimerProgress_Tick( _
            ByVal sender As System.Object, _
            ByVal e As System.EventArgs) _
            Handles TimerProgress.Tick

        ' Compute progress
        Dim iP1Progress, iP2Progress, iP3Progress As Integer
        ' The bars have Maximum 1000, and ProgressBar.Value throws outside 0..Maximum, so ReadPhases
        ' must report values in that range.
        ProgressReporter.ReadPhases(iP1Progress, iP2Progress, iP3Progress)

        ' Update GUI
        ProgressP1.Value = iP1Progress
        ' Each Value assignment redraws its bar, and an out-of-range value throws here before any
        ' label is updated.
        ProgressP2.Value = iP2Progress
        ProgressP3.Value = iP3Progress

        ' Remaining time estimations
        ShowRemainingTime("Finding RAID metadata", dtP1Start, iP1Progress, iP1BeforeStart, iP1BeforeDone, Me.LabelP1)
        ' Each call passes that phase's own fields ByRef, so the phases never share a baseline.
        ShowRemainingTime("Finding disk layout", dtP2Start, iP2Progress, iP2BeforeStart, iP2BeforeDone, Me.LabelP2)
        ShowRemainingTime("Finding filesystems and raw partitions", dtP3Start, iP3Progress, iP3BeforeStart, iP3BeforeDone, Me.LabelP3)
    End Sub

    ''' <summary>
    ''' Clears the start times so each run measures from its own first progress. Labels for phases 2
    ''' and 3 stay hidden until ShowRemainingTime sees nonzero progress for them.
    ''' </summary>
    Private Sub ResetProgress()
        ' Each run times its phases from its own start.
        dtP1Start = Nothing
        dtP2Start = Nothing
        dtP3Start = Nothing
        LabelP1.Visible = True
        LabelP2.Visible = False
        LabelP3.Visible = False
        LabelP1.Text = "Finding RAID metadata..."
        ProgressP1.Value = 0
        ProgressP2.Value = 0
        ProgressP3.Value = 0
    End Sub

    Private Sub ListViewLayouts_SelectedIndexChanged( _
            ByVal sender As Object, _
            ByVal e As System.EventArgs) _
            Handles ListViewPools.SelectedIndexChanged, ListViewVolumes.SelectedIndexChanged
        ' One handler serves both the pool list and the volume list, so the sender tells which
        ' list changed.
        Dim oListView As ListView = CType(sender, ListView)
        Dim bSelected As Boolean = False
        ' The cast throws if a selected row carries a Tag that is not a Frame. A row with no Tag
        ' leaves both buttons disabled.
        If oListView.SelectedItems.Count > 0 AndAlso oListView.SelectedItems(0).Tag IsNot Nothing Then
            Dim oFrame As LayoutXml.Frame = CType(oListView.SelectedItems(0).Tag, LayoutXml.Frame)
            bSelected = True
        End If
        BtnSaveLun.Enabled = bSelected
        BtnRunFenmeRio.Enabled = bSelected
    End Sub

    ''' <summary>
    ''' Asks for confirmation only when the selected frame's redundancy is Partial. AndAlso
    ''' short-circuits, so the message box is never shown for other levels. The result is False only
    ''' when the user answers No.
    ''' </summary>
    Private Function ConfirmRedundancy() As Boolean
        Dim oFrame As LayoutXml.Frame = GetSelectedFrame()
        If oFrame.AssessRedundancy() = LayoutXml.Redundancy.Partial AndAlso MessageBox.Show(Me, "The redundancy of this volume is insufficient. Continue anyway?", "Warning", MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation) = DialogResult.No Then
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Asks where to save the selected frame, then writes its layout as tab-indented UTF-8 XML with
    ''' CRLF line ends. Cancelling the redundancy prompt or the save dialog writes nothing.
    ''' </summary>
    Private Sub ExportFenmeRioXmlFileToolStripMenuItem1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ExportFenmeRioXMLFileToolStripMenuItem.Click
        If Not ConfirmRedundancy() Then
            Return
        End If
        Dim oFrame As LayoutXml.Frame = GetSelectedFrame()
        Dim strFileName As String = oFrame.GetLabel() + ".xml"
        ' A label of "" gives ".xml" and "Unnamed" gives "Unnamed.xml". Both fall back to "Volume
        ' " plus the mode name.
        If strFileName = ".xml" Or strFileName = "Unnamed.xml" Then
            strFileName = "Volume " + oFrame.GetModeName() + ".xml"
        End If
        SaveXmlDialog.FileName = strFileName
        If SaveXmlDialog.ShowDialog() <> DialogResult.OK Then
            Return
        End If

        TraceLog.WriteLine("Exporting XML for " + oFrame.Describe())
        Dim oSettings As New XmlWriterSettings()
        oSettings.NewLineChars = vbCrLf
        oSettings.Indent = True
        oSettings.IndentChars = vbTab
        oSettings.Encoding = Encoding.UTF8
        Dim oWriter As XmlWriter = XmlWriter.Create(SaveXmlDialog.FileName, oSettings)
        oFrame.WriteXml(oWriter)
        ' Close flushes the buffered XML to the file.
        oWriter.Close()
    End Sub

    ''' <summary>
    ''' After the license check, starts searching for missing disks against every pool frame listed.
    ''' The buttons that could start other work stay disabled until BtnCloseFindDisks_Click, and
    ''' Stop is the only control left active.
    ''' </summary>
    Private Sub BtnFindDisks_Click( _
            ByVal sender As System.Object, _
            ByVal e As System.EventArgs) _
            Handles BtnFindDisks.Click

        If Not CheckLicense() Then
            Return
        End If

        ' Start searching for new disks
        CancelState.Cancelled = False
        BtnCloseFindDisks.Enabled = False
        BtnFindDisks.Enabled = False
        BtnDeepScan.Enabled = False
        BtnDisks.Enabled = False

        Dim listFrames As New List(Of LayoutXml.Frame)
        ' Rows without a Tag are skipped, so only real pool frames take part in the search.
        For Each oItem As ListViewItem In ListViewPools.Items
            If oItem.Tag IsNot Nothing Then
                listFrames.Add(CType(oItem.Tag, LayoutXml.Frame))
            End If
        Next

        ShowInTabPage(TabFindDisksProgress)
        BtnStop.Enabled = True
        ' The list is a copy of the source array, so the search does not share
        ' EntryCodec.CheckedSources.
        CombinationSearch.StartSearch(New List(Of Sources.Context)(EntryCodec.CheckedSources), listFrames)

    End Sub

    ''' <summary>
    ''' Ends the wait for the search: Close becomes available again and Stop is turned off. Close
    ''' stays disabled from the moment BtnFindDisks_Click starts the search until this runs.
    ''' </summary>
    Friend Sub ShowFindDisksFinished()
        BtnCloseFindDisks.Enabled = True
        BtnStop.Enabled = False
    End Sub

    ''' <summary>
    ''' Moves queued search messages into the log list while holding the lock on
    ''' CombinationSearch.Messages, so these dequeues never overlap other code that locks the same
    ''' queue.
    ''' </summary>
    Friend Sub AppendLogEntries()
        SyncLock CombinationSearch.Messages
            LabelFindDisksProgress.Text = String.Format("Step {0}, progress {1}", CombinationSearch.StepCount, CombinationSearch.ProgressCount)
            While CombinationSearch.Messages.Count > 0
                Dim strMessage As String = CombinationSearch.Messages.Dequeue()
                Dim oItem As New ListViewItem(Now.ToString("HH:mm:ss"))
                oItem.SubItems.Add(strMessage)
                ListViewFindDisksLog.Items.Add(oItem)
            End While

            ' Keeps only the 50 newest entries by dropping from the top. For example, 53 rows lose
            ' their first 3.
            While ListViewFindDisksLog.Items.Count > 50
                ListViewFindDisksLog.Items.RemoveAt(0)
            End While

            ' Columns are fitted only while the log is short, which avoids resizing on every later
            ' batch.
            If ListViewFindDisksLog.Items.Count < 5 Then
                ListViewFindDisksLog.Columns(0).AutoResize(ColumnHeaderAutoResizeStyle.ColumnContent)
                ListViewFindDisksLog.Columns(1).AutoResize(ColumnHeaderAutoResizeStyle.ColumnContent)
            End If

            If CheckBoxAutoScroll.Checked Then
                ListViewFindDisksLog.Items(ListViewFindDisksLog.Items.Count - 1).EnsureVisible()
            End If
        End SyncLock
    End Sub

    Private Sub ListViewFindDisksLog_SizeChanged( _
            ByVal sender As Object, _
            ByVal e As System.EventArgs) _
            Handles ListViewFindDisksLog.SizeChanged
        ListViewFindDisksLog.Columns.Item(0).AutoResize(ColumnHeaderAutoResizeStyle.ColumnContent)
    End Sub

    ''' <summary>
    ''' Refreshes the pool list after a search. A search that ran to the end disables Find Disks and
    ''' sets _readOnlyMode, which RunDeepScan reads when a cancelled deep scan decides whether to
    ''' enable Find Disks again.
    ''' </summary>
    Private Sub BtnCloseFindDisks_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnCloseFindDisks.Click
        RecoveryScanner.PopulateResults(ListViewPools)
        If Not CancelState.Cancelled Then
            BtnFindDisks.Enabled = False
            RecoveryScanner._readOnlyMode = True
        End If
        BtnDeepScan.Enabled = True
        ShowInTabPage(TabSpacedb)
    End Sub

    ''' <summary>
    ''' Copies every sector of the selected frame into a raw image file sized by its Span, then
    ''' calls Prepare on the writer.
    ''' </summary>
    Private Sub SaveToRawSectorbysectorImageFileToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SaveToRawSectorbysectorImageFileToolStripMenuItem.Click
        If Not ConfirmRedundancy() Then
            Return
        End If
        Dim oFrame As LayoutXml.Frame = GetSelectedFrame()
        Dim strFileName As String = GetSaveFileName("raw image", "img")
        If strFileName = String.Empty Then
            Return
        End If

        TraceLog.WriteLine("Saving raw image of " + oFrame.Describe())
        Dim oImage As New RawImageWriter(strFileName, oFrame.Span())
        DiskCopier.CopyDisk(oFrame, oImage)
        oImage.Prepare()
    End Sub

    ''' <summary>
    ''' Shows a save dialog for one file type and returns the chosen path, or String.Empty if the
    ''' user cancels. For example, ("VHD", "vhd") gives the filter "VHD (*.vhd)|*.vhd".
    ''' </summary>
    Private Function GetSaveFileName(ByVal strDescription As String, ByVal strExtension As String) As String
        Dim oDialog As New SaveFileDialog()
        oDialog.DefaultExt = strExtension
        oDialog.Title = "Save " + strDescription
        oDialog.Filter = String.Format("{0} (*.{1})|*.{1}", strDescription, strExtension)
        oDialog.FilterIndex = 0
        If oDialog.ShowDialog() <> DialogResult.OK Then
            Return String.Empty
        End If
        Return oDialog.FileName
    End Function

    ''' <summary>
    ''' Same order as the raw image save, with a DiskImageWriter as the target.
    ''' </summary>
    Private Sub SaveToVHDToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SaveToVHDToolStripMenuItem.Click
        If Not ConfirmRedundancy() Then
            Return
        End If
        Dim oFrame As LayoutXml.Frame = GetSelectedFrame()
        Dim strVhdFileName As String = GetSaveFileName("VHD", "vhd")
        If strVhdFileName = String.Empty Then
            Return
        End If

        TraceLog.WriteLine("Saving VHD of " + oFrame.Describe())
        Dim oSave As New DiskImageWriter(strVhdFileName, oFrame.Span())
        DiskCopier.CopyDisk(oFrame, oSave)
        ' Prepare runs after CopyDisk has written every sector.
        oSave.Prepare()
    End Sub

    ''' <summary>
    ''' Same order as the VHD save, with a VirtualDiskImage as the target.
    ''' </summary>
    Private Sub SaveToVHDXToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SaveToVHDXToolStripMenuItem.Click
        If Not ConfirmRedundancy() Then
            Return
        End If
        Dim oFrame As LayoutXml.Frame = GetSelectedFrame()
        Dim strVhdxFileName As String = GetSaveFileName("VHDX", "vhdx")
        If strVhdxFileName = String.Empty Then
            Return
        End If

        TraceLog.WriteLine("Saving VHDX of " + oFrame.Describe())
        Dim oSave As New VirtualDiskImage(strVhdxFileName, oFrame.Span())
        DiskCopier.CopyDisk(oFrame, oSave)
        oSave.Prepare()
    End Sub

    ''' <summary>
    ''' Picks the list by the page now shown: pools on the Spacedb page, volumes on the volume page.
    ''' Any other page throws. SelectedItems(0) throws when nothing is selected in that list.
    ''' </summary>
    Private Function GetSelectedFrame() As LayoutXml.Frame
        Dim oSelectedTab As TabPage = MainPages.SelectedTab
        If oSelectedTab Is TabSpacedb Then
            Return CType(ListViewPools.SelectedItems(0).Tag, LayoutXml.Frame)
        End If
        If oSelectedTab Is TabVolumes Then
            Return CType(ListViewVolumes.SelectedItems(0).Tag, LayoutXml.Frame)
        End If
        Throw (New Exception("No volume selected"))
    End Function

    ''' <summary>
    ''' Passes the selected frame and this form to ReportExporter once the redundancy prompt has
    ''' been accepted.
    ''' </summary>
    Private Sub BtnRunFenmeRio_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnRunFenmeRio.Click
        If Not ConfirmRedundancy() Then
            Return
        End If
        Dim oFrame As LayoutXml.Frame = GetSelectedFrame()
        ReportExporter.ExportConfig(oFrame, Me)
    End Sub

    ''' <summary>
    ''' Needs an empty output folder and loaded file signatures, then runs the deep scan while
    ''' pumping events on this thread. Afterwards it shows the volume list, or returns to the pool
    ''' page if the scan was cancelled.
    ''' </summary>
    Private Sub RunDeepScan()
        ' Let user decide where images are collected
        FolderBrowserDeepScan.Description = "Please select an empty folder to store the deep scan data"
        If FolderBrowserDeepScan.ShowDialog <> DialogResult.OK Then
            Return
        End If

        DataCache.DataDirectory = FolderBrowserDeepScan.SelectedPath

        Dim oDir As DirectoryInfo = New DirectoryInfo(DataCache.DataDirectory)
        ' Any file or subfolder in the chosen folder rejects it.
        If oDir.GetFiles.Length <> 0 Or oDir.GetDirectories.Length <> 0 Then
            MessageBox.Show(Me, "Please select an empty folder.", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End If

        BtnFindDisks.Enabled = False
        BtnDeepScan.Enabled = False
        Dim strResult As String = String.Empty
        ProgressDialog.ShowProgress("Loading file signatures...", False, True)

        ' Finally hides the progress dialog even if loading throws.
        Try
            strResult = FileSignatures.EnsureLoaded()
        Finally
            ProgressDialog.HideProgress()
        End Try

        ' A non-empty result is the reason loading failed, and it is shown to the user.
        If strResult <> String.Empty Then
            MessageBox.Show(Me, "Cannot start the deep scan: " + strResult, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End If

        DataCache.SaveDataset()
        ShowInTabPage(TabDeepScanProgress)
        BtnStop.Enabled = True

        ResetProgress()
        DeepScan.Start()
        ' The direct call shows the starting values right away instead of waiting for the first
        ' timer tick.
        Call TimerProgress_Tick(Nothing, Nothing)
        TimerProgress.Enabled = True

        ' Blocks this handler until DeepScan.IsFinished() returns True.
        While Not DeepScan.IsFinished()
            ' Sleeping and then processing events keeps the window responsive, so Stop and the
            ' progress timer still work while this handler waits.
            System.Threading.Thread.Sleep(110)
            AppHost.ProcessEvents()
        End While

        TimerProgress.Enabled = False
        ' This tick runs after the timer is stopped, so the labels show the final phase values.
        Call TimerProgress_Tick(Nothing, Nothing)

        If Not CancelState.Cancelled Then
            ShowStoragePoolInfoTree()
        Else
            ShowInTabPage(tabSpacedbVar)
            BtnDeepScan.Enabled = True
            BtnFindDisks.Enabled = Not RecoveryScanner._readOnlyMode
        End If
    End Sub

    ''' <summary>
    ''' After the license check, clears the cancel flag, warns that the scan may take long and
    ''' starts it.
    ''' </summary>
    Private Sub BtnDeepScan_ButtonClick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnDeepScan.ButtonClick
        If Not CheckLicense() Then
            Return
        End If
        CancelState.Cancelled = False
        ' The title string contains a carriage return and line feed between the two words.
        MessageBox.Show(Me, "The deep scan may take a long time.", "Deep" & ChrW(13) & ChrW(10) & "Scan", MessageBoxButtons.OK, MessageBoxIcon.Information)
        RunDeepScan()
    End Sub

    ''' <summary>
    ''' Loads a saved deep scan dataset from a chosen folder, reports the result, and on success
    ''' goes on to RunDeepScan, which then asks for its own empty output folder.
    ''' </summary>
    Private Sub LoadtoolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles LoadToolStripMenuItem.Click
        FolderBrowserDeepScan.Description = "Please select the folder with saved deep scan data"
        If FolderBrowserDeepScan.ShowDialog <> DialogResult.OK Then
            Return
        End If

        If Not DataCache.LoadDataset(FolderBrowserDeepScan.SelectedPath) Then
            MessageBox.Show(Me, "Cannot load the deep scan data from this folder.", "Deep" & ChrW(13) & ChrW(10) & "Scan", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End If

        MessageBox.Show(Me, "The deep scan data has been loaded.", "Deep" & ChrW(13) & ChrW(10) & "Scan", MessageBoxButtons.OK, MessageBoxIcon.Information)
        CancelState.Cancelled = False
        RunDeepScan()
    End Sub

    ''' <summary>
    ''' Returns True at once while the current checksum equals the one already accepted. Otherwise
    ''' it tries a key from Identity.anm and checks it with Identity.CheckKey. If that fails, it
    ''' falls back to the license dialog. On success either path caches the checksum, so later calls
    ''' skip all of this.
    ''' </summary>
    Private Function CheckLicense() As Boolean
        If BlockHasher.Checksum = strLicensedChecksum Then
            Return True
        End If

        Dim strKey As String = Identity.anm(BlockHasher.Checksum)
        Dim strMessage As String
        If strKey <> String.Empty Then
            strMessage = String.Empty
            If Identity.CheckKey(strKey, strMessage) Then
                strLicensedChecksum = BlockHasher.Checksum
                Identity.SaveKey(strKey)
                Return True
            End If
        End If

        ' Only OK from the dialog counts as licensed, and on OK Identity.anl receives the current
        ' checksum and the value of Identity.ano.
        Dim bResult As Boolean = My.Forms.LicenseDialog.ShowDialog() = DialogResult.OK
        If bResult Then
            Identity.anl(BlockHasher.Checksum, Identity.ano())
            strLicensedChecksum = BlockHasher.Checksum
        End If
        Return bResult
    End Function

    ''' <summary>
    ''' Sets the shared cancel flag and disables Stop. RunDeepScan and BtnCloseFindDisks_Click read
    ''' the flag afterwards to tell a cancelled run from a finished one.
    ''' </summary>
    Private Sub BtnStop_Click( _
            ByVal sender As System.Object, _
            ByVal e As System.EventArgs) _
            Handles BtnStop.Click
        CancelState.Cancelled = True
        BtnStop.Enabled = False
    End Sub

    ''' <summary>
    ''' Opens the help page through AppHost, passing this form.
    ''' </summary>
    Private Sub BtnHelp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnHelp.Click
        AppHost.StartProcess(Me, "https://help.example/storage-spaces-recovery")
    End Sub

    ''' <summary>
    ''' Maps each column that ShowStoragePoolInfoTree fills to a matching comparer. A column index
    ''' outside 0 to 4 leaves the current sorter unchanged.
    ''' </summary>
    Private Sub ListViewVolumes_ColumnClick(ByVal sender As Object, ByVal e As System.Windows.Forms.ColumnClickEventArgs) Handles ListViewVolumes.ColumnClick
        Select Case e.Column
            Case 0
                ListViewVolumes.ListViewItemSorter = New NumericColumnComparer(e.Column)
            Case 1
                ListViewVolumes.ListViewItemSorter = New TextColumnComparer(e.Column)
            Case 2
                ListViewVolumes.ListViewItemSorter = New TextColumnComparer(e.Column)
            Case 3
                ListViewVolumes.ListViewItemSorter = New SizeComparer(False)
            Case 4
                ListViewVolumes.ListViewItemSorter = New SizeComparer(True)
        End Select
    End Sub

    ''' <summary>
    ''' Sorts volume rows by size, largest first. It reads the frames in the row Tags rather than
    ''' the formatted text, so "1 GB" and "512 MB" compare by their real values.
    ''' </summary>
    Private NotInheritable Class SizeComparer
        Implements IComparer

        Private bCompleteRows As Boolean

        ''' <summary>
        ''' The parameterless constructor only fails an assertion, so callers must choose which size
        ''' to compare.
        ''' </summary>
        Public Sub New()
            Trace.Assert(False)
        End Sub

        Public Sub New(ByVal bUseCompleteRows As Boolean)
            bCompleteRows = bUseCompleteRows
        End Sub

        Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
            Dim oFrameX As LayoutXml.Frame = CType(CType(x, ListViewItem).Tag, LayoutXml.Frame)
            Dim oFrameY As LayoutXml.Frame = CType(CType(y, ListViewItem).Tag, LayoutXml.Frame)
            Dim lSizeX As Long = oFrameX.Span()
            Dim lSizeY As Long = oFrameY.Span()
            ' True compares CountCompleteRows, the value shown in column 4, instead of Span, shown
            ' in column 3.
            If bCompleteRows Then
                lSizeX = oFrameX.CountCompleteRows()
                lSizeY = oFrameY.CountCompleteRows()
            End If
            ' For example, sizes 4096 and 1024 give -1, which puts the 4096 row first.
            If lSizeX > lSizeY Then
                Return -1
            End If
            If lSizeX < lSizeY Then
                Return 1
            End If
            If lSizeX = lSizeY Then
                Return 0
            End If
        End Function
    End Class

    ''' <summary>
    ''' Sorts one text column in descending order by negating String.Compare, so "Z" comes before
    ''' "A".
    ''' </summary>
    Private NotInheritable Class TextColumnComparer
        Implements IComparer

        Private iColumn As Integer

        Public Sub New()
            Trace.Assert(False)
        End Sub

        Public Sub New(ByVal iColumnIndex As Integer)
            iColumn = iColumnIndex
        End Sub

        Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
            Return -String.Compare(CType(x, ListViewItem).SubItems(iColumn).Text, CType(y, ListViewItem).SubItems(iColumn).Text)
        End Function
    End Class

    ''' <summary>
    ''' Sorts one column by its integer value in ascending order, so "2" comes before "10", unlike
    ''' text order. CInt throws on text that is not a number.
    ''' </summary>
    Private NotInheritable Class NumericColumnComparer
        Implements IComparer

        Private iColumn As Integer

        Public Sub New()
            Trace.Assert(False)
        End Sub

        Public Sub New(ByVal iColumnIndex As Integer)
            iColumn = iColumnIndex
        End Sub

        Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
            Dim iValueX As Integer = CInt(CType(x, ListViewItem).SubItems(iColumn).Text)
            Dim iValueY As Integer = CInt(CType(y, ListViewItem).SubItems(iColumn).Text)
            Return iValueX - iValueY
        End Function
    End Class

    ''' <summary>
    ''' These accessors expose the page rich text boxes and two toolbar buttons to code outside the
    ''' form.
    ''' </summary>
    Friend Function GetDisksRichTextBox() As RichTextBox
        Return RichTextBoxDisks
    End Function

    Friend Function GetSpacedbRichTextBox() As RichTextBox
        Return RichTextSpacedb
    End Function

    Friend Function GetDeepScanRichTextBox() As RichTextBox
        Return RichTextDeepScan
    End Function

    Friend Function GetVolumesRichTextBox() As RichTextBox
        Return RichTextVolumes
    End Function

    Friend ReadOnly Property GetDeepScanSplitButton As ToolStripSplitButton
        Get
            Return BtnDeepScan
        End Get
    End Property

    Friend ReadOnly Property GetFindDisksButton As ToolStripButton
        Get
            Return BtnFindDisks
        End Get
    End Property

    Friend Delegate Sub ProgressCallback()

    Friend Delegate Sub CompletionCallback()

End Class
