' Chooses the ped a crowd agent should attack. It does a full pass at most once a second, returns
' False only when throttled, and returns True on every other path. When a Target exists it first
' decides whether to drop it, for being stuck or after 30 seconds. A dropped target can be parked
' as a cached ped that is kept out of selection for about nine seconds. Candidates come from
' PedFilter and are filtered by distance from Leader (civilian mode) or Anchor, with fallbacks to
' close peds, the player character and a relationship scan of all peds. Non-targeted peds are
' preferred, the cached ped is removed, the list is sorted by distance and its first entry becomes
' Target; timestamps, cache fields, _nearbyPeds and _isDirty carry state between calls.
Imports GTA
Imports GTA.Math

Namespace App.Data
    Partial Public Class ScriptHost
        Partial Public Class CrowdState
            Partial Public Class CrowdAgent

                ''' <summary>
                ''' Meant to be called repeatedly, since the timestamp fields make it throttle
                ''' itself. Both selection branches clear and rebuild _nearbyPeds, so no earlier
                ''' list contents survive into a new selection.
                ''' </summary>
                Private Function ManagePedGroups() As Boolean
                    Dim now As DateTime
                    Dim elapsed As TimeSpan
                    Dim position As Vector3

                    ' Cache expiry: _nextCheck holds the time the target was cached. More than 9
                    ' seconds later (for example cached at t=0 and checked at t=9.5 s) the cache
                    ' is cleared and the ped may be chosen again.
                    Dim resetCache As Boolean
                    If _isCached Then
                        now = GameClock.Invoke(GameClock.Now)
                        elapsed = ElapsedCalculator.Invoke(now, _nextCheck, ElapsedCalculator.Subtract)
                        resetCache = SpanCalculator.Invoke(elapsed, SpanCalculator.TotalSeconds) > 9.0
                    Else
                        resetCache = False
                    End If
                    If resetCache Then
                        _isCached = False
                        _cachedData = Nothing
                    End If

                    ' Throttle: _lastCheckTime moves only when a pass goes ahead. Calls 0.4 s and
                    ' 0.8 s after a pass both return False, and one at 1.1 s runs and restamps the
                    ' clock.
                    now = GameClock.Invoke(GameClock.Now)
                    elapsed = ElapsedCalculator.Invoke(now, _lastCheckTime, ElapsedCalculator.Subtract)
                    If SpanCalculator.Invoke(elapsed, SpanCalculator.TotalMilliseconds) < 1000.0 Then
                        Return False
                    End If
                    _lastCheckTime = GameClock.Invoke(GameClock.Now)

                    ' When a target already exists, decide whether to drop it before searching for
                    ' a new one.
                    If PedQuery.Invoke(Target, PedQuery.Exists) Then
                        ' Stuck needs all four: EntityDistance.Health of Target below 300, Anchor
                        ' velocity magnitude under 3.0, more than 10 s since _lastUpdate, and
                        ' _isBlocked false.
                        Dim stuck As Boolean = False
                        If EntityDistance.Invoke(Target, EntityDistance.Health) < 300 Then
                            position = PositionUtil.Invoke(Anchor, PositionUtil.Velocity)
                            If VectorMagnitude.Invoke(position, VectorMagnitude.Length) < 3.0F Then
                                now = GameClock.Invoke(GameClock.Now)
                                elapsed = ElapsedCalculator.Invoke(now, _lastUpdate, ElapsedCalculator.Subtract)
                                If SpanCalculator.Invoke(elapsed, SpanCalculator.TotalMilliseconds) > 10000.0 AndAlso Not _isBlocked Then
                                    stuck = True
                                End If
                            End If
                        End If

                        ' A target that is not stuck is still dropped once 30 s pass. A stuck
                        ' agent is re-tasked after 10 s and any other after 30 s, both measured
                        ' from _lastUpdate.
                        Dim shouldUpdate As Boolean
                        If stuck Then
                            shouldUpdate = True
                        Else
                            now = GameClock.Invoke(GameClock.Now)
                            elapsed = ElapsedCalculator.Invoke(now, _lastUpdate, ElapsedCalculator.Subtract)
                            shouldUpdate = SpanCalculator.Invoke(elapsed, SpanCalculator.TotalMilliseconds) > 30000.0
                        End If

                        If shouldUpdate Then
                            ' Restamping _lastUpdate restarts both the 10 s and the 30 s windows.
                            _lastUpdate = GameClock.Invoke(GameClock.Now)
                            TaskIssuer.Invoke(Anchor, TaskIssuer.ClearTasks)
                            ' With IncludeAllies set the dropped target is never cached. Otherwise
                            ' it is cached only when EntityDistance.Health is under 1000, and
                            ' _nextCheck is stamped so the 9 s expiry at the top counts from now.
                            Dim keepTarget As Boolean
                            If IncludeAllies Then
                                keepTarget = False
                            Else
                                keepTarget = EntityDistance.Invoke(Target, EntityDistance.Health) < 1000
                            End If
                            If keepTarget Then
                                _cachedData = Target
                                _nextCheck = GameClock.Invoke(GameClock.Now)
                                _isCached = True
                            End If
                            ' Target is cleared in every drop case, cached or not, and _isLocked
                            ' is set.
                            Target = Nothing
                            _isLocked = True
                        End If

                        ' Only an agent with _isBlocked stops here and keeps its existing target.
                        ' Other agents fall through to selection, which may replace Target on
                        ' every pass.
                        If _isBlocked AndAlso PedQuery.Invoke(Target, PedQuery.Exists) Then
                            Return True
                        End If
                    End If

                    ' ProjectileSpawner.Spawn is invoked for the player character with fixed
                    ' arguments on each pass that reaches this point, before either branch.
                    ProjectileSpawner.Invoke(ModelFactory.Invoke(ModelHashes.Invoke(ModelHashes.Player), ModelFactory.Character), 100.0, True, True, 100, -1.0, True, ProjectileSpawner.Spawn)
                    Dim allPeds As List(Of Entity) = PedCollection.Invoke(PedCollection.AllPeds)
                    ListSorter.Invoke(allPeds, ArgumentFlags.Invoke(ArgumentFlags.Default), True, ListSorter.Sort)

                    ' Civilian mode centres selection on Leader. This branch always ends in Return
                    ' True, so the code after it runs only when IncludeCivilians was False here.
                    If IncludeCivilians Then
                        Dim addLeaderModel As Boolean
                        ' The leader's model hash is added to FriendlyModels only if absent,
                        ' keeping the list free of duplicates. The relationship scan below then
                        ' skips peds that share the leader's model.
                        If PedQuery.Invoke(Leader, PedQuery.Exists) Then
                            addLeaderModel = Not DirectCast(_owner, CrowdState).FriendlyModels.Contains(ControlOps.Invoke(Leader, ControlOps.ModelHash))
                        Else
                            addLeaderModel = False
                        End If
                        If addLeaderModel Then
                            DirectCast(_owner, CrowdState).FriendlyModels.Add(ControlOps.Invoke(Leader, ControlOps.ModelHash))
                        End If
                        ClearPeds(_nearbyPeds)

                        ' allies keeps the unfiltered PedFilter result, so _nearbyPeds can be
                        ' rebuilt if distance filtering empties it.
                        Dim allies As New List(Of Ped)
                        Dim closePeds As New List(Of Ped)
                        allies.AddRange(PedFilter.Invoke(Me, PedFilter.Candidates))
                        _nearbyPeds.AddRange(allies)

                        ' Iterating from the end keeps indices valid while RemovePedAt shifts
                        ' later entries down.
                        For index As Integer = CountPeds(_nearbyPeds) - 1 To 0 Step -1
                            Dim dropPed As Boolean
                            ' Peds that are not human, or are over 50 from the leader, are
                            ' removed. Of those, human ones nearer than 5 would be kept aside in
                            ' closePeds; a human dropped here is over 50 away, so none is, and the
                            ' human-only filter holds.
                            If Not ModelChecks.Invoke(_nearbyPeds(index), ModelChecks.IsHuman) Then
                                dropPed = True
                            Else
                                position = PositionUtil.Invoke(_nearbyPeds(index), PositionUtil.Position)
                                dropPed = DistanceMath.Invoke(position, PositionUtil.Invoke(Leader, PositionUtil.Position), DistanceMath.DistanceTo) > 50.0F
                            End If
                            If dropPed Then
                                position = PositionUtil.Invoke(_nearbyPeds(index), PositionUtil.Position)
                                If ModelChecks.Invoke(_nearbyPeds(index), ModelChecks.IsHuman) AndAlso DistanceMath.Invoke(position, PositionUtil.Invoke(Leader, PositionUtil.Position), DistanceMath.DistanceTo) < 5.0F Then
                                    closePeds.Add(_nearbyPeds(index))
                                End If
                                RemovePedAt(_nearbyPeds, index)
                            End If
                        Next

                        ' Fallback when nothing human lies within 50 of Leader: the full candidate
                        ' list is filtered again, measured from Anchor and without the human
                        ' check.
                        If _nearbyPeds.Count = 0 Then
                            _nearbyPeds.AddRange(allies)
                            For index As Integer = CountPeds(_nearbyPeds) - 1 To 0 Step -1
                                position = PositionUtil.Invoke(_nearbyPeds(index), PositionUtil.Position)
                                If DistanceMath.Invoke(position, PositionUtil.Invoke(Anchor, PositionUtil.Position), DistanceMath.DistanceTo) > 50.0F Then
                                    position = PositionUtil.Invoke(_nearbyPeds(index), PositionUtil.Position)
                                    Dim keepClose As Boolean
                                    ' A close ped is added only when closePeds holds no ped with
                                    ' the same model hash, so this loop adds at most one ped per
                                    ' model.
                                    If DistanceMath.Invoke(position, PositionUtil.Invoke(Anchor, PositionUtil.Position), DistanceMath.DistanceTo) < 5.0F Then
                                        keepClose = Not ListMatcher.Invoke(closePeds, ControlOps.Invoke(_nearbyPeds(index), ControlOps.ModelHash), ListMatcher.ContainsModel)
                                    Else
                                        keepClose = False
                                    End If
                                    If keepClose Then
                                        closePeds.Add(_nearbyPeds(index))
                                    End If
                                    RemovePedAt(_nearbyPeds, index)
                                End If
                            Next
                        End If

                        ' closePeds is used only as a last resort, when both distance passes left
                        ' nothing.
                        If CountPeds(_nearbyPeds) = 0 AndAlso CountPeds(closePeds) > 0 Then
                            _nearbyPeds.AddRange(closePeds)
                        End If

                        ' The relationship scan runs only while the list is empty and _isDirty is
                        ' false. _isDirty is cleared right after in every case, so a set flag
                        ' suppresses the scan for a single pass.
                        Dim refill As Boolean
                        If CountPeds(_nearbyPeds) = 0 Then
                            refill = Not _isDirty
                        Else
                            refill = False
                        End If
                        If refill Then
                            ClearPeds(allies)
                            ' Only peds that exist, are alive and human, and whose model is not in
                            ' FriendlyModels are gathered. Peds related to Leader are preferred,
                            ' and those related to Anchor are used only when none are.
                            For Each candidate As Entity In PedCollection.Invoke(PedCollection.AllPeds)
                                If PedQuery.Invoke(candidate, PedQuery.Exists) AndAlso PedQuery.Invoke(candidate, PedQuery.IsAlive) AndAlso ModelChecks.Invoke(candidate, ModelChecks.IsHuman) AndAlso Not DirectCast(_owner, CrowdState).FriendlyModels.Contains(ControlOps.Invoke(candidate, ControlOps.ModelHash)) Then
                                    allies.Add(candidate)
                                End If
                            Next
                            For Each ally As Ped In allies
                                If EntityMatcher.Invoke(Leader, ally, EntityMatcher.IsRelated) Then
                                    _nearbyPeds.Add(ally)
                                End If
                            Next
                            If CountPeds(_nearbyPeds) = 0 Then
                                For Each ally As Ped In allies
                                    If EntityMatcher.Invoke(Anchor, ally, EntityMatcher.IsRelated) Then
                                        _nearbyPeds.Add(ally)
                                    End If
                                Next
                            End If
                        End If
                        _isDirty = False

                        ' Peds for which PedTargeting.IsTarget holds are used only when every
                        ' candidate is one. For example, with three candidates of which one is
                        ' targeted, only the other two remain.
                        If CountPeds(_nearbyPeds) > 0 Then
                            Dim targeted As New List(Of Ped)
                            Dim others As New List(Of Ped)
                            For Each member As Ped In _nearbyPeds
                                If PedTargeting.Invoke(Me, member, PedTargeting.IsTarget) Then
                                    targeted.Add(member)
                                Else
                                    others.Add(member)
                                End If
                            Next
                            ClearPeds(_nearbyPeds)
                            If CountPeds(others) = 0 Then
                                _nearbyPeds.AddRange(targeted)
                            Else
                                _nearbyPeds.AddRange(others)
                            End If

                            ' The model-hash match is only a precheck; removal is by identity with
                            ' _cachedData. Once the cache has expired (_isCached false), that ped
                            ' can be chosen again.
                            Dim removeCached As Boolean
                            If _isCached AndAlso PedQuery.Invoke(_cachedData, PedQuery.Exists) Then
                                removeCached = ListMatcher.Invoke(_nearbyPeds, ControlOps.Invoke(_cachedData, ControlOps.ModelHash), ListMatcher.ContainsModel)
                            Else
                                removeCached = False
                            End If
                            If removeCached Then
                                For index As Integer = CountPeds(_nearbyPeds) - 1 To 0 Step -1
                                    If EntityMatcher.Invoke(_nearbyPeds(index), _cachedData, EntityMatcher.IsSame) Then
                                        RemovePedAt(_nearbyPeds, index)
                                    End If
                                Next
                            End If

                            ' The list is sorted by distance from Leader and the first entry
                            ' becomes Target. The attack task, with argument 20000, is issued only
                            ' when EngageOption resolves to an entity and Target exists and is
                            ' alive.
                            If CountPeds(_nearbyPeds) > 0 Then
                                PedRemover.Invoke(_nearbyPeds, PositionUtil.Invoke(Leader, PositionUtil.Position), True, PedRemover.SortByDistance)
                                Target = _nearbyPeds(0)
                                Dim targetAlive As Boolean
                                If BoolConverter.Invoke(EntityLookup.Invoke(MemberAccessor.Invoke(Me, MemberAccessor.EngageOption), EntityLookup.HasEntity), BoolConverter.ToBoolean) AndAlso PedQuery.Invoke(Target, PedQuery.Exists) Then
                                    targetAlive = PedQuery.Invoke(Target, PedQuery.IsAlive)
                                Else
                                    targetAlive = False
                                End If
                                If BoolConverter.Invoke(targetAlive, BoolConverter.ToBoolean) Then
                                    PedTasker.Invoke(BlipLookup.Invoke(Anchor, BlipLookup.Handle), Target, 20000, PedTasker.Attack)
                                End If
                            End If
                        End If
                        Return True
                    End If

                    ' Non-civilian mode: the PedFilter candidates plus the player character,
                    ' filtered by distance from Anchor.
                    ClearPeds(_nearbyPeds)
                    Dim candidates As New List(Of Ped)
                    Dim returning As New List(Of Ped)
                    candidates.AddRange(PedFilter.Invoke(Me, PedFilter.Candidates))
                    _nearbyPeds.AddRange(candidates)
                    _nearbyPeds.Add(ModelFactory.Invoke(ModelHashes.Invoke(ModelHashes.Player), ModelFactory.Character))

                    ' Radii are set per ped: far is 50 × DistanceWeight and near is 5 ×
                    ' HeadingWeight. Weak peds (existing with Health under 300, or dead) use the
                    ' bare 50 and 5. A ped that does not exist is not weak and keeps the weighted
                    ' radii.
                    For index As Integer = _nearbyPeds.Count - 1 To 0 Step -1
                        Dim farScale As Double = DistanceWeight
                        Dim nearScale As Double = HeadingWeight
                        Dim isWeak As Boolean
                        If PedQuery.Invoke(_nearbyPeds(index), PedQuery.Exists) Then
                            If ControlOps.Invoke(_nearbyPeds(index), ControlOps.Health) < 300 Then
                                isWeak = True
                            Else
                                isWeak = Not PedQuery.Invoke(_nearbyPeds(index), PedQuery.IsAlive)
                            End If
                        Else
                            isWeak = False
                        End If
                        If isWeak Then
                            farScale = 1.0
                            nearScale = 1.0
                        End If
                        position = PositionUtil.Invoke(_nearbyPeds(index), PositionUtil.Position)
                        ' Worked case: DistanceWeight 1 and HeadingWeight 20 give radii 50 and
                        ' 100, so a ped at 70 is removed but kept in returning. With both weights
                        ' at 1 nothing reaches returning, since a ped over 50 away is never under
                        ' 5.
                        If DistanceMath.Invoke(position, PositionUtil.Invoke(Anchor, PositionUtil.Position), DistanceMath.DistanceTo) > 50.0 * farScale Then
                            position = PositionUtil.Invoke(_nearbyPeds(index), PositionUtil.Position)
                            If DistanceMath.Invoke(position, PositionUtil.Invoke(Anchor, PositionUtil.Position), DistanceMath.DistanceTo) < 5.0 * nearScale Then
                                returning.Add(_nearbyPeds(index))
                            End If
                            _nearbyPeds.RemoveAt(index)
                        End If
                    Next

                    ' returning is restored only when the distance filter emptied the list.
                    Dim restore As Boolean
                    If CountPeds(_nearbyPeds) = 0 Then
                        restore = CountPeds(returning) > 0
                    Else
                        restore = False
                    End If
                    If restore Then
                        _nearbyPeds.AddRange(returning)
                    End If

                    ' The player character was added above but may have been filtered out by
                    ' distance. It is put back only with IncludeAllies set, nothing else left, no
                    ' returning peds, and a human model.
                    Dim addPlayer As Boolean
                    If IncludeAllies AndAlso CountPeds(_nearbyPeds) = 0 AndAlso CountPeds(returning) = 0 Then
                        addPlayer = ModelChecks.Invoke(ModelFactory.Invoke(ModelHashes.Invoke(ModelHashes.Player), ModelFactory.Character), ModelChecks.IsHuman)
                    Else
                        addPlayer = False
                    End If
                    If addPlayer Then
                        _nearbyPeds.Add(ModelFactory.Invoke(ModelHashes.Invoke(ModelHashes.Player), ModelFactory.Character))
                    End If

                    ' Last fallback: every existing, alive, human ped whose model is not in
                    ' HostileModels and that is related to Anchor.
                    If CountPeds(_nearbyPeds) = 0 Then
                        ClearPeds(candidates)
                        For Each candidate As Entity In PedCollection.Invoke(PedCollection.AllPeds)
                            If PedQuery.Invoke(candidate, PedQuery.Exists) AndAlso PedQuery.Invoke(candidate, PedQuery.IsAlive) AndAlso ModelChecks.Invoke(candidate, ModelChecks.IsHuman) AndAlso Not DirectCast(_owner, CrowdState).HostileModels.Contains(ControlOps.Invoke(candidate, ControlOps.ModelHash)) Then
                                candidates.Add(candidate)
                            End If
                        Next
                        For Each candidate As Ped In candidates
                            If EntityMatcher.Invoke(Anchor, candidate, EntityMatcher.IsRelated) Then
                                _nearbyPeds.Add(candidate)
                            End If
                        Next
                    End If

                    ' With no candidate left, Target is not reassigned and the call still returns
                    ' True.
                    If Not (CountPeds(_nearbyPeds) > 0) Then
                        Return True
                    End If

                    ' Same preference as the civilian branch: targeted peds are used only when
                    ' there are no others.
                    Dim targetedPeds As New List(Of Ped)
                    Dim otherPeds As New List(Of Ped)
                    For Each member As Ped In _nearbyPeds
                        If PedTargeting.Invoke(Me, member, PedTargeting.IsTarget) Then
                            targetedPeds.Add(member)
                        Else
                            otherPeds.Add(member)
                        End If
                    Next
                    _nearbyPeds.Clear()
                    If otherPeds.Count = 0 Then
                        _nearbyPeds.AddRange(targetedPeds)
                    Else
                        _nearbyPeds.AddRange(otherPeds)
                    End If

                    ' Owner options decide whether the player character is removed: FirstOption
                    ' when IncludeAllies is set, SecondOption otherwise. Each index has its own
                    ' Try, so an exception is logged and reported and the loop moves on to the
                    ' next index.
                    If IncludeAllies Then
                        If BoolConverter.Invoke(MemberAccessor.Invoke(_owner, MemberAccessor.FirstOption), BoolConverter.ToBoolean) Then
                            For index As Integer = CountPeds(_nearbyPeds) - 1 To 0 Step -1
                                Try
                                    If EntityMatcher.Invoke(_nearbyPeds(index), ModelFactory.Invoke(ModelHashes.Invoke(ModelHashes.Player), ModelFactory.Character), EntityMatcher.IsSame) Then
                                        _nearbyPeds.RemoveAt(index)
                                    End If
                                Catch ex As Exception
                                    ExceptionLogger.Invoke(ex, ExceptionLogger.Log)
                                    ErrorReporter.Invoke(ErrorReporter.Report)
                                End Try
                            Next
                        End If
                    ElseIf Not IncludeCivilians Then
                        If BoolConverter.Invoke(MemberAccessor.Invoke(_owner, MemberAccessor.SecondOption), BoolConverter.ToBoolean) Then
                            For index As Integer = CountPeds(_nearbyPeds) - 1 To 0 Step -1
                                Try
                                    If EntityMatcher.Invoke(_nearbyPeds(index), ModelFactory.Invoke(ModelHashes.Invoke(ModelHashes.Player), ModelFactory.Character), EntityMatcher.IsSame) Then
                                        RemovePedAt(_nearbyPeds, index)
                                    End If
                                Catch ex As Exception
                                    ExceptionLogger.Invoke(ex, ExceptionLogger.Log)
                                    ErrorReporter.Invoke(ErrorReporter.Report)
                                End Try
                            Next
                        End If
                    End If

                    ' The cached ped is excluded the same way as in the civilian branch: a
                    ' model-hash precheck, then removal by identity.
                    Dim dropCached As Boolean
                    If _isCached AndAlso PedQuery.Invoke(_cachedData, PedQuery.Exists) Then
                        dropCached = ListMatcher.Invoke(_nearbyPeds, ControlOps.Invoke(_cachedData, ControlOps.ModelHash), ListMatcher.ContainsModel)
                    Else
                        dropCached = False
                    End If
                    If dropCached Then
                        For index As Integer = _nearbyPeds.Count - 1 To 0 Step -1
                            If EntityMatcher.Invoke(_nearbyPeds(index), _cachedData, EntityMatcher.IsSame) Then
                                RemovePedAt(_nearbyPeds, index)
                            End If
                        Next
                    End If

                    ' Here distance is measured from Anchor rather than Leader. The first entry
                    ' after sorting becomes Target, and the same EngageOption and alive checks
                    ' gate the 20000 attack task.
                    If _nearbyPeds.Count > 0 Then
                        PedRemover.Invoke(_nearbyPeds, PositionUtil.Invoke(Anchor, PositionUtil.Position), True, PedRemover.SortByDistance)
                        Target = _nearbyPeds(0)
                        Dim engage As Boolean
                        If BoolConverter.Invoke(EntityLookup.Invoke(MemberAccessor.Invoke(Me, MemberAccessor.EngageOption), EntityLookup.HasEntity), BoolConverter.ToBoolean) AndAlso PedQuery.Invoke(Target, PedQuery.Exists) Then
                            engage = PedQuery.Invoke(Target, PedQuery.IsAlive)
                        Else
                            engage = False
                        End If
                        If BoolConverter.Invoke(engage, BoolConverter.ToBoolean) Then
                            PedTasker.Invoke(BlipLookup.Invoke(Anchor, BlipLookup.Handle), Target, 20000, PedTasker.Attack)
                        End If
                    End If
                    ' Every path past the throttle returns True, including the ones that select
                    ' nothing.
                    Return True
                End Function

            End Class
        End Class
    End Class
End Namespace
