' Registers peds with the outfit state and answers lookups about them. TrackPed and AddTarget each
' wrap a ped in a new PartSequencer appended to PedRecords, and can also record the ped in
' _matchedPeds. AddTarget also keeps a handle set, _indices, so it refuses a ped it has already
' added. The lookup functions scan either _pedEntries, matching on PrimaryPed or SecondaryPed, or
' PedRecords, matching on SourcePed or TargetPed, and return the first hit in list order.
' Functions taking an Entity cast it to Ped only after PedQuery.gzb returns True, and return False
' otherwise.
Imports GTA
Imports GTA.Native

Namespace Scripts

    Partial Public Class Document
        Partial Public Class DismembermentTracker
            Partial Public Class OutfitState

                ''' <summary>
                ''' Returns False and registers nothing when PedTargeting.hrn returns True.
                ''' Otherwise it clears the ped's props, calls acx.jiy with the ped's handle, and
                ''' adds a record. It has no duplicate check against _indices, so calling it twice
                ''' for one ped adds two records.
                ''' </summary>
                Public Function TrackPed(ByVal character As Ped, ByVal addToMatched As Boolean) As Boolean
                    If PedTargeting.hrn(Me, character, PedTargeting.hrk) Then
                        Return False
                    End If

                    NativeCaller.gru(Hash.CLEAR_ALL_PED_PROPS, New InputArgument() {EntityRef.gvz(character, EntityRef.gvy)}, NativeCaller.grt)
                    acx.jiy(Me, ControlOps.gqs(character, ControlOps.gqa), 31086, 56604, acx.jis)

                    Dim record As New PartSequencer(character, Me)
                    PedRecords.Add(record)
                    If addToMatched Then
                        _matchedPeds.Add(character)
                    End If
                    Return True
                End Function

                ''' <summary>
                ''' Returns Nothing and adds nothing when the state is inactive, when acu.jil fails,
                ''' or when the ped's handle is already in _indices. The handle is stored before the
                ''' record is built, so any later call for the same ped is refused.
                ''' </summary>
                Public Function AddTarget(ByVal character As Ped, ByVal addToMatched As Boolean) As PartSequencer
                    If Not IsActive Then Return Nothing
                    If Not acu.jil(Me, acu.jii) Then Return Nothing
                    If _indices.Contains(ControlOps.gqs(character, ControlOps.gqa)) Then Return Nothing

                    _indices.Add(ControlOps.gqs(character, ControlOps.gqa))
                    Dim record As New PartSequencer(character, Me)
                    PedRecords.Add(record)
                    If addToMatched Then
                        _matchedPeds.Add(character)
                        ' Both the given ped and the new record's TargetPed go into _matchedPeds,
                        ' while TrackPed adds only the given ped.
                        _matchedPeds.Add(DirectCast(record.TargetPed, Ped))
                    End If
                    Return record
                End Function


                Public Function ContainsPed(ByVal candidate As Entity) As Boolean
                    If PedQuery.gzb(candidate, PedQuery.gyt) = False Then
                        Return False
                    End If

                    Return FindEntry(DirectCast(candidate, Ped)) IsNot Nothing
                End Function

                ''' <summary>
                ''' Only SecondaryPed links count here, so a ped that appears only as some entry's
                ''' PrimaryPed gives False.
                ''' </summary>
                Public Function MatchesPed(ByVal character As Ped) As Boolean
                    Dim entry As PartAttacher = FindMatchingEntry(character)
                    If entry IsNot Nothing Then
                        Return EntityMatcher.hht(DirectCast(entry.SecondaryPed, Entity), character, EntityMatcher.hhp)
                    End If

                    Return False
                End Function


                ''' <summary>
                ''' Each entry's PrimaryPed is tested before its SecondaryPed, and the first entry
                ''' in list order where either matches is returned. The result is Nothing when no
                ''' entry matches.
                ''' </summary>
                Private Function FindEntry(ByVal character As Ped) As PartAttacher
                    For Each entry As PartAttacher In _pedEntries
                        If EntityMatcher.hht(DirectCast(entry.PrimaryPed, Entity), character, EntityMatcher.hhp) Then Return entry
                        If EntityMatcher.hht(DirectCast(entry.SecondaryPed, Entity), character, EntityMatcher.hhp) Then Return entry
                    Next

                    Return Nothing
                End Function

                Private Function FindMatchingEntry(ByVal character As Ped) As PartAttacher
                    For Each entry As PartAttacher In _pedEntries
                        If EntityMatcher.hht(DirectCast(entry.SecondaryPed, Entity), character, EntityMatcher.hhp) Then Return entry
                    Next

                    Return Nothing
                End Function

                Public Function HasTarget(ByVal candidate As Entity) As Boolean
                    If PedQuery.gzb(candidate, PedQuery.gyt) = False Then
                        Return False
                    End If
                    ' Any non-Nothing result from acy.jja for this state and ped counts as a hit.
                    Return acy.jja(Me, DirectCast(candidate, Ped), acy.jiz) IsNot Nothing
                End Function

                Public Function IsTargetingEntity(ByVal candidate As Entity) As Boolean
                    If PedQuery.gzb(candidate, PedQuery.gyt) Then
                        Dim record As PartSequencer = acy.jja(Me, DirectCast(candidate, Ped), acy.jiz)
                        ' A record is found, but the answer is True only when the candidate is
                        ' that record's PropEntity or its TargetPed.
                        If record IsNot Nothing Then Return EntityMatcher.hht(DirectCast(record.PropEntity, Entity), candidate, EntityMatcher.hhp) OrElse EntityMatcher.hht(DirectCast(record.TargetPed, Entity), candidate, EntityMatcher.hhp)
                    End If

                    Return False
                End Function


                ''' <summary>
                ''' Runs the same scan as FindEntry but over PedRecords, testing SourcePed before
                ''' TargetPed for each record.
                ''' </summary>
                Private Function FindTarget(ByVal character As Ped) As PartSequencer
                    For Each record As PartSequencer In PedRecords
                        If EntityMatcher.hht(DirectCast(record.SourcePed, Entity), character, EntityMatcher.hhp) Then Return record
                        If EntityMatcher.hht(DirectCast(record.TargetPed, Entity), character, EntityMatcher.hhp) Then Return record
                    Next

                    Return Nothing
                End Function

                Partial Friend Class PartAttacher
                    Public BodyPart As TBodyPart
                    Public IsFlagged As Boolean

                    ''' <summary>
                    ''' Calls PlayerSetter.had on PrimaryPed only when gzb passes and PrimaryPed is
                    ''' not the ped built from ModelFactory.glj. Any exception is swallowed, so a
                    ''' failed update leaves things as they were and does not reach the caller.
                    ''' </summary>
                    Public Sub Update()
                        Try
                            If PedQuery.gzb(DirectCast(PrimaryPed, Entity), PedQuery.gyu) AndAlso Not EntityMatcher.hht(DirectCast(PrimaryPed, Entity), ModelFactory.glj(ModelHashes.glh(ModelHashes.glg), ModelFactory.gli), EntityMatcher.hhp) Then
                                PlayerSetter.had(PrimaryPed, PlayerSetter.gzy)
                            End If
                        Catch ex As Exception
                        End Try
                    End Sub

                    ''' <summary>
                    ''' Returns True when act.jih completes, and pauses the owner when the handle
                    ''' equals that of the ped from ModelFactory.glj. If any step throws, including
                    ''' the DirectCast when Owner is not an OutfitState, the result is False. Work
                    ''' done by act.jih before that point is not undone.
                    ''' </summary>
                    Private Function TrySetTracked(ByVal pedHandle As Integer, ByVal valueA As Integer, ByVal valueB As Integer) As Boolean
                        Try
                            act.jih(pedHandle, valueA, valueB, act.jif)
                            If pedHandle = ControlOps.gqs(ModelFactory.glj(ModelHashes.glh(ModelHashes.glg), ModelFactory.gli), ControlOps.gqa) Then
                                DirectCast(Owner, OutfitState)._isPaused = True
                            End If
                            Return True
                        Catch ex As Exception
                            Return False
                        End Try
                    End Function
                End Class
            End Class
        End Class
    End Class
End Namespace
