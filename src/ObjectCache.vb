''' <summary>
''' 非常に巨大なブロック単位をキャッシュする仕組みを提供する
''' </summary>
Friend Module ObjectCache

    ''' <summary>
    ''' Every cached sector sits here under its context and id, and its key is queued in _queue in
    ''' insertion order; Add2 enqueues only when it adds an entry and Clear empties both, so Evict
    ''' can drop the oldest first.
    ''' </summary>
    Private _blocks As New Dictionary(Of Sources.Context, Dictionary(Of Long, SectorModule.Sector))
    Private _queue As New Queue(Of CacheKey)
    Private _lock As New Object()
    Private _disabled As Boolean = False
    Private _capacity As Integer = &H20000
    Private _watcher As New System.Threading.Thread(AddressOf WatchMemory)

    ''' <summary>キャッシングを無効に設定する</summary>
    Friend Sub Disable()
        _disabled = True
    End Sub

    ''' <summary>キャッシング全体を有効にする</summary>
    ''' <remarks>初期状態は有効に設定されている</remarks>
    Friend Sub Enable()
        _disabled = False
    End Sub

    Friend Sub Clear()
        SyncLock _lock
            _queue.Clear()
            _blocks.Clear()
        End SyncLock
    End Sub
    Friend Function TryGet(ByVal context As Sources.Context, ByVal id As Long, ByRef sector As SectorModule.Sector) As Boolean

        ' Set before any check, so every miss, including a disabled cache, hands back
        ' SectorModule.SharedSector rather than the caller's value.
        sector = SectorModule.SharedSector

        If _disabled Then Return False

        SyncLock _lock
            If Not _blocks.ContainsKey(context) Then Return False
            If Not _blocks(context).ContainsKey(id) Then Return False
            sector = _blocks(context)(id)
            Return True
        End SyncLock

    End Function
    Friend Function Contains(ByVal context As Sources.Context, ByVal id As Long) As Boolean
        If _disabled Then Return False
        SyncLock _lock
            If Not _blocks.ContainsKey(context) Then Return False
            If Not _blocks(context).ContainsKey(id) Then Return False
            Return True
        End SyncLock
    End Function

    ''' <summary>
    ''' ブロックのデータをキャッシュする
    ''' </summary>
    Friend Sub Add2(ByVal context As Sources.Context, ByVal id As Long, ByVal sector As SectorModule.Sector)
        If _disabled Then Return

        Trace.Assert(Not context Is Nothing, StringTable.GetString(-1707696272))

        SyncLock _lock

            ' Once more than &H20000 (131072) keys are queued, Evict(&H5000) runs &H5000 \ &H200 +
            ' 1 = 41 passes, dropping at most 41 of the oldest entries per call.
            If _queue.Count > _capacity Then
                Evict(&H5000)
            End If

            If Not _blocks.ContainsKey(context) Then
                Try

                    ' Presized to CInt(131072 * 1.1) = 144179 slots; if creation throws, the whole
                    ' cache switches itself off and drops every entry instead of failing the
                    ' caller.
                    _blocks.Add(context, New Dictionary(Of Long, SectorModule.Sector)(CInt(_capacity * 1.1)))

                Catch ex As Exception

                    _disabled = True
                    _queue.Clear()
                    _blocks.Clear()
                    Return

                End Try
            End If

            ' A duplicate id keeps the first sector and adds no queue key, keeping one key per
            ' entry.
            If _blocks(context).ContainsKey(id) Then
                Return
            End If

            _blocks(context).Add(id, sector)

            Trace.Assert(Not context Is Nothing, StringTable.GetString(-1707696274))
            _queue.Enqueue(New CacheKey(context, id))
        End SyncLock

    End Sub
    ''' <summary>
    ''' Dequeues up to bytes \ 512 + 1 of the oldest keys, but does nothing below &amp;H8000 (32768)
    ''' queued entries and stops as soon as the count falls under that floor.
    ''' </summary>
    Private Sub Evict(ByVal bytes As Long)
        If _queue.Count < &H8000 Then Return
        SyncLock _lock
            For i As Long = 0 To bytes \ &H200

                If _queue.Count < &H8000 Then Return


                Dim key As CacheKey = _queue.Dequeue()

                Trace.Assert(Not key Is Nothing, StringTable.GetString(-1707696284))
                Trace.Assert(Not (key.Context Is Nothing), StringTable.GetString(-1707697005))
                _blocks(key.Context)(key.Id) = Nothing

                _blocks(key.Context).Remove(key.Id)

                ' Count = Nothing compares with zero, so an emptied context dictionary is dropped
                ' and the next Add2 for that context allocates a fresh presized one.
                If _blocks(key.Context).Count = Nothing Then _blocks.Remove(key.Context)


            Next
        End SyncLock
    End Sub


    Private Function GetAvailableMemory() As Long

        Return CLng(Math.Min(My.Computer.Info.AvailablePhysicalMemory, My.Computer.Info.AvailableVirtualMemory))

    End Function

    Private Sub WatchMemory()

        Dim Free_baseline As Long = GetAvailableMemory()
        Dim Goal As Long = CLng(Math.Max(Math.Min(My.Computer.Info.TotalPhysicalMemory, My.Computer.Info.TotalVirtualMemory) * 0.2, 1024 * 1024 * 100))

        While True


            System.Threading.Thread.Sleep(100)

            Dim Free_now As Long = GetAvailableMemory()
            Dim Free_delta As Long = Free_now - Free_baseline
            ' Goal is 20% of the smaller total memory but at least 100 MiB, and the prediction
            ' extends the last 100 ms trend one step: with a 1000 MiB goal, free memory falling
            ' from 1200 to 1050 MiB predicts 900, so Evict is asked for 100 MiB, up to 204,801
            ' dequeues.
            Dim Free_predict As Long = Free_now + Free_delta


            If Free_predict < Goal Then


                Evict(Math.Abs(Free_predict - Goal))

                ' Re-read after evicting so the next delta starts from the post-eviction state.
                Free_baseline = GetAvailableMemory()

            Else

                Free_baseline = Free_now

            End If

        End While


    End Sub

    Private NotInheritable Class CacheKey

        Friend Context As Sources.Context
        Friend Id As Long

        Sub New(ByVal context As Sources.Context, ByVal id As Long)

            Trace.Assert(Not (context Is Nothing))

            Me.Context = context
            Me.Id = id

        End Sub

    End Class

    ''' <summary>
    ''' Turns caching off, then back on only if some lowercased command-line argument equals one of
    ''' two table strings, then sizes the queue and starts the watcher; a Thread can be started only
    ''' once, so this runs a single time.
    ''' </summary>
    Friend Sub Initialize()
        Disable()

        Dim args As String() = Environment.GetCommandLineArgs
        For Each s As String In args

            s = s.ToLower

            If s = StringTable.GetString(-1707697014) Or _
                s = StringTable.GetString(-1707697019) Then
                _disabled = False
                Exit For
            End If

        Next

        If IntPtr.Size = 8 Then _capacity = &H20000

        _queue = New Queue(Of CacheKey)(CInt(_capacity * 1.1))

        _watcher.Start()

    End Sub

    Friend Sub Shutdown()

        ' The watcher loop never exits by itself; this is the only shown way it stops.
        _watcher.Abort()

    End Sub

End Module
