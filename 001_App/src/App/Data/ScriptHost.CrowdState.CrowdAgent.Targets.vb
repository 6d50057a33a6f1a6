' Decides which entities a crowd agent may treat as a target and keeps its Target and
' PreviousTarget consistent on each update. IsCandidate rejects an entity, or a vehicle because of
' any of its occupants, when it matches the Leader, the Blacklist, or the owner's model lists
' selected by IncludeCivilians and IncludeAllies. It also rejects the character built from
' ModelHashes.Player, depending on flags read from the owner. UpdateTarget runs a fixed chain of
' passes over the two target fields: swapping a ped for its vehicle, range pruning, falling back
' to Leader, dropping non-humans, searching for a target, restoring the ped and a final filter on
' the player character. The two private finders scan every ped and return a list holding at most
' one ped.
Imports GTA
Imports GTA.Math

Namespace App.Data
    Partial Public Class ScriptHost
        Partial Public Class CrowdState
#Region "AI"
            Partial Public Class CrowdAgent

                ''' <summary>
                ''' Returns False at the first exclusion rule that matches. It also returns False
                ''' when any helper throws, so a failing lookup makes the entity a non-candidate
                ''' instead of raising an error.
                ''' </summary>
                Public Function IsCandidate(o As Entity) As Boolean
                    Try
                        ' With allies included and the owner's PlayerFlag set, the character that
                        ' ModelFactory.Create returns for ModelHashes.Player is excluded.
                        If BoolConverter.Convert(IncludeAllies AndAlso
                                                 BoolConverter.Convert(MemberAccessor.GetValue(_owner, MemberAccessor.PlayerFlag), BoolConverter.ToBoolean) AndAlso
                                                 EntityMatcher.Matches(o, ModelFactory.Create(ModelHashes.Resolve(ModelHashes.Player), ModelFactory.Character), EntityMatcher.SameEntity),
                                                 BoolConverter.ToBoolean) Then
                            Return False
                        End If

                        ' Same exclusion for the case where neither civilians nor allies are
                        ' included, but keyed on SoloPlayerFlag instead of PlayerFlag.
                        If BoolConverter.Convert(Not IncludeCivilians AndAlso
                                                 Not IncludeAllies AndAlso
                                                 BoolConverter.Convert(MemberAccessor.GetValue(_owner, MemberAccessor.SoloPlayerFlag), BoolConverter.ToBoolean) AndAlso
                                                 EntityMatcher.Matches(o, ModelFactory.Create(ModelHashes.Resolve(ModelHashes.Player), ModelFactory.Character), EntityMatcher.SameEntity),
                                                 BoolConverter.ToBoolean) Then
                            Return False
                        End If

                        ' A vehicle is rejected if any one occupant fails the rules, so a single
                        ' Leader or blacklisted model inside disqualifies the whole vehicle.
                        If PedQuery.Check(o, PedQuery.IsVehicle) Then
                            For Each occupant As Ped In VehicleOccupants.GetAll(DirectCast(o, Vehicle), VehicleOccupants.Occupants)
                                ' Civilians mode excludes FriendlyModels and allies mode excludes
                                ' HostileModels. With both flags set, both lists exclude.
                                If EntityMatcher.Matches(occupant, DirectCast(Leader, Entity), EntityMatcher.SameEntity) OrElse
                                   ListOps.Contains(Blacklist, ControlOps.Read(occupant, ControlOps.Model), ListOps.Lookup) OrElse
                                   (IncludeCivilians AndAlso DirectCast(_owner, CrowdState).FriendlyModels.Contains(ControlOps.Read(occupant, ControlOps.Model))) OrElse
                                   (IncludeAllies AndAlso DirectCast(_owner, CrowdState).HostileModels.Contains(ControlOps.Read(occupant, ControlOps.Model))) Then
                                    Return False
                                End If
                            Next
                        End If

                        ' The entity itself faces the same four rules as the occupants, so a
                        ' vehicle's own model is also checked against the lists.
                        If EntityMatcher.Matches(o, DirectCast(Leader, Entity), EntityMatcher.SameEntity) OrElse
                           ListOps.Contains(Blacklist, ControlOps.Read(o, ControlOps.Model), ListOps.Lookup) OrElse
                           (IncludeCivilians AndAlso DirectCast(_owner, CrowdState).FriendlyModels.Contains(ControlOps.Read(o, ControlOps.Model))) OrElse
                           (IncludeAllies AndAlso DirectCast(_owner, CrowdState).HostileModels.Contains(ControlOps.Read(o, ControlOps.Model))) Then
                            Return False
                        End If
                    Catch ex As Exception
                        Return False
                    End Try
                    Return True
                End Function

                ''' <summary>
                ''' The steps below must stay in this order because each one reads the Target and
                ''' PreviousTarget left by the step before it.
                ''' </summary>
                Public Sub UpdateTarget(o As Boolean)
                    Dim position As Vector3

                    _isBlocked = o
                    If _isBlocked Then
                        ' Records when blocking was last requested. An unblocked call leaves the
                        ' old time in place.
                        _lastSpawnTime = GameClock.Read(GameClock.Now)
                    End If

                    If IncludeCivilians Then
                        ' In civilians mode Leader is rebuilt on every call, so the later fallback
                        ' to Leader lands on this character.
                        Leader = ModelFactory.Create(ModelHashes.Resolve(ModelHashes.Player), ModelFactory.Character)
                    End If

                    ' Nothing below runs until AgentChecks reports the agent ready. The blocked
                    ' flag and timestamp above are still updated.
                    If Not AgentChecks.Check(Me, AgentChecks.IsReady) Then
                        Return
                    End If

                    ' A living ped in a vehicle is replaced by that vehicle. The ped is kept in
                    ' PreviousTarget so it can be restored if it is no longer in that vehicle.
                    If PedQuery.Check(DirectCast(Target, Entity), PedQuery.IsAlive) AndAlso
                       PedQuery.Check(PedVehicle.GetVehicle(DirectCast(Target, Ped), PedVehicle.Current), PedQuery.Exists) Then
                        PreviousTarget = Target
                        Target = PedVehicle.GetVehicle(DirectCast(Target, Ped), PedVehicle.Current)
                    End If

                    ' Example: with RadiusScale 2 a target 250 units from the player keeps scale 2
                    ' and a 400 limit, but at 350 units the scale drops to 1.0 and the limit
                    ' becomes 200, so it counts as out of range. A dead target always gets 1.0.
                    Dim targetScale As Double = RadiusScale
                    ' anchorScale scales the Anchor distance limit the way targetScale scales the
                    ' Target limit, and both are reset to 1.0 together.
                    Dim anchorScale As Double = AngleWeight
                    If PedQuery.Check(DirectCast(Target, Entity), PedQuery.Exists) AndAlso
                       (EntityDistance.Measure(Target, EntityDistance.FromPlayer) > 300 OrElse
                        Not PedQuery.Check(DirectCast(Target, Entity), PedQuery.IsAlive)) Then
                        targetScale = 1.0
                        anchorScale = 1.0
                    End If

                    Dim outOfRange As Boolean = False
                    ' While blocked, the range check is skipped entirely, so a distant target is
                    ' kept.
                    If Not _isBlocked AndAlso PedQuery.Check(DirectCast(Target, Entity), PedQuery.Exists) Then
                        position = PositionUtil.GetPosition(Target, PositionUtil.Position)
                        ' The Target is measured first. Only when it lies within 200 × targetScale
                        ' is the Anchor measured against its own limit; either distance being too
                        ' far marks the target out of range.
                        If DistanceMath.Distance(position, ArgumentFlags.Read(ArgumentFlags.PlayerPosition), DistanceMath.Between) > 200.0 * targetScale Then
                            outOfRange = True
                        Else
                            position = PositionUtil.GetPosition(Anchor, PositionUtil.Position)
                            outOfRange = DistanceMath.Distance(position, ArgumentFlags.Read(ArgumentFlags.PlayerPosition), DistanceMath.Between) > 200.0 * anchorScale
                        End If
                    End If

                    ' In allies mode an out-of-range target is kept when it, or the ped it
                    ' replaced, is the ModelHashes.Player character. Otherwise both fields are
                    ' cleared.
                    If outOfRange AndAlso
                       (Not IncludeAllies OrElse
                        (Not EntityMatcher.Matches(DirectCast(Target, Entity), ModelFactory.Create(ModelHashes.Resolve(ModelHashes.Player), ModelFactory.Character), EntityMatcher.SameEntity) AndAlso
                         Not EntityMatcher.Matches(DirectCast(PreviousTarget, Entity), ModelFactory.Create(ModelHashes.Resolve(ModelHashes.Player), ModelFactory.Character), EntityMatcher.SameEntity))) Then
                        Target = Nothing
                        PreviousTarget = Nothing
                    End If

                    ' Any missing target falls back to Leader, which may itself not exist.
                    If Not PedQuery.Check(DirectCast(Target, Entity), PedQuery.Exists) Then
                        Target = Leader
                        PreviousTarget = Nothing
                    End If

                    ' Unless the agent is blocked, a non-human target is dropped and
                    ' _lastCheckTime is stamped. The vehicle swap is repeated after this step, so
                    ' a remaining living ped in a vehicle is again replaced by its vehicle.
                    If PedQuery.Check(DirectCast(Target, Entity), PedQuery.Exists) AndAlso
                       Not ModelChecks.Check(Target, ModelChecks.IsHuman) AndAlso
                       Not _isBlocked Then
                        Target = Nothing
                        PreviousTarget = Nothing
                        _lastCheckTime = GameClock.Read(GameClock.Now)
                    End If

                    If PedQuery.Check(DirectCast(Target, Entity), PedQuery.IsAlive) AndAlso
                       PedQuery.Check(PedVehicle.GetVehicle(DirectCast(Target, Ped), PedVehicle.Current), PedQuery.Exists) Then
                        PreviousTarget = Target
                        Target = PedVehicle.GetVehicle(DirectCast(Target, Ped), PedVehicle.Current)
                    End If

                    ' Only when neither flag is set does the agent search for a new target itself,
                    ' and only when it has none.
                    If Not IncludeCivilians AndAlso Not IncludeAllies Then
                        If Not PedQuery.Check(DirectCast(Target, Entity), PedQuery.Exists) Then
                            PreviousTarget = Nothing
                            ' The first search passes True, False and the fallback search passes
                            ' False, True, both within 200 units of the player position. The
                            ' fallback runs only when the first search found nothing.
                            Target = TargetFinder.Find(Me, ArgumentFlags.Read(ArgumentFlags.PlayerPosition), 200.0, True, False, TargetFinder.Nearest)
                            If Not PedQuery.Check(DirectCast(Target, Entity), PedQuery.Exists) Then
                                Target = TargetFinder.Find(Me, ArgumentFlags.Read(ArgumentFlags.PlayerPosition), 200.0, False, True, TargetFinder.Nearest)
                            End If
                        End If

                        ' A player-character target is dropped when it is farther from the Anchor
                        ' than the owner's _handle value, which serves here as a distance limit.
                        If EntityMatcher.Matches(DirectCast(Target, Entity), ModelFactory.Create(ModelHashes.Resolve(ModelHashes.Player), ModelFactory.Character), EntityMatcher.SameEntity) Then
                            position = PositionUtil.GetPosition(Anchor, PositionUtil.Position)
                            If DistanceMath.Distance(position, PositionUtil.GetPosition(Target, PositionUtil.Position), DistanceMath.Between) > DirectCast(_owner, CrowdState)._handle Then
                                Target = Nothing
                                PreviousTarget = Nothing
                            End If
                        End If
                    End If

                    ' When PreviousTarget's current vehicle is not Target, the ped is restored as
                    ' the target. For example, this happens when the ped has left the vehicle it
                    ' was swapped for.
                    If PedQuery.Check(DirectCast(Target, Entity), PedQuery.Exists) AndAlso
                       PedQuery.Check(DirectCast(PreviousTarget, Entity), PedQuery.Exists) Then
                        If Not EntityMatcher.Matches(PedVehicle.GetVehicle(DirectCast(PreviousTarget, Ped), PedVehicle.Current), DirectCast(Target, Entity), EntityMatcher.SameEntity) Then
                            Target = PreviousTarget
                            PreviousTarget = Nothing
                        End If
                    End If

                    ' Mirrors the first two IsCandidate rules: PlayerFlag applies in allies mode
                    ' and SoloPlayerFlag applies when neither flag is set. Civilians-only mode
                    ' keeps the target.
                    If IncludeAllies Then
                        If BoolConverter.Convert(BoolConverter.Convert(MemberAccessor.GetValue(_owner, MemberAccessor.PlayerFlag), BoolConverter.ToBoolean) AndAlso
                                                 EntityMatcher.Matches(DirectCast(Target, Entity), ModelFactory.Create(ModelHashes.Resolve(ModelHashes.Player), ModelFactory.Character), EntityMatcher.SameEntity),
                                                 BoolConverter.ToBoolean) Then
                            Target = Nothing
                        End If
                    ElseIf Not IncludeCivilians Then
                        If BoolConverter.Convert(BoolConverter.Convert(MemberAccessor.GetValue(_owner, MemberAccessor.SoloPlayerFlag), BoolConverter.ToBoolean) AndAlso
                                                 EntityMatcher.Matches(DirectCast(Target, Entity), ModelFactory.Create(ModelHashes.Resolve(ModelHashes.Player), ModelFactory.Character), EntityMatcher.SameEntity),
                                                 BoolConverter.ToBoolean) Then
                            Target = Nothing
                        End If
                    End If
                End Sub

                ''' <summary>
                ''' Stops at the first living human whose model is in FriendlyModels (civilians
                ''' mode) or HostileModels (allies mode), so the result holds zero or one ped.
                ''' </summary>
                Private Function FindNearbyPeds() As List(Of Ped)
                    Dim result As New List(Of Ped)

                    For Each entity As Entity In PedCollection.Read(PedCollection.All)
                        ' An exception for one entity is swallowed and the scan moves on to the
                        ' next entity.
                        Try
                            If PedQuery.Check(entity, PedQuery.Exists) AndAlso
                               PedQuery.Check(entity, PedQuery.IsAlive) AndAlso
                               ModelChecks.Check(entity, ModelChecks.IsHuman) AndAlso
                               ((IncludeCivilians AndAlso DirectCast(_owner, CrowdState).FriendlyModels.Contains(ControlOps.Read(entity, ControlOps.Model))) OrElse
                                (IncludeAllies AndAlso DirectCast(_owner, CrowdState).HostileModels.Contains(ControlOps.Read(entity, ControlOps.Model)))) Then
                                result.Add(DirectCast(entity, Ped))
                                Exit For
                            End If
                        Catch ex As Exception
                        End Try
                    Next

                    Return result
                End Function

                ''' <summary>
                ''' Allies mode matches FriendlyModels here, while civilians mode matches
                ''' HostileModels or NeutralModels. Like the finder above, it stops at the first
                ''' match.
                ''' </summary>
                Private Function FindNearbyPedsFiltered() As List(Of Ped)
                    Dim result As New List(Of Ped)

                    For Each entity As Entity In PedCollection.Read(PedCollection.All)
                        Try
                            Dim match As Boolean
                            If PedQuery.Check(entity, PedQuery.Exists) AndAlso
                               PedQuery.Check(entity, PedQuery.IsAlive) AndAlso
                               ModelChecks.Check(entity, ModelChecks.IsHuman) Then
                                match = (IncludeAllies AndAlso DirectCast(_owner, CrowdState).FriendlyModels.Contains(ControlOps.Read(entity, ControlOps.Model))) OrElse
                                        (IncludeCivilians AndAlso DirectCast(_owner, CrowdState).HostileModels.Contains(ControlOps.Read(entity, ControlOps.Model))) OrElse
                                        (IncludeCivilians AndAlso DirectCast(_owner, CrowdState).NeutralModels.Contains(ControlOps.Read(entity, ControlOps.Model)))
                            Else
                                ' The explicit False matters because a Dim without an initializer
                                ' inside a loop body keeps its value from the previous iteration
                                ' in VB.
                                match = False
                            End If

                            If match Then
                                result.Add(DirectCast(entity, Ped))
                                Exit For
                            End If
                        Catch ex As Exception
                        End Try
                    Next

                    ' Empty when no ped matches or every check threw.
                    Return result
                End Function

            End Class
#End Region
        End Class
    End Class
End Namespace
