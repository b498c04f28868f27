''' <summary>
''' Groups slabs into pools using the vote tables in BatchCodec.SlabStates and EntryCodec, then
''' turns each surviving pool into a LayoutXml.Frame and appends it to Results. RunClustering drives
''' the whole flow in a fixed order. It adds transitive votes, drops slabs with Place -1 and votes
''' that disagree or point at slabs without a state, and infers states for stateless slabs by
''' following high-scoring links from slabs that have one. It then merges slabs into pools greedily,
''' heaviest vote first. Pools are lists of slab indexes in slabs_attributed_to_pools: index 0 is a
''' holding list of unplaced slabs, and a pool emptied by a merge stays as an empty list so that
''' other indexes keep pointing at the same pool. Weak pools are pruned, and inference, grouping and
''' pruning run a second time before frames are built, with SlabStates changed in place throughout.
''' </summary>
Module ClusterBuilder

    ''' <summary>
    ''' Pools as lists of slab indexes. Index 0 is the holding list that identify_slab_pools fills
    ''' with every slab in SlabStates; later indexes are pools. A pool emptied by a merge stays as
    ''' an empty list, so other indexes are not shifted.
    ''' </summary>
    Private slabs_attributed_to_pools As New List(Of List(Of Int32))
    ''' <summary>
    ''' Frames built by RunClustering, one per non-empty pool. Frames are only appended; this module
    ''' never clears the list.
    ''' </summary>
    Friend Results As New List(Of LayoutXml.Frame)
    ''' <summary>
    ''' Every vote of every slab, flattened by identify_slab_pools and sorted heaviest first, so
    ''' that pools grow from the strongest votes.
    ''' </summary>
    Private votes_into_match_per_slab As New List(Of WeightedPair)
    ''' <summary>
    ''' Working list of candidate links for inference. It is refiltered and re-sorted on each pass.
    ''' </summary>
    Private match_list_and_votes_memory As New List(Of ScoredLink)
    ''' <summary>
    ''' Copy of the links taken by CollectCandidateLinks before any filtering.
    ''' </summary>
    Private match_list_and_votes_disk_with_transitives As New List(Of ScoredLink)

    ''' <summary>
    ''' Writes every PointerTargets key and its value to the log in ascending key order, between two
    ''' marker lines. It reads and changes nothing else.
    ''' </summary>
    Private Sub find_round_trips_in_the_matched_pools_lists()

        DebugLog.LogLine(StringTable.GetString(-1707681858))

        ' Sized from Count, so an empty PointerTargets gives a zero-length array and only the two
        ' marker lines are logged.
        Dim sorted_match_list_keys(EntryCodec.PointerTargets.Count - 1) As Int64

        EntryCodec.PointerTargets.Keys.CopyTo(sorted_match_list_keys, 0)

        Array.Sort(sorted_match_list_keys)

        For i As Int32 = 0 To sorted_match_list_keys.Length - 1

            DebugLog.LogLine(CStr(sorted_match_list_keys(i)) & StringTable.GetString(-1707700022) & CStr(EntryCodec.PointerTargets(sorted_match_list_keys(i))))

        Next

        DebugLog.LogLine(StringTable.GetString(-1707681830))

    End Sub
    ''' <summary>
    ''' Drops every slab whose Place is -1 from SlabStates and logs how many went, out of how many,
    ''' and the ratio. Votes that other slabs cast for the dropped slabs are left alone here and are
    ''' deleted later by fix_one_way_pools.
    ''' </summary>
    Private Sub remove_empty_slab_matches_from_match_lists()

        ' Slabs whose Place is -1 are collected first and removed after the scan, so SlabStates is
        ' not changed while its keys are enumerated.
        Dim slab_indexes_to_remove As New Queue(Of Int64)

        For Each slab_index As Int32 In BatchCodec.SlabStates.Keys

            If BatchCodec.SlabStates(slab_index).Place = -1 Then

                slab_indexes_to_remove.Enqueue(slab_index)

            End If

        Next

        ' "/" is floating division, so an empty SlabStates logs NaN rather than throwing.
        DebugLog.LogFormat(StringTable.GetString(-1707681850), slab_indexes_to_remove.Count, BatchCodec.SlabStates.Count, slab_indexes_to_remove.Count / BatchCodec.SlabStates.Count, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

        Do While slab_indexes_to_remove.Count > 0

            BatchCodec.SlabStates.Remove(slab_indexes_to_remove.Dequeue)

        Loop

    End Sub
    ''' <summary>
    ''' Keeps only votes backed by a slab whose unpacked fields agree with the voter's. A vote is
    ''' removed if it names a slab missing from SlabStates, names the voter itself, or names a slab
    ''' whose pool_start_has_changed, owning_pool_first_set_slab_has_changed or youngest_position
    ''' field differs. The youngest and pool_end_has_changed fields are not compared. Logs the
    ''' number of removed votes and the number kept.
    ''' </summary>
    Private Sub fix_one_way_pools()

        ' Used only for the final log line: votes removed, and votes left after removal, summed
        ' over all slabs.
        Dim one_way_pool_error_slabs As Int32 = 0
        Dim one_way_pool_matches As Int32 = 0

        For Each round_trip_tester_slab_index As Int32 In BatchCodec.SlabStates.Keys

            ' Votes to drop from this slab. There is one queue per slab, and it is emptied before
            ' the next slab is taken.
            Dim slabs_to_put_back_on_to_try_match_again As New Queue(Of Int32)

            Dim round_trip_tester_youngest As Int64

            Dim round_trip_tester_youngest_unique As Int64

            Dim round_trip_tester_youngest_position As LayoutTypes.BoundKind

            Dim round_trip_tester_youngest_position_unique As LayoutTypes.BoundKind

            Dim round_trip_tester_pool_start_has_changed As Int64
            Dim round_trip_tester_pool_end_has_changed As Int64
            Dim round_trip_tester_owning_pool_first_set_slab_has_changed As Int64

            Dim round_trip_tester_pool_start_has_changed_unique As Int64
            Dim round_trip_tester_pool_end_has_changed_unique As Int64
            Dim round_trip_tester_owning_pool_first_set_slab_has_changed_unique As Int32

            With BatchCodec.SlabStates(round_trip_tester_slab_index)

                ' The voter's packed Place is split into five fields, which are compared below
                ' against the same fields of each slab it votes for.
                PackedFields.Unpack(.Place, round_trip_tester_youngest, round_trip_tester_youngest_position, round_trip_tester_pool_start_has_changed, round_trip_tester_pool_end_has_changed, round_trip_tester_owning_pool_first_set_slab_has_changed)

                For Each round_trip_tester_match_slab_index As Int32 In .Votes.Keys

                    ' A vote for a slab without a state, such as one dropped for Place -1, cannot
                    ' be checked, so it is removed.
                    If Not BatchCodec.SlabStates.ContainsKey(round_trip_tester_match_slab_index) Then

                        slabs_to_put_back_on_to_try_match_again.Enqueue(round_trip_tester_match_slab_index)

                    Else

                        PackedFields.Unpack(.Place, round_trip_tester_youngest, round_trip_tester_youngest_position, round_trip_tester_pool_start_has_changed, round_trip_tester_pool_end_has_changed, round_trip_tester_owning_pool_first_set_slab_has_changed)

                        With BatchCodec.SlabStates(round_trip_tester_match_slab_index)

                            PackedFields.Unpack(.Place, round_trip_tester_youngest_unique, round_trip_tester_youngest_position_unique, round_trip_tester_pool_start_has_changed_unique, round_trip_tester_pool_end_has_changed_unique, round_trip_tester_owning_pool_first_set_slab_has_changed_unique)

                            ' An Unknown position on either side counts as a match. The voter's
                            ' position is copied over the other one, so the position test below
                            ' cannot fire. Example: voter Unknown and target of any kind give
                            ' equal positions.
                            If round_trip_tester_youngest_position_unique = LayoutTypes.BoundKind.Unknown Or round_trip_tester_youngest_position = LayoutTypes.BoundKind.Unknown Then
                                round_trip_tester_youngest_position_unique = round_trip_tester_youngest_position
                            End If

                            Dim changed As Boolean = False
                            Dim store_string As String = String.Empty

                            ' A slab voting for itself is always queued, so that vote is always
                            ' removed.
                            If round_trip_tester_slab_index = round_trip_tester_match_slab_index Then
                                store_string &= String.Format(StringTable.GetString(-1707682034))
                                changed = True
                            End If
                            ' Each differing field appends its own text to store_string, so one
                            ' log line lists every mismatch found for this vote.
                            If round_trip_tester_pool_start_has_changed_unique <> round_trip_tester_pool_start_has_changed Then
                                store_string &= String.Format(StringTable.GetString(-1707681985), round_trip_tester_pool_start_has_changed_unique, round_trip_tester_pool_start_has_changed)
                                changed = True
                            End If
                            If round_trip_tester_owning_pool_first_set_slab_has_changed_unique <> round_trip_tester_owning_pool_first_set_slab_has_changed Then
                                store_string &= String.Format(StringTable.GetString(-1707682011), round_trip_tester_owning_pool_first_set_slab_has_changed_unique, round_trip_tester_owning_pool_first_set_slab_has_changed)
                                changed = True
                            End If
                            If round_trip_tester_youngest_position_unique <> round_trip_tester_youngest_position Then
                                store_string &= String.Format(StringTable.GetString(-1707681971), round_trip_tester_youngest_position_unique, round_trip_tester_youngest_position)
                                changed = True
                            End If

                            ' A vote is queued at most once here, however many fields differ.
                            If changed Then
                                slabs_to_put_back_on_to_try_match_again.Enqueue(round_trip_tester_match_slab_index)
                                DebugLog.LogLine(store_string)
                            End If

                        End With

                    End If

                Next

                ' Removal is deferred so .Votes is not changed while its keys are being enumerated.
                Do While slabs_to_put_back_on_to_try_match_again.Count > 0

                    .Votes.Remove(slabs_to_put_back_on_to_try_match_again.Dequeue)
                    one_way_pool_error_slabs += 1

                Loop
                ' Counted after removal, so this sums the votes each slab keeps.
                one_way_pool_matches += .Votes.Count

            End With

        Next

        DebugLog.LogFormat(StringTable.GetString(-1707681932), one_way_pool_error_slabs, one_way_pool_matches, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

    End Sub
    ''' <summary>
    ''' Returns the index of the first list in slabs_attributed_to_pools that holds slab_index,
    ''' found by a linear scan. A result of 0 means the slab is still in the holding list. If no
    ''' list holds it, Trace.Assert reports a failure and the function ends with the default Int32
    ''' value, 0.
    ''' </summary>
    Private Function get_slabs_pool_id_from_slab_id(ByVal slab_index As Int32) As Int32

        Dim i As Int32

        For i = 0 To slabs_attributed_to_pools.Count - 1

            If slabs_attributed_to_pools.Item(i).Contains(slab_index) Then Return i

        Next

        Trace.Assert(False)

    End Function
    ''' <summary>
    ''' For each slab with metadata, every match slab listed in SlabReferrers passes its
    ''' SlabReferences vote count to each source slab listed for it. Votes reaching the same source
    ''' through several match slabs add up.
    ''' </summary>
    Private Sub add_transitive_slabs_to_match_list()

        ' Slabs without a state are skipped because there is no Votes to write into. A vote may
        ' still be added for a source that has no state, or for the slab itself; fix_one_way_pools
        ' later removes both kinds.
        For Each transitive_slab_index In EntryCodec.SlabReferences.Keys

            If BatchCodec.SlabStates.ContainsKey(transitive_slab_index) = False Then

                Continue For

            End If

            For Each transitive_match_slab_index In EntryCodec.SlabReferences.Item(transitive_slab_index).Keys

                If EntryCodec.SlabReferrers.ContainsKey(transitive_match_slab_index) = False Then

                    Continue For

                End If

                For Each source_slab_of_transitive_slab_match In EntryCodec.SlabReferrers.Item(transitive_match_slab_index)

                    If BatchCodec.SlabStates.Item(transitive_slab_index).Votes.ContainsKey(source_slab_of_transitive_slab_match) = False Then

                        BatchCodec.SlabStates.Item(transitive_slab_index).Votes.Add(source_slab_of_transitive_slab_match, 0)

                    End If

                    ' Example: SlabReferences(A) holds M with 3, and SlabReferrers(M) lists S1 and
                    ' S2. A.Votes(S1) and A.Votes(S2) each grow by 3. A second match slab N with 2
                    ' that also lists S1 adds 2 more to A.Votes(S1).
                    BatchCodec.SlabStates.Item(transitive_slab_index).Votes.Item(source_slab_of_transitive_slab_match) += EntryCodec.SlabReferences.Item(transitive_slab_index).Item(transitive_match_slab_index)

                Next

            Next

        Next

    End Sub
    ''' <summary>
    ''' Only writes to the log; reads SlabLinks and SlabStates and changes neither.
    ''' </summary>
    Private Sub print_match_lists(ByVal remove_admin_lines As Boolean)

        DebugLog.LogLine(StringTable.GetString(-1707682626))

        ' Walks SlabLinks as slab, then packed link key, then direction, then target and vote
        ' pairs, writing one log line per target.
        For Each slab_index In BatchCodec.SlabLinks.Keys

            For Each packed_link_value In BatchCodec.SlabLinks.Item(slab_index).Keys

                For Each match_disk_match_direction In BatchCodec.SlabLinks.Item(slab_index).Item(packed_link_value).Keys

                    For Each target_slab_votes In BatchCodec.SlabLinks.Item(slab_index).Item(packed_link_value).Item(match_disk_match_direction)

                        Dim s As String = String.Empty

                        Dim youngest As Int64
                        Dim youngest_position As LayoutTypes.BoundKind
                        Dim match_1_pool_start_has_changed As Int64
                        Dim match_1_pool_end_has_changed As Int64
                        Dim match_1_owning_pool_first_set_slab_has_changed As Int64
                        Dim match_1_disk As String = StringTable.GetString(-1707699112)
                        Dim match_2_disk As String = StringTable.GetString(-1707699112)

                        ' Each end of the link is marked by whether it has a state in SlabStates.
                        ' Both markers start from the same default text.
                        If BatchCodec.SlabStates.ContainsKey(slab_index) Then match_2_disk = StringTable.GetString(-1707687615)
                        If BatchCodec.SlabStates.ContainsKey(target_slab_votes.Key) Then match_1_disk = StringTable.GetString(-1707687615)

                        If remove_admin_lines = False Then

                            Dim combined_match_disk_name As String = match_1_disk & match_2_disk

                            ' When remove_admin_lines is False, two of the marker combinations are
                            ' not logged. When it is True, every line is logged.
                            If combined_match_disk_name = StringTable.GetString(-1707682596) Then Continue For
                            If combined_match_disk_name = StringTable.GetString(-1707699630) Then Continue For

                        End If

                        ' The packed link key is split into the fields written to the line below.
                        PackedFields.Unpack(packed_link_value, youngest, youngest_position, match_1_pool_start_has_changed, match_1_pool_end_has_changed, match_1_owning_pool_first_set_slab_has_changed)

                        s = String.Format(StringTable.GetString(-1707682613), youngest, match_1_pool_end_has_changed, match_1_owning_pool_first_set_slab_has_changed, youngest_position, target_slab_votes.Key, target_slab_votes.Value, slab_index, match_disk_match_direction, match_2_disk, match_1_disk)

                        DebugLog.LogLine(s)

                    Next

                Next

            Next

        Next

        DebugLog.LogLine(StringTable.GetString(-1707682781))

    End Sub
    ''' <summary>
    ''' Rebuilds match_list_and_votes_memory from SlabLinks, one ScoredLink per source, link key,
    ''' direction and target. It then saves an unfiltered copy. It reads only SlabLinks, so slabs
    ''' with and without a state both appear as sources and targets.
    ''' </summary>
    Public Sub CollectCandidateLinks()

        match_list_and_votes_memory = New List(Of ScoredLink)

        For Each slab_index In BatchCodec.SlabLinks.Keys

            For Each packed_link_value In BatchCodec.SlabLinks.Item(slab_index).Keys

                ' Only link keys whose signed value is at most 1 are used.
                If PackedFields.GetSignedValue(packed_link_value) <= 1 Then

                    For Each match_disk_match_direction In BatchCodec.SlabLinks.Item(slab_index).Item(packed_link_value).Keys

                        For Each target_slab_votes In BatchCodec.SlabLinks.Item(slab_index).Item(packed_link_value).Item(match_disk_match_direction)

                            ' A link whose signed value is 0 needs at least 10 votes. Any other
                            ' accepted signed value passes with any count. Example: signed value 0
                            ' with 7 votes is dropped, while signed value 1 with 2 votes is kept.
                            If (target_slab_votes.Value >= 10) OrElse (Not PackedFields.GetSignedValue(packed_link_value) = 0) Then

                                Dim data As New ScoredLink

                                data.SourceNode = slab_index
                                data.Tier = packed_link_value
                                data.Variant = match_disk_match_direction
                                data.TargetNode = target_slab_votes.Key
                                data.Score = target_slab_votes.Value

                                ' A link from a slab to itself is never kept.
                                If data.SourceNode <> data.TargetNode Then match_list_and_votes_memory.Add(data)

                            End If

                        Next

                    Next

                End If

            Next

        Next

        ' A new list, so later refiltering of match_list_and_votes_memory leaves this copy's
        ' membership intact. The ScoredLink objects themselves are shared by both lists.
        match_list_and_votes_disk_with_transitives = New List(Of ScoredLink)(match_list_and_votes_memory)

    End Sub
    ''' <summary>
    ''' Copies the working link list into a new one, leaving some links out. A link is dropped when
    ''' its target already has a state. A link whose source has a state is also dropped unless three
    ''' things match the source's Place: the kind, the low nibble, and the link's Variant against
    ''' the signed nibble. Links whose source has no state are kept, since that source may get a
    ''' state later in the same inference loop.
    ''' </summary>
    Private Sub remove_matches_to_slabs_already_in_the_pool_if_they_have_no_similar_properties()

        Dim new_match_list_and_votes_memory As New List(Of ScoredLink)(match_list_and_votes_memory.Count)

        For Each existing_match_lists_and_votes In match_list_and_votes_memory

            ' Empty branch: a target that already has a state is never a candidate, so the link is
            ' not copied.
            If BatchCodec.SlabStates.ContainsKey(existing_match_lists_and_votes.TargetNode) Then

            Else

                If BatchCodec.SlabStates.ContainsKey(existing_match_lists_and_votes.SourceNode) Then

                    Dim drop_slab_due_to_different_properties As Boolean = False
                    Dim composite_slab_id_to_test As Int64 = existing_match_lists_and_votes.Tier
                    Dim existing_pool_properties As Int64 = BatchCodec.SlabStates(existing_match_lists_and_votes.SourceNode).Place

                    ' Example: a source with low nibble 4 and signed nibble 2 keeps only links of
                    ' the same kind, with low nibble 4 and Variant 2.
                    If PackedFields.GetKind(composite_slab_id_to_test) <> PackedFields.GetKind(existing_pool_properties) Then
                        drop_slab_due_to_different_properties = True
                    End If
                    If PackedFields.GetLowNibble(composite_slab_id_to_test) <> PackedFields.GetLowNibble(existing_pool_properties) Then
                        drop_slab_due_to_different_properties = True
                    End If
                    If existing_match_lists_and_votes.Variant <> PackedFields.GetSignedNibble(existing_pool_properties) Then
                        drop_slab_due_to_different_properties = True
                    End If

                    If drop_slab_due_to_different_properties Then

                        Continue For

                    End If

                End If

                new_match_list_and_votes_memory.Add(existing_match_lists_and_votes)

            End If

        Next

        ' Frees the spare capacity reserved for the old count, since this list replaces the old
        ' one.
        new_match_list_and_votes_memory.TrimExcess()

        DebugLog.LogFormat(StringTable.GetString(-1707682751), match_list_and_votes_memory.Count, new_match_list_and_votes_memory.Count, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

        match_list_and_votes_memory = new_match_list_and_votes_memory

    End Sub
    ''' <summary>
    ''' Does the same as remove_empty_slab_matches_from_match_lists without the log line: every slab
    ''' with Place -1 leaves SlabStates.
    ''' </summary>
    Private Sub remove_unfound_slabs_from_match_list()

        Dim slabs_to_remove As New Queue(Of Int32)

        For Each slab_index As Int32 In BatchCodec.SlabStates.Keys

            If BatchCodec.SlabStates(slab_index).Place = -1 Then

                slabs_to_remove.Enqueue(slab_index)

            End If

        Next

        Do While slabs_to_remove.Count > 0

            BatchCodec.SlabStates.Remove(slabs_to_remove.Dequeue)

        Loop

    End Sub
    ''' <summary>
    ''' Gives a state to slabs that lack one, following the highest-scoring links first. Returns
    ''' True only when the pass stopped because its budget ran out, so the caller refilters and
    ''' calls again. False means the whole list was walked.
    ''' </summary>
    Private Function metadataless_matched_pools_have_deduced_their_pool_properties_and_have_added_into_a_new_pool() As Boolean

        ' The order comes from ScoredLink.CompareTo, highest Score first. List.Sort is not stable,
        ' so links with equal scores come out in no fixed order.
        match_list_and_votes_memory.Sort()

        Dim attachment_budget = 0

        ' Counts links whose source has a state at the start of the pass. The budget is half of
        ' that count.
        For i As Int32 = 0 To match_list_and_votes_memory.Count - 1

            If BatchCodec.SlabStates.ContainsKey(match_list_and_votes_memory.Item(i).SourceNode) Then
                attachment_budget += 1
            End If

        Next

        attachment_budget \= 2
        ' Example: 25 such links give a budget of 12, and the pass stops after 12 new states. With
        ' 19 links the half is 9, which is below 10, so the budget becomes Int32.MaxValue and the
        ' pass runs to the end of the list.
        If attachment_budget < 10 Then attachment_budget = Int32.MaxValue

        For i = 0 To match_list_and_votes_memory.Count - 1

            With match_list_and_votes_memory.Item(i)

                ' Membership in SlabStates is checked live. A target attached earlier in this pass
                ' can act as a source later in the same pass.
                If BatchCodec.SlabStates.ContainsKey(.SourceNode) = False Then Continue For
                ' A slab is only attached once, by its highest-scoring link, because the list is
                ' sorted and a target already in SlabStates is skipped.
                If BatchCodec.SlabStates.ContainsKey(.TargetNode) = True Then Continue For
                DebugLog.LogFormat(StringTable.GetString(-1707682720), .SourceNode, .TargetNode, PackedFields.Describe(.Tier), .Score, Nothing, Nothing, Nothing, Nothing, Nothing)
                Dim inferred_state As New BatchCodec.BatchState
                Dim source_composite_slab_id As Int64
                source_composite_slab_id = BatchCodec.SlabStates(.SourceNode).Place
                ' The inferred state comes from the source slab and the link. Its value is source
                ' value plus link value. Kind, slot and low nibble are copied from the source. Its
                ' signed nibble is (source nibble + link nibble) wrapped into 0 to source low
                ' nibble - 1. Example: nibbles 3 and 2 with low nibble 4 give 1. VB Mod keeps the
                ' sign of a negative sum (-3 Mod 4 = -3), so the low nibble is added and Mod taken
                ' again: nibbles 0 and -3 with low nibble 4 give 1. A zero low nibble throws
                ' DivideByZeroException.
                inferred_state.Place = PackedFields.Pack(PackedFields.GetSignedValue(source_composite_slab_id) + PackedFields.GetSignedValue(.Tier), PackedFields.GetKind(source_composite_slab_id), PackedFields.GetSlot(source_composite_slab_id), ((PackedFields.GetSignedNibble(source_composite_slab_id) + PackedFields.GetSignedNibble(.Tier)) Mod PackedFields.GetLowNibble(source_composite_slab_id) + PackedFields.GetLowNibble(source_composite_slab_id)) Mod PackedFields.GetLowNibble(source_composite_slab_id), PackedFields.GetLowNibble(source_composite_slab_id))
                ' The new slab gets a single vote back to its source, so identify_slab_pools will
                ' pair them.
                inferred_state.Votes.Add(.SourceNode, .Score)
                ' Adding the target now lets it act as a source for later links in this pass and
                ' keeps any other link from attaching it again.
                BatchCodec.SlabStates.Add(.TargetNode, inferred_state)
                attachment_budget -= 1
                ' The budget is tested only after an attach, so a pass that attaches nothing
                ' returns False.
                If attachment_budget = 0 Then
                    Return True
                End If

            End With

        Next

        Return False

    End Function
    ''' <summary>
    ''' Rebuilds the candidate links from SlabLinks. It then alternates refiltering and inference
    ''' until an inference pass walks the whole list without using up its budget.
    ''' </summary>
    Private Sub create_new_pool_if_any_slabs_and_transitives_have_matching_properties_but_unfound_pools()

        CollectCandidateLinks()

        DebugLog.LogLine(StringTable.GetString(-1707682341))

        Dim match_list_contains_new_metadataless_matched_pools As Boolean
        ' Each True return means a full budget of at least 10 new slabs went into SlabStates. The
        ' refilter drops links to them, so the loop ends once no targets are left.
        Do
            DebugLog.LogLine(StringTable.GetString(-1707682306))
            remove_matches_to_slabs_already_in_the_pool_if_they_have_no_similar_properties()
            match_list_contains_new_metadataless_matched_pools = metadataless_matched_pools_have_deduced_their_pool_properties_and_have_added_into_a_new_pool()
        Loop While match_list_contains_new_metadataless_matched_pools

    End Sub
    ''' <summary>
    ''' Builds pools by greedy merging. Every slab in SlabStates starts in the holding list at index
    ''' 0. Each vote, heaviest first, then starts a pool from two held slabs, adds a held slab to
    ''' the other slab's pool, or merges two pools. The helpers refuse a move when two slabs would
    ''' clash. The list must be empty on entry, because the holding list is added with Add, and
    ''' every slab a vote names must be in SlabStates for the pool lookups to find it.
    ''' </summary>
    Private Sub identify_slab_pools()

        slabs_attributed_to_pools.Add(New List(Of Int32))

        ' Cleared so votes from an earlier call are not counted twice.
        votes_into_match_per_slab.Clear()

        For Each slab_index In BatchCodec.SlabStates.Keys

            Dim slab_meta As BatchCodec.BatchState

            slab_meta = BatchCodec.SlabStates(slab_index)

            ' need to replicate the votes dictionary down here because I need to be able to remove slabs to build a better record
            ' having two dictionaries would be expensive, hence the temp list

            For Each slab_match In slab_meta.Votes

                ' Weight is the vote count, FirstNode is the slab that holds the vote, and
                ' SecondNode is the slab the vote names.
                votes_into_match_per_slab.Add(New WeightedPair(slab_match.Value, slab_index, slab_match.Key))

            Next

            slabs_attributed_to_pools.Item(0).Add(slab_index)

        Next

        ' Heaviest first through WeightedPair.CompareTo. Ties come out in no fixed order because
        ' List.Sort is not stable.
        votes_into_match_per_slab.Sort()

        DebugLog.LogLine(StringTable.GetString(-1707682529))

        For i = 0 To votes_into_match_per_slab.Count - 1

            With votes_into_match_per_slab.Item(i)

                DebugLog.LogFormat(StringTable.GetString(-1707682548), .Weight, .FirstNode, .SecondNode, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

            End With

        Next
        ProgressReporter.SetPhase(3, 0, 0.5)

        For i = 0 To votes_into_match_per_slab.Count - 1

            With votes_into_match_per_slab.Item(i)

                ' Looked up again for each vote because earlier moves and merges change which pool
                ' holds a slab. Each lookup scans every pool.
                Dim slab_index_of_slab_receiving_votes_pool As Int32 = get_slabs_pool_id_from_slab_id(.FirstNode)
                Dim slab_index_of_slab_casting_the_vote_pool As Int32 = get_slabs_pool_id_from_slab_id(.SecondNode)

                DebugLog.LogFormat(StringTable.GetString(-1707682515), .FirstNode, slab_index_of_slab_receiving_votes_pool, .SecondNode, slab_index_of_slab_casting_the_vote_pool, Nothing, Nothing, Nothing, Nothing, Nothing)

                ' Example: votes (9, A, B) then (5, A, C), with all three slabs held. The first
                ' vote creates pool 1 with A and B. The second finds A in pool 1 and C held, so C
                ' joins pool 1 unless a slab there claims the same spot. When both slabs are
                ' already in one pool, merge_two_existing_pools returns without change.
                If slab_index_of_slab_receiving_votes_pool = 0 And slab_index_of_slab_casting_the_vote_pool = 0 Then
                    create_a_new_pool(.FirstNode, .SecondNode)
                ElseIf slab_index_of_slab_receiving_votes_pool = 0 And slab_index_of_slab_casting_the_vote_pool <> 0 Then
                    add_a_slab_to_an_existing_pool(slab_index_of_slab_casting_the_vote_pool, .FirstNode)
                ElseIf slab_index_of_slab_receiving_votes_pool <> 0 And slab_index_of_slab_casting_the_vote_pool = 0 Then
                    add_a_slab_to_an_existing_pool(slab_index_of_slab_receiving_votes_pool, .SecondNode)
                Else
                    merge_two_existing_pools(slab_index_of_slab_receiving_votes_pool, slab_index_of_slab_casting_the_vote_pool)
                End If

            End With

        Next
        ProgressReporter.SetPhase(3, 0, 1.0)

        ' Logs each non-empty pool and its slabs. Emptied pools are skipped.
        For i = 1 To slabs_attributed_to_pools.Count - 1

            If slabs_attributed_to_pools.Item(i).Count = 0 Then Continue For

            DebugLog.LogFormat(StringTable.GetString(-1707682489), i, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            For j = 0 To slabs_attributed_to_pools.Item(i).Count - 1

                DebugLog.LogFormat(StringTable.GetString(-1707682442), slabs_attributed_to_pools.Item(i).Item(j), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

            Next

        Next

    End Sub
    ''' <summary>
    ''' Drops weak pools. A non-empty pool is removed when its slabs cover fewer than 6 distinct
    ''' signed values, or when more than 40 percent of count times low nibble positions are empty.
    ''' Slabs of removed pools leave SlabStates, their pools leave slabs_attributed_to_pools, and
    ''' every vote for a removed slab is deleted from the remaining slabs.
    ''' </summary>
    Private Sub remove_pools_that_have_less_than_6_elements()

        DebugLog.LogLine(StringTable.GetString(-1707682457))

        Dim slabs_to_remove_after_this_pool_removal_loop As New List(Of Int32)
        Dim pools_to_remove As New List(Of Int32)

        ' Starts at 1, so the holding list is never judged or removed, and slabs left in it keep
        ' their state.
        For i = 1 To slabs_attributed_to_pools.Count - 1

            If slabs_attributed_to_pools.Item(i).Count = 0 Then

                DebugLog.LogFormat(StringTable.GetString(-1707683188), i, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

            Else

                Dim sets_with_minimum_number_of_disks = New HashSet(Of Int32)

                For j = 0 To slabs_attributed_to_pools.Item(i).Count - 1

                    ' Counts distinct signed values among the pool's slabs; slabs sharing a value
                    ' count once. Example: values 0, 0, 1, 2, 3, 4, 5 give 6, which passes this
                    ' test.
                    sets_with_minimum_number_of_disks.Add(CInt(PackedFields.GetSignedValue(BatchCodec.SlabStates.Item(slabs_attributed_to_pools.Item(i).Item(j)).Place)))

                Next

                If sets_with_minimum_number_of_disks.Count < 6 Then

                    DebugLog.LogFormat(StringTable.GetString(-1707683168), i, 6, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                    pools_to_remove.Add(i)

                Else

                    ' The low nibble of the pool's first slab is used for the whole pool.
                    Dim set_size = PackedFields.GetLowNibble(BatchCodec.SlabStates.Item(slabs_attributed_to_pools.Item(i).Item(0)).Place)
                    ' Example: Count of 10 and low nibble 4 give 40 fillable slabs. With 20
                    ' present, 0.5 are missing, which is above 0.4, so the pool is dropped. With
                    ' 25 present, 0.375 are missing and the pool is kept.
                    Dim maximum_fillable_slabs As Int32 = sets_with_minimum_number_of_disks.Count * set_size
                    Dim slabs_actually_filled = slabs_attributed_to_pools.Item(i).Count
                    Dim slabs_not_found = maximum_fillable_slabs - slabs_actually_filled
                    ' "/" on two Int32 values yields a Double, so the logged ratio is fractional,
                    ' not truncated.
                    DebugLog.LogFormat(StringTable.GetString(-1707683087), i, slabs_not_found / maximum_fillable_slabs, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                    If (1.0 * slabs_not_found / maximum_fillable_slabs) > 0.4 Then

                        pools_to_remove.Add(i)

                    End If

                End If

            End If

        Next

        ' The indexes in pools_to_remove are still valid here because the pool list is rebuilt
        ' only afterwards.
        For i = 0 To pools_to_remove.Count - 1

            With slabs_attributed_to_pools.Item(pools_to_remove.Item(i))

                For j = 0 To .Count - 1

                    BatchCodec.SlabStates.Remove(.Item(j))
                    slabs_to_remove_after_this_pool_removal_loop.Add(.Item(j))
                    DebugLog.LogFormat(StringTable.GetString(-1707683305), .Item(j), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

                Next

            End With

        Next

        ' Rebuilt rather than removed in place, so indexes do not shift during removal. Surviving
        ' pools get new, lower indexes, and the holding list stays at 0.
        Dim new_pool_list As New List(Of List(Of Int32))

        For i = 0 To slabs_attributed_to_pools.Count - 1

            If pools_to_remove.Contains(i) = False Then

                new_pool_list.Add(slabs_attributed_to_pools.Item(i))

            End If

        Next
        slabs_attributed_to_pools = new_pool_list
        DebugLog.LogFormat(StringTable.GetString(-1707683268), slabs_to_remove_after_this_pool_removal_loop.Count, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)


        ' Each remaining slab is checked against every removed slab. Votes for removed slabs are
        ' deleted so that a later identify_slab_pools call does not look up a slab that no pool
        ' holds.
        For Each slab_index As Int32 In BatchCodec.SlabStates.Keys

            For Each removed_slab_index As Int32 In slabs_to_remove_after_this_pool_removal_loop

                If BatchCodec.SlabStates(slab_index).Votes.ContainsKey(removed_slab_index) Then

                    BatchCodec.SlabStates(slab_index).Votes.Remove(removed_slab_index)

                End If

            Next

        Next

        DebugLog.LogLine(StringTable.GetString(-1707683292))

    End Sub
    ''' <summary>
    ''' Runs the full clustering in order: transitive votes, cleanup, then two rounds of inference,
    ''' grouping and pruning. It ends by appending one frame per surviving pool to Results and logs
    ''' each step's duration in seconds.
    ''' </summary>
    Friend Sub RunClustering()

        ' The pools of an earlier run must not stay ahead of this run's holding list.
        slabs_attributed_to_pools.Clear()
        Dim start_time As DateTime = Now
        ' Transitive votes are added before slabs with Place -1 are removed, so those slabs can
        ' still relay votes at this point.
        add_transitive_slabs_to_match_list()
        DebugLog.LogFormat(StringTable.GetString(-1707683259), Now.Subtract(start_time).TotalSeconds, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

        start_time = Now
        remove_empty_slab_matches_from_match_lists()
        DebugLog.LogFormat(StringTable.GetString(-1707682915), Now.Subtract(start_time).TotalSeconds, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

        start_time = Now
        ' Runs after the Place -1 removal, so votes for those slabs are among the ones it deletes.
        fix_one_way_pools()
        DebugLog.LogFormat(StringTable.GetString(-1707682894), Now.Subtract(start_time).TotalSeconds, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

        start_time = Now
        ' First round: infer states, group slabs and prune weak pools.
        create_new_pool_if_any_slabs_and_transitives_have_matching_properties_but_unfound_pools()
        DebugLog.LogFormat(StringTable.GetString(-1707682864), Now.Subtract(start_time).TotalSeconds, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

        start_time = Now
        identify_slab_pools()
        DebugLog.LogFormat(StringTable.GetString(-1707682841), Now.Subtract(start_time).TotalSeconds, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

        start_time = Now
        ' Slabs of dropped pools leave SlabStates here, so they cannot act as sources when inference
        ' runs again.
        remove_pools_that_have_less_than_6_elements()
        ' Emptied so the next identify_slab_pools call puts its holding list at index 0.
        slabs_attributed_to_pools.Clear()
        DebugLog.LogFormat(StringTable.GetString(-1707683068), Now.Subtract(start_time).TotalSeconds, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

        start_time = Now
        match_list_and_votes_memory = New List(Of ScoredLink)(match_list_and_votes_disk_with_transitives)
        DebugLog.LogFormat(StringTable.GetString(-1707682977), Now.Subtract(start_time).TotalSeconds, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

        start_time = Now
        ' Second round. Slabs from pools dropped in the first round no longer have a state, so
        ' links from remaining slabs can attach them again with a newly inferred state.
        create_new_pool_if_any_slabs_and_transitives_have_matching_properties_but_unfound_pools()
        DebugLog.LogFormat(StringTable.GetString(-1707682947), Now.Subtract(start_time).TotalSeconds, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

        start_time = Now
        identify_slab_pools()
        DebugLog.LogFormat(StringTable.GetString(-1707683700), Now.Subtract(start_time).TotalSeconds, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

        start_time = Now
        ' No Clear follows this call, so the pool list built here is the one turned into frames
        ' below.
        remove_pools_that_have_less_than_6_elements()
        DebugLog.LogFormat(StringTable.GetString(-1707683068), Now.Subtract(start_time).TotalSeconds, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

        ' Starts at 1, so the holding list never becomes a frame.
        For pool_index As Int32 = 1 To slabs_attributed_to_pools.Count - 1

            If slabs_attributed_to_pools.Item(pool_index).Count = 0 Then

                DebugLog.LogFormat(StringTable.GetString(-1707683188), pool_index, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

            Else

                ' This holds because pool pruning removes slabs from SlabStates and from the pool
                ' list together.
                Trace.Assert(BatchCodec.SlabStates.ContainsKey(slabs_attributed_to_pools.Item(pool_index).Item(0)), StringTable.GetString(-1707683679))

                Dim slab_meta As BatchCodec.BatchState = BatchCodec.SlabStates.Item(slabs_attributed_to_pools.Item(pool_index).Item(0))
                ' The frame's set size and kind come from the pool's first slab only.
                Dim set_size_of_first_metadata_slab_in_pool As Int64 = PackedFields.GetLowNibble(slab_meta.Place)
                Dim kind_of_first_metadata_slab_in_pool As LayoutTypes.BoundKind = PackedFields.GetKind(slab_meta.Place)
                Dim pool_frame = New LayoutXml.Frame(CInt(set_size_of_first_metadata_slab_in_pool), kind_of_first_metadata_slab_in_pool, StringTable.GetString(-1707691538))

                ' Every frame gets one child Segment per checked source, each running from sector
                ' 0 to that source's length.
                For i = 0 To EntryCodec.CheckedSourceCount - 1

                    pool_frame.AddChild(New LayoutXml.Segment(0, EntryCodec.CheckedSources(i).LengthInSectors(), EntryCodec.CheckedSources(i)))

                Next

                For j = 0 To slabs_attributed_to_pools.Item(pool_index).Count - 1

                    Trace.Assert(BatchCodec.SlabStates.ContainsKey(slabs_attributed_to_pools.Item(pool_index).Item(j)), StringTable.GetString(-1707683617))

                    slab_meta = BatchCodec.SlabStates.Item(slabs_attributed_to_pools.Item(pool_index).Item(j))

                    ' Each slab is placed by its signed value and signed nibble, and its own slab
                    ' index is the stored entry.
                    Dim disk_position_in_storage_pool As Int64 = PackedFields.GetSignedNibble(slab_meta.Place)

                    Dim slab_index_position_in_storage_pool As Int64 = PackedFields.GetSignedValue(slab_meta.Place)

                    Dim match_slab_index As Int64 = slabs_attributed_to_pools.Item(pool_index).Item(j)

                    pool_frame.SetEntry(slab_index_position_in_storage_pool, CInt(disk_position_in_storage_pool), CInt(match_slab_index))

                Next

                Results.Add(pool_frame)

            End If

        Next

    End Sub
    ''' <summary>
    ''' Returns True when both slabs claim the same spot, meaning equal signed value and equal
    ''' signed nibble. Example: values 5 and 5 with nibbles 2 and 2 give True; values 5 and 5 with
    ''' nibbles 2 and 3 give False. Both slabs must be in SlabStates, and Trace.Assert reports a
    ''' failure if their low nibbles or slots differ.
    ''' </summary>
    Private Function disk_position_matching_to_the_simple_layout(ByVal disk_index_first As Int32, ByVal disk_index_second As Int32) As Boolean

        Dim first_slab_meta = BatchCodec.SlabStates.Item(disk_index_first)
        Dim second_slab_meta = BatchCodec.SlabStates.Item(disk_index_second)
        Dim first_slab_index_position_in_storage_pool = PackedFields.GetSignedValue(first_slab_meta.Place)
        Dim second_slab_index_position_in_storage_pool = PackedFields.GetSignedValue(second_slab_meta.Place)
        Dim first_disk_position_in_storage_pool = PackedFields.GetSignedNibble(first_slab_meta.Place)
        Dim second_disk_position_in_storage_pool = PackedFields.GetSignedNibble(second_slab_meta.Place)
        Dim set_size = PackedFields.GetLowNibble(first_slab_meta.Place)
        Dim set_size_for_second_pool = PackedFields.GetLowNibble(second_slab_meta.Place)

        Trace.Assert(set_size = set_size_for_second_pool, StringTable.GetString(-1707683627))
        Trace.Assert(PackedFields.GetSlot(first_slab_meta.Place) = PackedFields.GetSlot(second_slab_meta.Place), StringTable.GetString(-1707683645))

        If first_slab_index_position_in_storage_pool = second_slab_index_position_in_storage_pool And first_disk_position_in_storage_pool = second_disk_position_in_storage_pool Then
            Return True
        Else
            Return False
        End If

    End Function
    ''' <summary>
    ''' Starts a new pool from two held slabs. If both claim the same spot, only the first goes into
    ''' the new pool and the second stays in the holding list.
    ''' </summary>
    Private Sub create_a_new_pool(ByVal disk_index_first As Int32, ByVal disk_index_second As Int32)

        Dim this_op_string As String = String.Format(StringTable.GetString(-1707683591), disk_index_first, disk_index_second)

        Try

            If disk_position_matching_to_the_simple_layout(disk_index_first, disk_index_second) Then

                this_op_string &= StringTable.GetString(-1707683823) & disk_index_second.ToString(StringTable.GetString(-1707699859)) & StringTable.GetString(-1707683780)

                disk_index_second = disk_index_first

            End If

            ' The new pool is appended before the lookups. Being empty, it cannot match, so both
            ' lookups find the slabs' current lists, which identify_slab_pools only lets be the
            ' holding list.
            slabs_attributed_to_pools.Add(New List(Of Int32))

            Dim first_disk_pool_index As Int32 = get_slabs_pool_id_from_slab_id(disk_index_first)

            Dim second_disk_pool_index As Int32 = get_slabs_pool_id_from_slab_id(disk_index_second)

            slabs_attributed_to_pools.Item(first_disk_pool_index).Remove(disk_index_first)

            If disk_index_first <> disk_index_second Then

                slabs_attributed_to_pools.Item(second_disk_pool_index).Remove(disk_index_second)

            End If

            ' The new pool is the last list, at index Count - 1.
            slabs_attributed_to_pools.Item(slabs_attributed_to_pools.Count - 1).Add(disk_index_first)

            If disk_index_first <> disk_index_second Then

                slabs_attributed_to_pools.Item(slabs_attributed_to_pools.Count - 1).Add(disk_index_second)

            End If

            this_op_string &= String.Format(StringTable.GetString(-1707683799), slabs_attributed_to_pools.Count - 1)

        Finally

            ' Finally writes the log line whatever path the Try takes, including an exception.
            DebugLog.LogLine(this_op_string)

        End Try

    End Sub
    ''' <summary>
    ''' Moves a held slab into pool_index unless a slab already there claims the same spot, in which
    ''' case the slab stays in the holding list. Exit Sub inside Try still runs Finally, so that
    ''' outcome is logged too.
    ''' </summary>
    Private Sub add_a_slab_to_an_existing_pool(ByVal pool_index As Int32, ByVal slab_index_to_add As Int32) ' first is the existing pool, 2nd is the slab to add

        Dim this_op_string As String = String.Format(StringTable.GetString(-1707683748), slab_index_to_add, pool_index)

        Try

            ' first check for slab_index_to_add in pool index for pool_index

            For Each disk_index As Int32 In slabs_attributed_to_pools.Item(pool_index)

                If disk_position_matching_to_the_simple_layout(disk_index, slab_index_to_add) Then

                    this_op_string &= StringTable.GetString(-1707683728)
                    Exit Sub

                End If

            Next

            ' Found by lookup rather than assumed, although identify_slab_pools only calls this
            ' for a slab in the holding list.
            Dim pool_index_to_strip_slab_from As Int32 = get_slabs_pool_id_from_slab_id(slab_index_to_add)

            slabs_attributed_to_pools.Item(pool_index_to_strip_slab_from).Remove(slab_index_to_add)

            slabs_attributed_to_pools.Item(pool_index).Add(slab_index_to_add)

            this_op_string &= StringTable.GetString(-1707696585)

        Finally

            DebugLog.LogLine(this_op_string)

        End Try

    End Sub
    ''' <summary>
    ''' Merges two pools into a new one appended at the end. It does nothing if both indexes name
    ''' the same pool or if any Place value appears twice across the two pools. The old lists are
    ''' cleared but left in place, so other pool indexes keep their meaning and the emptied lists
    ''' are skipped later.
    ''' </summary>
    Private Sub merge_two_existing_pools(ByVal first_pool_index As Int32, ByVal second_pool_index As Int32)

        Dim this_op_string As String = String.Format(StringTable.GetString(-1707683743), first_pool_index, second_pool_index)

        Try

            If first_pool_index = second_pool_index Then

                this_op_string &= StringTable.GetString(-1707683450)

                Exit Sub

            End If

            ' 1. confirm that slabs in second_pool_index do not have match in first_pool_index.
            ' 2. confirm that slabs in first_pool_index do not have match in second_pool_index.
            ' 3. move all slabs from both pools into a new pool.

            Dim slabs_found As New HashSet(Of Int64)

            ' If slabs_found.Contains reports True for any slab's packed state in either pool, the
            ' merge is abandoned and both pools stay as they are.
            For x As Int32 = 0 To slabs_attributed_to_pools.Item(first_pool_index).Count - 1

                ' Whole packed Place values are compared, so two slabs clash only if every packed
                ' field is equal. This is stricter than the spot test in
                ' disk_position_matching_to_the_simple_layout: the same signed value and nibble
                ' with a different kind do not clash here.
                Dim packed_state = BatchCodec.SlabStates.Item(slabs_attributed_to_pools.Item(first_pool_index).Item(x)).Place

                If slabs_found.Contains(packed_state) Then

                    this_op_string &= StringTable.GetString(-1707683728)

                    Exit Sub

                End If

                slabs_found.Add(packed_state)

            Next

            ' The set carries over from the first pool, so a clash inside the second pool also
            ' stops the merge.
            For x As Int32 = 0 To slabs_attributed_to_pools.Item(second_pool_index).Count - 1

                Dim packed_state = BatchCodec.SlabStates.Item(slabs_attributed_to_pools.Item(second_pool_index).Item(x)).Place

                If slabs_found.Contains(packed_state) Then

                    this_op_string &= StringTable.GetString(-1707683728)

                    Exit Sub

                End If

                slabs_found.Add(packed_state)

            Next


            Dim merged_pool As New List(Of Int32)

            merged_pool.AddRange(slabs_attributed_to_pools.Item(first_pool_index))
            merged_pool.AddRange(slabs_attributed_to_pools.Item(second_pool_index))
            ' Cleared, not removed, so the indexes of later pools and of the two now-empty ones
            ' stay valid.
            slabs_attributed_to_pools.Item(first_pool_index).Clear()
            slabs_attributed_to_pools.Item(second_pool_index).Clear()
            slabs_attributed_to_pools.Add(merged_pool)

            this_op_string &= String.Format(StringTable.GetString(-1707683402), slabs_attributed_to_pools.Count - 1)

        Finally

            DebugLog.LogLine(this_op_string)

        End Try

    End Sub

    ''' <summary>
    ''' One vote as a sortable item, ordered heaviest first.
    ''' </summary>
    Private NotInheritable Class WeightedPair
        Implements IComparable(Of WeightedPair)

        Friend Weight As Int64
        Friend FirstNode As Int32
        Friend SecondNode As Int32

        Public Sub New(ByVal votes As Int64, ByVal slab_index_of_slab_receiving_votes As Int32, ByVal slab_index_of_slab_casting_the_vote As Int32)
            Weight = votes
            FirstNode = slab_index_of_slab_receiving_votes
            SecondNode = slab_index_of_slab_casting_the_vote
        End Sub

        Public Function CompareTo(ByVal other As WeightedPair) As Int32 Implements System.IComparable(Of WeightedPair).CompareTo
            ' Subtracting in this order sorts descending. Weight 3 against other.Weight 7 gives 4,
            ' so this item goes after the heavier one.
            Return CInt(other.Weight - Weight)
        End Function

    End Class

    ''' <summary>
    ''' Tier and Variant are the SlabLinks keys the link was read from, and sorting puts the highest
    ''' Score first.
    ''' </summary>
    Private NotInheritable Class ScoredLink
        Implements IComparable(Of ScoredLink)

        Friend Tier As Int64
        Friend Score As Int64 ' votes generated by the target slab for the source slab
        Friend [Variant] As Int32
        Friend TargetNode As Int32 ' slab with new metadata
        Friend SourceNode As Int32 ' source of slab

        Public Function CompareTo(ByVal other As ScoredLink) As Int32 Implements System.IComparable(Of ScoredLink).CompareTo

            If Me.Score > other.Score Then
                Return -1
            ElseIf Me.Score < other.Score Then
                Return 1
            Else
                Return 0
            End If

        End Function

        Public Overrides Function ToString() As String
            Return String.Format(StringTable.GetString(-1707682190), SourceNode, TargetNode, PackedFields.Describe(Tier), [Variant], Score)
        End Function

    End Class

End Module
