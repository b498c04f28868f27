<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class MainWnd
    Inherits System.Windows.Forms.Form

    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    ' Required by Windows Form Designer
    Private components As System.ComponentModel.IContainer

    ' NOTE: The following procedure is required by the Windows Form Designer
    ' It can be modified using the Windows Form Designer.
    ' Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(MainWnd))
        Me.ToolStrip1 = New System.Windows.Forms.ToolStrip
        Me.BtnDisks = New System.Windows.Forms.ToolStripSplitButton
        Me.mOpenDiskImage = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolStripSeparator4 = New System.Windows.Forms.ToolStripSeparator
        Me.BtnStart = New System.Windows.Forms.ToolStripButton
        Me.BtnSaveLun = New System.Windows.Forms.ToolStripDropDownButton
        Me.ExportFenmeRioXMLFileToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolStripMenuItem1 = New System.Windows.Forms.ToolStripSeparator
        Me.SaveToRawSectorbysectorImageFileToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.SaveToVHDToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.SaveToVHDXToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.BtnRunFenmeRio = New System.Windows.Forms.ToolStripButton
        Me.BtnFindDisks = New System.Windows.Forms.ToolStripButton
        Me.BtnDeepScan = New System.Windows.Forms.ToolStripSplitButton
        Me.LoadToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolStripSeparator1 = New System.Windows.Forms.ToolStripSeparator
        Me.BtnStop = New System.Windows.Forms.ToolStripButton
        Me.ToolStripSeparator2 = New System.Windows.Forms.ToolStripSeparator
        Me.BtnHelp = New System.Windows.Forms.ToolStripButton
        Me.BtnDebug = New System.Windows.Forms.ToolStripButton
        Me.MainPages = New System.Windows.Forms.TabControl
        Me.TabDisks = New System.Windows.Forms.TabPage
        Me.SplitContainer1 = New System.Windows.Forms.SplitContainer
        Me.ListViewDisks = New System.Windows.Forms.ListView
        Me.ColumnHeader1 = New System.Windows.Forms.ColumnHeader
        Me.ColumnHeader2 = New System.Windows.Forms.ColumnHeader
        Me.ColumnHeader3 = New System.Windows.Forms.ColumnHeader
        Me.RichTextBoxDisks = New System.Windows.Forms.RichTextBox
        Me.TabDeepScanProgress = New System.Windows.Forms.TabPage
        Me.SplitContainer3 = New System.Windows.Forms.SplitContainer
        Me.LabelP3 = New System.Windows.Forms.Label
        Me.LabelP2 = New System.Windows.Forms.Label
        Me.LabelP1 = New System.Windows.Forms.Label
        Me.ProgressP3 = New System.Windows.Forms.ProgressBar
        Me.ProgressP2 = New System.Windows.Forms.ProgressBar
        Me.ProgressP1 = New System.Windows.Forms.ProgressBar
        Me.RichTextDeepScan = New System.Windows.Forms.RichTextBox
        Me.TabVolumes = New System.Windows.Forms.TabPage
        Me.SplitContainer4 = New System.Windows.Forms.SplitContainer
        Me.ListViewVolumes = New System.Windows.Forms.ListView
        Me.ColumnHeader4 = New System.Windows.Forms.ColumnHeader
        Me.ColumnHeader5 = New System.Windows.Forms.ColumnHeader
        Me.ColumnHeader7 = New System.Windows.Forms.ColumnHeader
        Me.ColumnHeader6 = New System.Windows.Forms.ColumnHeader
        Me.chLayout = New System.Windows.Forms.ColumnHeader
        Me.RichTextVolumes = New System.Windows.Forms.RichTextBox
        Me.TabSpacedb = New System.Windows.Forms.TabPage
        Me.SplitContainer2 = New System.Windows.Forms.SplitContainer
        Me.ListViewPools = New System.Windows.Forms.ListView
        Me.ColumnHeader8 = New System.Windows.Forms.ColumnHeader
        Me.ColumnHeader9 = New System.Windows.Forms.ColumnHeader
        Me.ColumnHeader10 = New System.Windows.Forms.ColumnHeader
        Me.ColumnHeader11 = New System.Windows.Forms.ColumnHeader
        Me.ColumnHeader12 = New System.Windows.Forms.ColumnHeader
        Me.ImageListPool = New System.Windows.Forms.ImageList(Me.components)
        Me.RichTextSpacedb = New System.Windows.Forms.RichTextBox
        Me.TabFindDisksProgress = New System.Windows.Forms.TabPage
        Me.CheckBoxAutoScroll = New System.Windows.Forms.CheckBox
        Me.BtnCloseFindDisks = New System.Windows.Forms.Button
        Me.LabelFindDisksProgress = New System.Windows.Forms.Label
        Me.ListViewFindDisksLog = New System.Windows.Forms.ListView
        Me.ColumnHeader13 = New System.Windows.Forms.ColumnHeader
        Me.ColumnHeader14 = New System.Windows.Forms.ColumnHeader
        Me.TimerDelayedStart = New System.Windows.Forms.Timer(Me.components)
        Me.OpenFileDialogImage = New System.Windows.Forms.OpenFileDialog
        Me.TimerProgress = New System.Windows.Forms.Timer(Me.components)
        Me.SaveXmlDialog = New System.Windows.Forms.SaveFileDialog
        Me.FolderBrowserDeepScan = New System.Windows.Forms.FolderBrowserDialog
        Me.ToolStrip1.SuspendLayout()
        Me.MainPages.SuspendLayout()
        Me.TabDisks.SuspendLayout()
        Me.SplitContainer1.Panel1.SuspendLayout()
        Me.SplitContainer1.Panel2.SuspendLayout()
        Me.SplitContainer1.SuspendLayout()
        Me.TabDeepScanProgress.SuspendLayout()
        Me.SplitContainer3.Panel1.SuspendLayout()
        Me.SplitContainer3.Panel2.SuspendLayout()
        Me.SplitContainer3.SuspendLayout()
        Me.TabVolumes.SuspendLayout()
        Me.SplitContainer4.Panel1.SuspendLayout()
        Me.SplitContainer4.Panel2.SuspendLayout()
        Me.SplitContainer4.SuspendLayout()
        Me.TabSpacedb.SuspendLayout()
        Me.SplitContainer2.Panel1.SuspendLayout()
        Me.SplitContainer2.Panel2.SuspendLayout()
        Me.SplitContainer2.SuspendLayout()
        Me.TabFindDisksProgress.SuspendLayout()
        Me.SuspendLayout()
        '
        'ToolStrip1
        '
        Me.ToolStrip1.ImageScalingSize = New System.Drawing.Size(48, 48)
        Me.ToolStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.BtnDisks, Me.ToolStripSeparator4, Me.BtnStart, Me.BtnSaveLun, Me.BtnRunFenmeRio, Me.BtnFindDisks, Me.BtnDeepScan, Me.ToolStripSeparator1, Me.BtnStop, Me.ToolStripSeparator2, Me.BtnHelp, Me.BtnDebug})
        Me.ToolStrip1.Location = New System.Drawing.Point(0, 0)
        Me.ToolStrip1.Name = "ToolStrip1"
        Me.ToolStrip1.Size = New System.Drawing.Size(754, 70)
        Me.ToolStrip1.TabIndex = 0
        Me.ToolStrip1.Text = "ToolStrip1"
        '
        'BtnDisks
        '
        Me.BtnDisks.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mOpenDiskImage})
        Me.BtnDisks.Image = CType(resources.GetObject("BtnDisks.Image"), System.Drawing.Image)
        Me.BtnDisks.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.BtnDisks.Name = "BtnDisks"
        Me.BtnDisks.Size = New System.Drawing.Size(64, 67)
        Me.BtnDisks.Text = "Disks"
        Me.BtnDisks.TextAlign = System.Drawing.ContentAlignment.BottomCenter
        Me.BtnDisks.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText
        '
        'mOpenDiskImage
        '
        Me.mOpenDiskImage.Name = "mOpenDiskImage"
        Me.mOpenDiskImage.Size = New System.Drawing.Size(163, 22)
        Me.mOpenDiskImage.Text = "Open Disk Image..."
        '
        'ToolStripSeparator4
        '
        Me.ToolStripSeparator4.Name = "ToolStripSeparator4"
        Me.ToolStripSeparator4.Size = New System.Drawing.Size(6, 70)
        '
        'BtnStart
        '
        Me.BtnStart.Enabled = False
        Me.BtnStart.Image = CType(resources.GetObject("BtnStart.Image"), System.Drawing.Image)
        Me.BtnStart.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.BtnStart.Name = "BtnStart"
        Me.BtnStart.Size = New System.Drawing.Size(52, 67)
        Me.BtnStart.Text = "Faster" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Scan"
        Me.BtnStart.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText
        '
        'BtnSaveLun
        '
        Me.BtnSaveLun.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ExportFenmeRioXMLFileToolStripMenuItem, Me.ToolStripMenuItem1, Me.SaveToRawSectorbysectorImageFileToolStripMenuItem, Me.SaveToVHDToolStripMenuItem, Me.SaveToVHDXToolStripMenuItem})
        Me.BtnSaveLun.Enabled = False
        Me.BtnSaveLun.Image = CType(resources.GetObject("BtnSaveLun.Image"), System.Drawing.Image)
        Me.BtnSaveLun.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.BtnSaveLun.Name = "BtnSaveLun"
        Me.BtnSaveLun.Size = New System.Drawing.Size(61, 67)
        Me.BtnSaveLun.Text = "Volume" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "structure"
        Me.BtnSaveLun.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText
        '
        'ExportFenmeRioXMLFileToolStripMenuItem
        '
        Me.ExportFenmeRioXMLFileToolStripMenuItem.Name = "ExportFenmeRioXMLFileToolStripMenuItem"
        Me.ExportFenmeRioXMLFileToolStripMenuItem.Size = New System.Drawing.Size(265, 22)
        Me.ExportFenmeRioXMLFileToolStripMenuItem.Text = "Export..."
        '
        'ToolStripMenuItem1
        '
        Me.ToolStripMenuItem1.Name = "ToolStripMenuItem1"
        Me.ToolStripMenuItem1.Size = New System.Drawing.Size(262, 6)
        '
        'SaveToRawSectorbysectorImageFileToolStripMenuItem
        '
        Me.SaveToRawSectorbysectorImageFileToolStripMenuItem.Name = "SaveToRawSectorbysectorImageFileToolStripMenuItem"
        Me.SaveToRawSectorbysectorImageFileToolStripMenuItem.Size = New System.Drawing.Size(265, 22)
        Me.SaveToRawSectorbysectorImageFileToolStripMenuItem.Text = "Save to raw sector-by-sector image file...."
        '
        'SaveToVHDToolStripMenuItem
        '
        Me.SaveToVHDToolStripMenuItem.Name = "SaveToVHDToolStripMenuItem"
        Me.SaveToVHDToolStripMenuItem.Size = New System.Drawing.Size(265, 22)
        Me.SaveToVHDToolStripMenuItem.Text = "Save to VHD..."
        '
        'SaveToVHDXToolStripMenuItem
        '
        Me.SaveToVHDXToolStripMenuItem.Name = "SaveToVHDXToolStripMenuItem"
        Me.SaveToVHDXToolStripMenuItem.Size = New System.Drawing.Size(265, 22)
        Me.SaveToVHDXToolStripMenuItem.Text = "Save to VHDX..."
        '
        'BtnRunFenmeRio
        '
        Me.BtnRunFenmeRio.Enabled = False
        Me.BtnRunFenmeRio.Image = CType(resources.GetObject("BtnRunFenmeRio.Image"), System.Drawing.Image)
        Me.BtnRunFenmeRio.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.BtnRunFenmeRio.Name = "BtnRunFenmeRio"
        Me.BtnRunFenmeRio.Size = New System.Drawing.Size(77, 67)
        Me.BtnRunFenmeRio.Text = "Start" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Recovery"
        Me.BtnRunFenmeRio.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText
        '
        'BtnFindDisks
        '
        Me.BtnFindDisks.Enabled = False
        Me.BtnFindDisks.Image = CType(resources.GetObject("BtnFindDisks.Image"), System.Drawing.Image)
        Me.BtnFindDisks.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.BtnFindDisks.Name = "BtnFindDisks"
        Me.BtnFindDisks.Size = New System.Drawing.Size(68, 67)
        Me.BtnFindDisks.Text = "Find" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Disks"
        Me.BtnFindDisks.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText
        '
        'BtnDeepScan
        '
        Me.BtnDeepScan.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.LoadToolStripMenuItem})
        Me.BtnDeepScan.Enabled = False
        Me.BtnDeepScan.Image = CType(resources.GetObject("BtnDeepScan.Image"), System.Drawing.Image)
        Me.BtnDeepScan.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.BtnDeepScan.Name = "BtnDeepScan"
        Me.BtnDeepScan.Size = New System.Drawing.Size(77, 67)
        Me.BtnDeepScan.Text = "Deep" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Scan"
        Me.BtnDeepScan.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText
        '
        'LoadToolStripMenuItem
        '
        Me.LoadToolStripMenuItem.Name = "LoadToolStripMenuItem"
        Me.LoadToolStripMenuItem.Size = New System.Drawing.Size(109, 22)
        Me.LoadToolStripMenuItem.Text = "Load..."
        '
        'ToolStripSeparator1
        '
        Me.ToolStripSeparator1.Name = "ToolStripSeparator1"
        Me.ToolStripSeparator1.Size = New System.Drawing.Size(6, 70)
        '
        'BtnStop
        '
        Me.BtnStop.Enabled = False
        Me.BtnStop.Image = CType(resources.GetObject("BtnStop.Image"), System.Drawing.Image)
        Me.BtnStop.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.BtnStop.Name = "BtnStop"
        Me.BtnStop.Size = New System.Drawing.Size(52, 67)
        Me.BtnStop.Text = "Stop"
        Me.BtnStop.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText
        '
        'ToolStripSeparator2
        '
        Me.ToolStripSeparator2.Name = "ToolStripSeparator2"
        Me.ToolStripSeparator2.Size = New System.Drawing.Size(6, 70)
        '
        'BtnHelp
        '
        Me.BtnHelp.Image = CType(resources.GetObject("BtnHelp.Image"), System.Drawing.Image)
        Me.BtnHelp.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.BtnHelp.Name = "BtnHelp"
        Me.BtnHelp.Size = New System.Drawing.Size(52, 67)
        Me.BtnHelp.Text = "Online" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Help"
        Me.BtnHelp.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText
        '
        'BtnDebug
        '
        Me.BtnDebug.Image = CType(resources.GetObject("BtnDebug.Image"), System.Drawing.Image)
        Me.BtnDebug.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.BtnDebug.Name = "BtnDebug"
        Me.BtnDebug.Size = New System.Drawing.Size(52, 67)
        Me.BtnDebug.Text = "Debug"
        Me.BtnDebug.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText
        Me.BtnDebug.Visible = False
        '
        'MainPages
        '
        Me.MainPages.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.MainPages.Controls.Add(Me.TabDisks)
        Me.MainPages.Controls.Add(Me.TabDeepScanProgress)
        Me.MainPages.Controls.Add(Me.TabVolumes)
        Me.MainPages.Controls.Add(Me.TabSpacedb)
        Me.MainPages.Controls.Add(Me.TabFindDisksProgress)
        Me.MainPages.Location = New System.Drawing.Point(0, 73)
        Me.MainPages.Name = "MainPages"
        Me.MainPages.SelectedIndex = 0
        Me.MainPages.Size = New System.Drawing.Size(754, 417)
        Me.MainPages.TabIndex = 1
        '
        'TabDisks
        '
        Me.TabDisks.Controls.Add(Me.SplitContainer1)
        Me.TabDisks.Location = New System.Drawing.Point(4, 22)
        Me.TabDisks.Name = "TabDisks"
        Me.TabDisks.Padding = New System.Windows.Forms.Padding(3)
        Me.TabDisks.Size = New System.Drawing.Size(746, 391)
        Me.TabDisks.TabIndex = 0
        Me.TabDisks.Text = "Disks"
        Me.TabDisks.UseVisualStyleBackColor = True
        '
        'SplitContainer1
        '
        Me.SplitContainer1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SplitContainer1.Location = New System.Drawing.Point(3, 3)
        Me.SplitContainer1.Name = "SplitContainer1"
        '
        'SplitContainer1.Panel1
        '
        Me.SplitContainer1.Panel1.Controls.Add(Me.ListViewDisks)
        '
        'SplitContainer1.Panel2
        '
        Me.SplitContainer1.Panel2.Controls.Add(Me.RichTextBoxDisks)
        Me.SplitContainer1.Size = New System.Drawing.Size(740, 385)
        Me.SplitContainer1.SplitterDistance = 521
        Me.SplitContainer1.TabIndex = 0
        '
        'ListViewDisks
        '
        Me.ListViewDisks.CheckBoxes = True
        Me.ListViewDisks.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.ColumnHeader1, Me.ColumnHeader2, Me.ColumnHeader3})
        Me.ListViewDisks.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ListViewDisks.FullRowSelect = True
        Me.ListViewDisks.Location = New System.Drawing.Point(0, 0)
        Me.ListViewDisks.Name = "ListViewDisks"
        Me.ListViewDisks.Size = New System.Drawing.Size(521, 385)
        Me.ListViewDisks.TabIndex = 0
        Me.ListViewDisks.UseCompatibleStateImageBehavior = False
        Me.ListViewDisks.View = System.Windows.Forms.View.Details
        '
        'ColumnHeader1
        '
        Me.ColumnHeader1.Text = "Model"
        Me.ColumnHeader1.Width = 200
        '
        'ColumnHeader2
        '
        Me.ColumnHeader2.Text = "Size"
        Me.ColumnHeader2.Width = 100
        '
        'ColumnHeader3
        '
        Me.ColumnHeader3.Text = "Interface"
        '
        'RichTextBoxDisks
        '
        Me.RichTextBoxDisks.Dock = System.Windows.Forms.DockStyle.Fill
        Me.RichTextBoxDisks.Location = New System.Drawing.Point(0, 0)
        Me.RichTextBoxDisks.Name = "RichTextBoxDisks"
        Me.RichTextBoxDisks.Size = New System.Drawing.Size(215, 385)
        Me.RichTextBoxDisks.TabIndex = 0
        Me.RichTextBoxDisks.Text = ""
        '
        'TabDeepScanProgress
        '
        Me.TabDeepScanProgress.Controls.Add(Me.SplitContainer3)
        Me.TabDeepScanProgress.Location = New System.Drawing.Point(4, 22)
        Me.TabDeepScanProgress.Name = "TabDeepScanProgress"
        Me.TabDeepScanProgress.Padding = New System.Windows.Forms.Padding(3)
        Me.TabDeepScanProgress.Size = New System.Drawing.Size(746, 391)
        Me.TabDeepScanProgress.TabIndex = 1
        Me.TabDeepScanProgress.Text = "Deep Scan Progress"
        Me.TabDeepScanProgress.UseVisualStyleBackColor = True
        '
        'SplitContainer3
        '
        Me.SplitContainer3.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SplitContainer3.Location = New System.Drawing.Point(3, 3)
        Me.SplitContainer3.Name = "SplitContainer3"
        '
        'SplitContainer3.Panel1
        '
        Me.SplitContainer3.Panel1.Controls.Add(Me.LabelP3)
        Me.SplitContainer3.Panel1.Controls.Add(Me.LabelP2)
        Me.SplitContainer3.Panel1.Controls.Add(Me.LabelP1)
        Me.SplitContainer3.Panel1.Controls.Add(Me.ProgressP3)
        Me.SplitContainer3.Panel1.Controls.Add(Me.ProgressP2)
        Me.SplitContainer3.Panel1.Controls.Add(Me.ProgressP1)
        '
        'SplitContainer3.Panel2
        '
        Me.SplitContainer3.Panel2.Controls.Add(Me.RichTextDeepScan)
        Me.SplitContainer3.Size = New System.Drawing.Size(740, 385)
        Me.SplitContainer3.SplitterDistance = 547
        Me.SplitContainer3.TabIndex = 6
        '
        'LabelP3
        '
        Me.LabelP3.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.LabelP3.Location = New System.Drawing.Point(11, 198)
        Me.LabelP3.Name = "LabelP3"
        Me.LabelP3.Size = New System.Drawing.Size(524, 18)
        Me.LabelP3.TabIndex = 11
        Me.LabelP3.Text = "Explaination here."
        Me.LabelP3.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'LabelP2
        '
        Me.LabelP2.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.LabelP2.Location = New System.Drawing.Point(11, 122)
        Me.LabelP2.Name = "LabelP2"
        Me.LabelP2.Size = New System.Drawing.Size(524, 18)
        Me.LabelP2.TabIndex = 10
        Me.LabelP2.Text = "Explaination here."
        Me.LabelP2.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'LabelP1
        '
        Me.LabelP1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.LabelP1.Location = New System.Drawing.Point(12, 48)
        Me.LabelP1.Name = "LabelP1"
        Me.LabelP1.Size = New System.Drawing.Size(523, 18)
        Me.LabelP1.TabIndex = 9
        Me.LabelP1.Text = "Finding RAID meta-data...."
        Me.LabelP1.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'ProgressP3
        '
        Me.ProgressP3.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ProgressP3.Location = New System.Drawing.Point(11, 219)
        Me.ProgressP3.MarqueeAnimationSpeed = 0
        Me.ProgressP3.Maximum = 1000
        Me.ProgressP3.Name = "ProgressP3"
        Me.ProgressP3.Size = New System.Drawing.Size(524, 34)
        Me.ProgressP3.TabIndex = 8
        '
        'ProgressP2
        '
        Me.ProgressP2.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ProgressP2.Location = New System.Drawing.Point(11, 143)
        Me.ProgressP2.MarqueeAnimationSpeed = 0
        Me.ProgressP2.Maximum = 1000
        Me.ProgressP2.Name = "ProgressP2"
        Me.ProgressP2.Size = New System.Drawing.Size(524, 34)
        Me.ProgressP2.TabIndex = 7
        '
        'ProgressP1
        '
        Me.ProgressP1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ProgressP1.Location = New System.Drawing.Point(11, 69)
        Me.ProgressP1.MarqueeAnimationSpeed = 0
        Me.ProgressP1.Maximum = 1000
        Me.ProgressP1.Name = "ProgressP1"
        Me.ProgressP1.Size = New System.Drawing.Size(524, 34)
        Me.ProgressP1.TabIndex = 6
        '
        'RichTextDeepScan
        '
        Me.RichTextDeepScan.Dock = System.Windows.Forms.DockStyle.Fill
        Me.RichTextDeepScan.Location = New System.Drawing.Point(0, 0)
        Me.RichTextDeepScan.Name = "RichTextDeepScan"
        Me.RichTextDeepScan.Size = New System.Drawing.Size(189, 385)
        Me.RichTextDeepScan.TabIndex = 0
        Me.RichTextDeepScan.Text = ""
        '
        'TabVolumes
        '
        Me.TabVolumes.Controls.Add(Me.SplitContainer4)
        Me.TabVolumes.Location = New System.Drawing.Point(4, 22)
        Me.TabVolumes.Name = "TabVolumes"
        Me.TabVolumes.Padding = New System.Windows.Forms.Padding(3)
        Me.TabVolumes.Size = New System.Drawing.Size(746, 391)
        Me.TabVolumes.TabIndex = 2
        Me.TabVolumes.Text = "Volumes"
        Me.TabVolumes.UseVisualStyleBackColor = True
        '
        'SplitContainer4
        '
        Me.SplitContainer4.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SplitContainer4.Location = New System.Drawing.Point(3, 3)
        Me.SplitContainer4.Name = "SplitContainer4"
        '
        'SplitContainer4.Panel1
        '
        Me.SplitContainer4.Panel1.Controls.Add(Me.ListViewVolumes)
        '
        'SplitContainer4.Panel2
        '
        Me.SplitContainer4.Panel2.Controls.Add(Me.RichTextVolumes)
        Me.SplitContainer4.Size = New System.Drawing.Size(740, 385)
        Me.SplitContainer4.SplitterDistance = 512
        Me.SplitContainer4.TabIndex = 1
        '
        'ListViewVolumes
        '
        Me.ListViewVolumes.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.ColumnHeader4, Me.ColumnHeader5, Me.ColumnHeader7, Me.ColumnHeader6, Me.chLayout})
        Me.ListViewVolumes.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ListViewVolumes.FullRowSelect = True
        Me.ListViewVolumes.Location = New System.Drawing.Point(0, 0)
        Me.ListViewVolumes.Name = "ListViewVolumes"
        Me.ListViewVolumes.Size = New System.Drawing.Size(512, 385)
        Me.ListViewVolumes.TabIndex = 1
        Me.ListViewVolumes.UseCompatibleStateImageBehavior = False
        Me.ListViewVolumes.View = System.Windows.Forms.View.Details
        '
        'ColumnHeader4
        '
        Me.ColumnHeader4.Text = ""
        Me.ColumnHeader4.Width = 40
        '
        'ColumnHeader5
        '
        Me.ColumnHeader5.Text = "Size"
        Me.ColumnHeader5.Width = 100
        '
        'ColumnHeader7
        '
        Me.ColumnHeader7.Text = "Drive letter"
        '
        'ColumnHeader6
        '
        Me.ColumnHeader6.Text = "File system"
        Me.ColumnHeader6.Width = 100
        '
        'chLayout
        '
        Me.chLayout.Text = ""
        Me.chLayout.Width = 100
        '
        'RichTextVolumes
        '
        Me.RichTextVolumes.Dock = System.Windows.Forms.DockStyle.Fill
        Me.RichTextVolumes.Location = New System.Drawing.Point(0, 0)
        Me.RichTextVolumes.Name = "RichTextVolumes"
        Me.RichTextVolumes.Size = New System.Drawing.Size(224, 385)
        Me.RichTextVolumes.TabIndex = 0
        Me.RichTextVolumes.Text = ""
        '
        'TabSpacedb
        '
        Me.TabSpacedb.Controls.Add(Me.SplitContainer2)
        Me.TabSpacedb.Location = New System.Drawing.Point(4, 22)
        Me.TabSpacedb.Name = "TabSpacedb"
        Me.TabSpacedb.Padding = New System.Windows.Forms.Padding(3)
        Me.TabSpacedb.Size = New System.Drawing.Size(746, 391)
        Me.TabSpacedb.TabIndex = 3
        Me.TabSpacedb.Text = "Pools"
        Me.TabSpacedb.UseVisualStyleBackColor = True
        '
        'SplitContainer2
        '
        Me.SplitContainer2.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SplitContainer2.Location = New System.Drawing.Point(3, 3)
        Me.SplitContainer2.Name = "SplitContainer2"
        '
        'SplitContainer2.Panel1
        '
        Me.SplitContainer2.Panel1.Controls.Add(Me.ListViewPools)
        '
        'SplitContainer2.Panel2
        '
        Me.SplitContainer2.Panel2.Controls.Add(Me.RichTextSpacedb)
        Me.SplitContainer2.Size = New System.Drawing.Size(740, 385)
        Me.SplitContainer2.SplitterDistance = 580
        Me.SplitContainer2.TabIndex = 0
        '
        'ListViewPools
        '
        Me.ListViewPools.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.ColumnHeader8, Me.ColumnHeader9, Me.ColumnHeader10, Me.ColumnHeader11, Me.ColumnHeader12})
        Me.ListViewPools.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ListViewPools.FullRowSelect = True
        Me.ListViewPools.HeaderStyle = System.Windows.Forms.ColumnHeaderStyle.Nonclickable
        Me.ListViewPools.Location = New System.Drawing.Point(0, 0)
        Me.ListViewPools.MultiSelect = False
        Me.ListViewPools.Name = "ListViewPools"
        Me.ListViewPools.Size = New System.Drawing.Size(580, 385)
        Me.ListViewPools.SmallImageList = Me.ImageListPool
        Me.ListViewPools.TabIndex = 0
        Me.ListViewPools.UseCompatibleStateImageBehavior = False
        Me.ListViewPools.View = System.Windows.Forms.View.Details
        '
        'ColumnHeader8
        '
        Me.ColumnHeader8.Text = ""
        Me.ColumnHeader8.Width = 150
        '
        'ColumnHeader9
        '
        Me.ColumnHeader9.Text = ""
        '
        'ColumnHeader10
        '
        Me.ColumnHeader10.Text = ""
        '
        'ColumnHeader11
        '
        Me.ColumnHeader11.Text = ""
        '
        'ColumnHeader12
        '
        Me.ColumnHeader12.Text = ""
        '
        'ImageListPool
        '
        Me.ImageListPool.ColorDepth = System.Windows.Forms.ColorDepth.Depth24Bit
        Me.ImageListPool.ImageSize = New System.Drawing.Size(16, 16)
        Me.ImageListPool.TransparentColor = System.Drawing.Color.Transparent
        '
        'RichTextSpacedb
        '
        Me.RichTextSpacedb.Dock = System.Windows.Forms.DockStyle.Fill
        Me.RichTextSpacedb.Location = New System.Drawing.Point(0, 0)
        Me.RichTextSpacedb.Name = "RichTextSpacedb"
        Me.RichTextSpacedb.Size = New System.Drawing.Size(156, 385)
        Me.RichTextSpacedb.TabIndex = 0
        Me.RichTextSpacedb.Text = ""
        '
        'TabFindDisksProgress
        '
        Me.TabFindDisksProgress.Controls.Add(Me.CheckBoxAutoScroll)
        Me.TabFindDisksProgress.Controls.Add(Me.BtnCloseFindDisks)
        Me.TabFindDisksProgress.Controls.Add(Me.LabelFindDisksProgress)
        Me.TabFindDisksProgress.Controls.Add(Me.ListViewFindDisksLog)
        Me.TabFindDisksProgress.Location = New System.Drawing.Point(4, 22)
        Me.TabFindDisksProgress.Name = "TabFindDisksProgress"
        Me.TabFindDisksProgress.Padding = New System.Windows.Forms.Padding(3)
        Me.TabFindDisksProgress.Size = New System.Drawing.Size(746, 391)
        Me.TabFindDisksProgress.TabIndex = 4
        Me.TabFindDisksProgress.Text = "Troubleshooting"
        Me.TabFindDisksProgress.UseVisualStyleBackColor = True
        '
        'CheckBoxAutoScroll
        '
        Me.CheckBoxAutoScroll.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.CheckBoxAutoScroll.AutoSize = True
        Me.CheckBoxAutoScroll.Checked = True
        Me.CheckBoxAutoScroll.CheckState = System.Windows.Forms.CheckState.Checked
        Me.CheckBoxAutoScroll.Location = New System.Drawing.Point(16, 366)
        Me.CheckBoxAutoScroll.Name = "CheckBoxAutoScroll"
        Me.CheckBoxAutoScroll.Size = New System.Drawing.Size(72, 17)
        Me.CheckBoxAutoScroll.TabIndex = 3
        Me.CheckBoxAutoScroll.Text = "Auto scroll"
        Me.CheckBoxAutoScroll.UseVisualStyleBackColor = True
        '
        'BtnCloseFindDisks
        '
        Me.BtnCloseFindDisks.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.BtnCloseFindDisks.Location = New System.Drawing.Point(586, 360)
        Me.BtnCloseFindDisks.Name = "BtnCloseFindDisks"
        Me.BtnCloseFindDisks.Size = New System.Drawing.Size(152, 23)
        Me.BtnCloseFindDisks.TabIndex = 2
        Me.BtnCloseFindDisks.Text = "Close"
        Me.BtnCloseFindDisks.UseVisualStyleBackColor = True
        '
        'LabelFindDisksProgress
        '
        Me.LabelFindDisksProgress.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.LabelFindDisksProgress.Location = New System.Drawing.Point(5, 3)
        Me.LabelFindDisksProgress.Name = "LabelFindDisksProgress"
        Me.LabelFindDisksProgress.Size = New System.Drawing.Size(738, 23)
        Me.LabelFindDisksProgress.TabIndex = 1
        Me.LabelFindDisksProgress.Text = "Label1"
        Me.LabelFindDisksProgress.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'ListViewFindDisksLog
        '
        Me.ListViewFindDisksLog.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ListViewFindDisksLog.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.ColumnHeader13, Me.ColumnHeader14})
        Me.ListViewFindDisksLog.FullRowSelect = True
        Me.ListViewFindDisksLog.HeaderStyle = System.Windows.Forms.ColumnHeaderStyle.Nonclickable
        Me.ListViewFindDisksLog.Location = New System.Drawing.Point(0, 29)
        Me.ListViewFindDisksLog.Name = "ListViewFindDisksLog"
        Me.ListViewFindDisksLog.Size = New System.Drawing.Size(746, 325)
        Me.ListViewFindDisksLog.TabIndex = 0
        Me.ListViewFindDisksLog.UseCompatibleStateImageBehavior = False
        Me.ListViewFindDisksLog.View = System.Windows.Forms.View.Details
        '
        'ColumnHeader13
        '
        Me.ColumnHeader13.Text = ""
        '
        'ColumnHeader14
        '
        Me.ColumnHeader14.Text = ""
        '
        'TimerDelayedStart
        '
        Me.TimerDelayedStart.Interval = 500
        '
        'OpenFileDialogImage
        '
        Me.OpenFileDialogImage.Filter = "Images and Virtual machine files(*.img,*.vmdk,*.vdi,*.vhd)|*.img;*.vmdk;*.vdi;*.v" & _
            "hd"
        Me.OpenFileDialogImage.FilterIndex = 2
        Me.OpenFileDialogImage.Multiselect = True
        Me.OpenFileDialogImage.ReadOnlyChecked = True
        Me.OpenFileDialogImage.RestoreDirectory = True
        Me.OpenFileDialogImage.Title = "Open disk image"
        '
        'TimerProgress
        '
        Me.TimerProgress.Interval = 250
        '
        'SaveXmlDialog
        '
        Me.SaveXmlDialog.Title = "Save XML description"
        '
        'FolderBrowserDeepScan
        '
        Me.FolderBrowserDeepScan.RootFolder = System.Environment.SpecialFolder.MyComputer
        '
        'MainWnd
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(754, 490)
        Me.Controls.Add(Me.ToolStrip1)
        Me.Controls.Add(Me.MainPages)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "MainWnd"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "StorageSpaces"
        Me.ToolStrip1.ResumeLayout(False)
        Me.ToolStrip1.PerformLayout()
        Me.MainPages.ResumeLayout(False)
        Me.TabDisks.ResumeLayout(False)
        Me.SplitContainer1.Panel1.ResumeLayout(False)
        Me.SplitContainer1.Panel2.ResumeLayout(False)
        Me.SplitContainer1.ResumeLayout(False)
        Me.TabDeepScanProgress.ResumeLayout(False)
        Me.SplitContainer3.Panel1.ResumeLayout(False)
        Me.SplitContainer3.Panel2.ResumeLayout(False)
        Me.SplitContainer3.ResumeLayout(False)
        Me.TabVolumes.ResumeLayout(False)
        Me.SplitContainer4.Panel1.ResumeLayout(False)
        Me.SplitContainer4.Panel2.ResumeLayout(False)
        Me.SplitContainer4.ResumeLayout(False)
        Me.TabSpacedb.ResumeLayout(False)
        Me.SplitContainer2.Panel1.ResumeLayout(False)
        Me.SplitContainer2.Panel2.ResumeLayout(False)
        Me.SplitContainer2.ResumeLayout(False)
        Me.TabFindDisksProgress.ResumeLayout(False)
        Me.TabFindDisksProgress.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents ToolStrip1 As System.Windows.Forms.ToolStrip
    Friend WithEvents MainPages As System.Windows.Forms.TabControl
    Friend WithEvents TabDisks As System.Windows.Forms.TabPage
    Friend WithEvents TabDeepScanProgress As System.Windows.Forms.TabPage
    Friend WithEvents BtnStart As System.Windows.Forms.ToolStripButton
    Friend WithEvents SplitContainer1 As System.Windows.Forms.SplitContainer
    Friend WithEvents ListViewDisks As System.Windows.Forms.ListView
    Friend WithEvents ColumnHeader1 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader2 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader3 As System.Windows.Forms.ColumnHeader
    Friend WithEvents TimerDelayedStart As System.Windows.Forms.Timer
    Friend WithEvents OpenFileDialogImage As System.Windows.Forms.OpenFileDialog
    Friend WithEvents BtnDisks As System.Windows.Forms.ToolStripSplitButton
    Friend WithEvents mOpenDiskImage As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents TimerProgress As System.Windows.Forms.Timer
    Friend WithEvents TabVolumes As System.Windows.Forms.TabPage
    Friend WithEvents BtnDebug As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolStripSeparator2 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents BtnHelp As System.Windows.Forms.ToolStripButton
    Friend WithEvents TabSpacedb As System.Windows.Forms.TabPage
    Friend WithEvents BtnRunFenmeRio As System.Windows.Forms.ToolStripButton
    Friend WithEvents BtnFindDisks As System.Windows.Forms.ToolStripButton
    Friend WithEvents SplitContainer2 As System.Windows.Forms.SplitContainer
    Friend WithEvents ToolStripSeparator4 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ListViewPools As System.Windows.Forms.ListView
    Friend WithEvents ColumnHeader8 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader9 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader10 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader11 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader12 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ImageListPool As System.Windows.Forms.ImageList
    Friend WithEvents ToolStripSeparator1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents BtnStop As System.Windows.Forms.ToolStripButton
    Friend WithEvents SaveXmlDialog As System.Windows.Forms.SaveFileDialog
    Friend WithEvents TabFindDisksProgress As System.Windows.Forms.TabPage
    Friend WithEvents ListViewFindDisksLog As System.Windows.Forms.ListView
    Friend WithEvents LabelFindDisksProgress As System.Windows.Forms.Label
    Friend WithEvents ColumnHeader13 As System.Windows.Forms.ColumnHeader
    Friend WithEvents BtnCloseFindDisks As System.Windows.Forms.Button
    Friend WithEvents BtnSaveLun As System.Windows.Forms.ToolStripDropDownButton
    Friend WithEvents ExportFenmeRioXMLFileToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ColumnHeader14 As System.Windows.Forms.ColumnHeader
    Friend WithEvents CheckBoxAutoScroll As System.Windows.Forms.CheckBox
    Friend WithEvents ToolStripMenuItem1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents SaveToRawSectorbysectorImageFileToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents SaveToVHDToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents SaveToVHDXToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents BtnDeepScan As System.Windows.Forms.ToolStripSplitButton
    Friend WithEvents LoadToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents FolderBrowserDeepScan As System.Windows.Forms.FolderBrowserDialog
    Friend WithEvents RichTextBoxDisks As System.Windows.Forms.RichTextBox
    Friend WithEvents RichTextSpacedb As System.Windows.Forms.RichTextBox
    Friend WithEvents SplitContainer3 As System.Windows.Forms.SplitContainer
    Friend WithEvents LabelP3 As System.Windows.Forms.Label
    Friend WithEvents LabelP2 As System.Windows.Forms.Label
    Friend WithEvents LabelP1 As System.Windows.Forms.Label
    Friend WithEvents ProgressP3 As System.Windows.Forms.ProgressBar
    Friend WithEvents ProgressP2 As System.Windows.Forms.ProgressBar
    Friend WithEvents ProgressP1 As System.Windows.Forms.ProgressBar
    Friend WithEvents RichTextDeepScan As System.Windows.Forms.RichTextBox
    Friend WithEvents SplitContainer4 As System.Windows.Forms.SplitContainer
    Friend WithEvents ListViewVolumes As System.Windows.Forms.ListView
    Friend WithEvents ColumnHeader4 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader5 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader6 As System.Windows.Forms.ColumnHeader
    Friend WithEvents chLayout As System.Windows.Forms.ColumnHeader
    Friend WithEvents RichTextVolumes As System.Windows.Forms.RichTextBox
    Friend WithEvents ColumnHeader7 As System.Windows.Forms.ColumnHeader

End Class
