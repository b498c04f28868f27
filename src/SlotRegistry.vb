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
            ProgressDialog.ShowProgress(StringTable.GetString(-1707699561), False, False)
        End If

        ' try to open a source for every slot number
        Dim slot As Int32
        Dim source As PathSources.FileDataSource
        For slot = 0 To 255
            Try
                AppHost.ProcessEvents()
                source = New PathSources.FileDataSource(slot.ToString)
                _slots.Add(slot, source)
                AppHost.ProcessEvents()
            Catch ex As Exception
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

        Dim discarded As Queue(Of ListViewItem) = New Queue(Of ListViewItem)
        Dim item As ListViewItem
        Dim imageSlot As Int32 = -100
        For Each item In view.Items

            If TypeOf item.Tag Is FileSourceDisk Then
                _slots.Add(imageSlot, DirectCast(item.Tag, Context))
                imageSlot -= 1
            Else
                discarded.Enqueue(item)
            End If

        Next

        ' dispose and remove all items that were not kept
        While discarded.Count > 0
            Dim discardedItem As ListViewItem = discarded.Dequeue
            DirectCast(discardedItem.Tag, Context).Dispose()
            view.Items.Remove(discardedItem)
        End While

    End Sub

End Module
