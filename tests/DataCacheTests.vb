''' <summary>
''' Tests that the deep-scan dataset survives saving and loading. FillState puts entries in the
''' shared static collections, and Saved writes them through DataCache.SaveDataset and returns the
''' file's bytes. Comparing those bytes shows whether a load restored the whole state or left it
''' untouched. Since the state is shared, each test first resets it with StartState, and the window
''' tests clear the cancel flag and main window when done.
''' </summary>
Public Class DataCacheTests

    ''' <summary>
    ''' A scan state with every section of the dataset filled.
    ''' </summary>
    Private Shared Sub FillState(ByVal images As PoolImages)
        ' Starts from empty collections, so the saved file holds only what is added here.
        DeepScanTests.StartState(images)
        DeepScan.Scanned.Add(Bits.Pack(0, 2), 3)
        EntryCodec.PointerTargets.Add(77, Bits.Pack(0, 2) * 1048576L + 40)
        ' One fingerprint of each of four types, so the file holds every one of them.
        EntryCodec.SlabStructures.Add(Bits.Pack(0, 2), New List(Of Fingerprints.Fingerprint) From {
            New Fingerprints.FileRecordFingerprint With {.Offset = 16, .RecordNumber = 5, .LastSectionIndex = 2},
            New Fingerprints.IndxFingerprint With {.Offset = 24, .LogSequenceNumber = 9, .ParentReference = 5},
            New Fingerprints.PointerFingerprint With {.Offset = 77 * 32},
            New FileSignatures.NameSignatureRule With {.Offset = 8, .SignatureIndices = New List(Of Integer) From {1, 4}}})
        DeepScan.Items.Add(New Signatures.TaggedBlockSignature With {.Offset = 1024, .totalLength = 2000})
        DeepScan.Items.Add(New Signatures.RiffListSignature With {.Offset = 4096, .totalLength = 30})
        DeepScan.Volumes.Add(New EntryCodec.BlockEntry With {.Slab = Bits.Pack(0, 2), .Sector = 0, .Type = EntryCodec.NtfsFsStartType.Mft, .Key = 16})
        DeepScan.AddReference(Bits.Pack(0, 2), Bits.Pack(0, 3), 2)
        DeepScan.AddLink(Bits.Pack(0, 2), PackedFields.Pack(1, LayoutTypes.BoundKind.Parity, 0, 2, 3), 1, Bits.Pack(0, 3), 12)
        BatchCodec.SlabStates.Add(Bits.Pack(0, 2), New BatchCodec.BatchState With {.Place = PackedFields.Pack(0, LayoutTypes.BoundKind.Parity, 1, 1, 3)})
        BatchCodec.SlabStates(Bits.Pack(0, 2)).Votes.Add(Bits.Pack(0, 3), 4)
        ' A second state left at its defaults is saved as well.
        BatchCodec.SlabStates.Add(Bits.Pack(0, 3), New BatchCodec.BatchState)
    End Sub

    ''' <summary>
    ''' Sets the shared DataDirectory before saving, so each call writes into its own folder.
    ''' </summary>
    Private Shared Function Saved(ByVal folder As String) As Byte()
        DataCache.DataDirectory = folder
        DataCache.SaveDataset()
        Return File.ReadAllBytes(Path.Combine(folder, "deepscan.dat"))
    End Function

    <Fact>
    Public Sub LoadGivesBackTheSavedScanState()
        Using images As New PoolImages(1, 0), first As New PoolImages(0), second As New PoolImages(0)
            FillState(images)
            Dim before As Byte() = Saved(first.Folder)
            ' Clears everything that was saved, so each value checked below can only come from the
            ' load.
            DeepScanTests.StartState(images)

            Assert.True(DataCache.LoadDataset(first.Folder))

            Assert.Equal(PackedFields.Pack(0, LayoutTypes.BoundKind.Parity, 1, 1, 3), BatchCodec.SlabStates(Bits.Pack(0, 2)).Place)
            Assert.Equal(12, BatchCodec.SlabLinks(Bits.Pack(0, 2)).Values.Single()(1)(Bits.Pack(0, 3)))
            Assert.Equal({Bits.Pack(0, 2)}, EntryCodec.SlabReferrers(Bits.Pack(0, 3)))
            Assert.Equal(5, CType(EntryCodec.SlabStructures(Bits.Pack(0, 2))(0), Fingerprints.FileRecordFingerprint).RecordNumber)
            ' Saving the loaded state anew must give the same bytes, so any value the load dropped
            ' or changed shows up.
            Assert.Equal(before, Saved(second.Folder))
        End Using
    End Sub

    <Fact>
    Public Sub LoadRefusesAnEmptyFolderOrADamagedFileAndNothingChanges()
        Using images As New PoolImages(1, 0), empty As New PoolImages(0), damaged As New PoolImages(0)
            FillState(images)
            Dim before As Byte() = Saved(damaged.Folder)
            ' Cutting off the last 9 bytes makes the damaged copy.
            File.WriteAllBytes(Path.Combine(damaged.Folder, "deepscan.dat"), before.Take(before.Length - 9).ToArray())

            Using window As MainWnd = DeepScanTests.LoadedWindow()
                For Each folder As String In {empty.Folder, damaged.Folder}
                    Dim seen As String = DeepScanTests.RunWithFolder(window, "LoadtoolStripMenuItem_Click", folder).Single()
                    Assert.EndsWith(": Cannot load the deep scan data from this folder.", seen)
                Next
            End Using

            ' The same bytes as before both loads show that the refused loads left FillState's
            ' data untouched.
            Assert.Equal(before, Saved(empty.Folder))
        End Using
    End Sub

    <Fact>
    Public Sub LoadAfterAStoppedScanScansOnAndListsTheVolumes()
        Using images As New PoolImages(3, 6), saved As New PoolImages(0), output As New PoolImages(0)
            DeepScanTests.WriteVolume(images, LayoutTypes.BoundKind.Parity, {0, 1, 2}, 0, 2, 16)
            DeepScanTests.StartState(images)
            Dim window As MainWnd = DeepScanTests.LoadedWindow()
            Try
                Assert.Empty(DeepScanTests.RunBehindTheGates(window, "RunDeepScan", saved.Folder))
                ' StartState sets Cancelled to False, so the stopped state has to be set after it.
                DeepScanTests.StartState(images)
                ' Stop leaves the scan cancelled until the next scan starts.
                CancelState.Cancelled = True

                ' saved.Folder answers the load's folder dialog; output.Folder answers any folder
                ' dialog after the first message box.
                Dim seen As List(Of String) = DeepScanTests.RunBehindTheGates(window, "LoadtoolStripMenuItem_Click", saved.Folder, output.Folder)
                Assert.EndsWith(": The deep scan data has been loaded.", seen.Single())
                Assert.Same(window.TabVolumes, window.MainPages.TabPages(0))
                Assert.Same(ClusterBuilder.Results.Single(), window.ListViewVolumes.Items.Cast(Of ListViewItem)().Single().Tag)
            Finally
                ' Shared state is reset, so later tests start without a cancelled scan or a main
                ' window.
                CancelState.Cancelled = False
                window.Dispose()
                Launcher._mainWindow = Nothing
            End Try
        End Using
    End Sub

End Class
