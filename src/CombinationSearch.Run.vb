Partial Friend Module CombinationSearch

    ''' <summary>
    ''' The search thread's body. Candidates are the job's disks that no space uses yet; each
    ''' located disk then takes the place of every Markers.DiskCatalog stand-in with its
    ''' identifier. Ends by having the window enable Close.
    ''' </summary>
    Private Sub RunSearch(ByVal job As SearchJob)
        SyncLock Messages
            StepCount = 0
            ProgressCount = 0
        End SyncLock
        _sources = job.Disks
        _frames = job.Frames
        _parityWidths = New List(Of Integer)
        _located.Clear()
        _catalogs.Clear()
        _disks.Clear()

        Dim members As New List(Of Sources.Context)
        For Each frame As LayoutXml.Frame In _frames
            ' EntropyAnalyzer measures one block size per parity width.
            If frame.GetMode() = LayoutTypes.BoundKind.Parity AndAlso Not _parityWidths.Contains(frame.GetWidth()) Then
                _parityWidths.Add(frame.GetWidth())
            End If
            For Each child As LayoutXml.Node In frame._children
                Dim source As Sources.Context = CType(child, LayoutXml.Segment)._source
                If TypeOf source Is Markers.DiskCatalog Then
                    _catalogs.Add(CType(source, Markers.DiskCatalog))
                Else
                    members.Add(source)
                End If
            Next
        Next
        For Each source As Sources.Context In _sources
            If Not members.Contains(source) Then
                _disks.Add(source)
            End If
        Next

        FindLayout()

        For Each catalog As Markers.DiskCatalog In _catalogs
            Dim disk As Sources.Context = Nothing
            If _located.TryGetValue(catalog.GetIdentifier(), disk) Then
                For Each frame As LayoutXml.Frame In _frames
                    For index As Integer = 0 To frame._children.Count - 1
                        If CType(frame._children(index), LayoutXml.Segment)._source Is catalog Then
                            frame._children(index) = New LayoutXml.Segment(0, disk.LengthInSectors, disk)
                        End If
                    Next
                Next
            End If
        Next
        ReportStatus("Disks located", _located.Count, Nothing, Nothing)

        Dim window As MainWnd = Launcher._mainWindow
        If window IsNot Nothing AndAlso window.IsHandleCreated Then
            window.BeginInvoke(New MainWnd.CompletionCallback(AddressOf window.ShowFindDisksFinished))
        End If
    End Sub

    ''' <summary>
    ''' Queues a log line (the text, then the given values), counts it as a step, keeps first as
    ''' the progress when it is a number, and has the window show the queued lines.
    ''' </summary>
    Private Sub ReportStatus(ByVal text As String, ByVal first As Object, ByVal second As Object, ByVal third As Object)
        Dim values As New List(Of String)
        For Each value As Object In New Object() {first, second, third}
            If value IsNot Nothing Then
                values.Add(value.ToString)
            End If
        Next
        Dim line As String = text
        If values.Count > 0 Then
            line &= ": " & String.Join(", ", values)
        End If
        DebugLog.LogLine(line)

        SyncLock Messages
            Messages.Enqueue(line)
            StepCount += 1
            ProgressCount = 0
            If IsNumeric(first) Then
                ProgressCount = CInt(first)
            End If
        End SyncLock

        ' The search runs on its own thread, so the window shown by the program (not this
        ' thread's My.Forms instance) is asked to run the update on its own thread.
        Dim window As MainWnd = Launcher._mainWindow
        If window IsNot Nothing AndAlso window.IsHandleCreated Then
            window.BeginInvoke(New MainWnd.ProgressCallback(AddressOf window.AppendLogEntries))
        End If
    End Sub

End Module
