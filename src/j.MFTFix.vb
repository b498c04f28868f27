Imports Sources

Friend Module SlotRegistry

    ''' <summary>
    ''' Sources registered so far, keyed by slot number
    ''' </summary>
    Friend _slots As SortedList(Of Int32, Context) = New SortedList(Of Int32, Context)

    ''' <summary>
    ''' Fully (re-)initialize the slot list
    ''' </summary>
    ''' <param name="reportProgress"></param>
    ''' <remarks></remarks>
    Friend Sub InitializeSlots(ByVal reportProgress As Boolean)

        If reportProgress Then
            ProgressDialog.ShowProgress(StringTable.bhh(-1707699561), False, False)
        End If

        ' try to open a source for every slot number
        Dim cmfPosition As Int32
        Dim cmfSeg As PathSources.FileDataSource
        For cmfPosition = 0 To 255
            Dim currentSignature As String = cmfPosition.ToString
            Try
                AppHost.ProcessEvents()
                cmfSeg = New PathSources.FileDataSource(currentSignature)
                _slots.Add(cmfPosition, cmfSeg)
                AppHost.ProcessEvents()
            Catch ex1 As Exception
                ' skip on exception
            End Try
        Next

    End Sub

    ''' <summary>
    ''' Rebuild the slot list from the list view
    '''   Keeps the file sources, disposes and removes every other item
    ''' </summary>
    ''' <param name="view"></param>
    ''' <remarks></remarks>
    Friend Sub SyncSlotsWithListView(ByVal view As ListView)

        _slots.Clear()

        Dim uncmf As Queue(Of ListViewItem) = New Queue(Of ListViewItem)
        Dim cmfLVI As ListViewItem
        Dim nonMFTImageCount As Int32 = -100
        For Each cmfLVI In view.Items

            If TypeOf cmfLVI.Tag Is FileSourceDisk Then
                _slots.Add(nonMFTImageCount, DirectCast(cmfLVI.Tag, Context))
                nonMFTImageCount -= 1
            Else
                uncmf.Enqueue(cmfLVI)
            End If

        Next

        ' dispose and remove all items that were not kept
        While uncmf.Count > 0
            Dim cmfQueueItem As ListViewItem = uncmf.Dequeue
            DirectCast(cmfQueueItem.Tag, Context).Dispose()
            view.Items.Remove(cmfQueueItem)
        End While

    End Sub

End Module
