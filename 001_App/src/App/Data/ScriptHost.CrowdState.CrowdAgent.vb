' Picks a ped for a crowd agent to go after and checks whether another agent in the same crowd
' already holds a given entity as its target. FindPed sorts nearby peds into two lists, then tries
' several passes in order and returns the first ped that passes. ContainsEntity reads the owning
' CrowdState's _members and compares each agent's Target by handle.
Imports GTA

Namespace App.Data
Partial Public Class ScriptHost
    Partial Public Class CrowdState
        Partial Public Class CrowdAgent

            ''' <summary>
            ''' Will look for a ped this agent can go after.
            ''' </summary>
            ''' <param name="o">The ped doing the search.</param>
            ''' <returns>The ped found, or Nothing.</returns>
            ''' <remarks></remarks>
            Private Function FindPed(ByVal o As Ped) As Ped

                Dim candidates As New List(Of Entity)
                Dim targets As New List(Of Entity)

                ' Candidates start as every nearby ped. Later passes only see what this loop
                ' leaves behind.
                candidates.AddRange(PedCollection.GetAll(PedCollection.Nearby))

                ' The loop runs backwards so that removing index i never shifts an entry that has
                ' not been visited yet.
                For i As Integer = CountCandidates(candidates) - 1 To 0 Step -1

                    ' A failure on one entity is swallowed so the scan carries on with the rest.
                    Try

                        Dim e As Entity = candidates(i)

                        If PedQuery.Check(e, PedQuery.Exists) AndAlso ModelChecks.Check(e, ModelChecks.IsAlive) Then

                            If PedQuery.Check(e, PedQuery.IsHuman) AndAlso Not ModelChecks.Check(DirectCast(e, Ped), ModelChecks.IsPlayer) Then

                                ' Living humans that are not the player are dropped outright.
                                ' Entities that do not exist or are dead stay in the list, but
                                ' every later pass rechecks them.
                                RemoveCandidateAt(candidates, i)

                            Else

                                If PedTargeting.CanTarget(Me, e, PedTargeting.Rule) Then

                                    ' Peds that pass CanTarget move from candidates to targets, so
                                    ' they are only tried in the last pass.
                                    RemoveCandidateAt(candidates, i)
                                    targets.Add(e)

                                End If

                            End If

                        End If

                    Catch ex As Exception
                    End Try

                Next

                ' Model hashes to exclude, chosen by the agent's flags. If neither flag is set,
                ' the list stays empty and no model is excluded.
                Dim models As New List(Of Integer)

                If IncludeCivilians Then
                    models.AddRange(DirectCast(_owner, CrowdState).FriendlyModels)
                ElseIf IncludeAllies Then
                    models.AddRange(DirectCast(_owner, CrowdState).HostileModels)
                End If

                For Each e As Entity In candidates

                    Try

                        If PedQuery.Check(e, PedQuery.Exists) AndAlso Not models.Contains(ControlOps.GetInt(e, ControlOps.ModelHash)) AndAlso ModelChecks.Check(e, ModelChecks.IsAlive) Then

                            ' A candidate is taken if o can see it, or if it is human and hostile
                            ' to o.
                            If EntitySight.CanSee(o, e, 1, EntitySight.Mode) OrElse (PedQuery.Check(e, PedQuery.IsHuman) AndAlso PedRelations.IsHostile(DirectCast(e, Ped), o, PedRelations.Mode)) Then

                                Return DirectCast(e, Ped)

                            End If

                        End If

                    Catch ex As Exception
                    End Try

                Next

                ' This pass runs only when IncludeCivilians is set. It takes an armed human, but
                ' only while the player count read from the resolved player model is above zero.
                If IncludeCivilians Then

                    For Each e As Entity In candidates

                        Try

                            If PedQuery.Check(e, PedQuery.Exists) AndAlso Not models.Contains(ControlOps.GetInt(e, ControlOps.ModelHash)) AndAlso ModelChecks.Check(e, ModelChecks.IsAlive) Then

                                If PedQuery.Check(e, PedQuery.IsHuman) AndAlso ControlOps.GetInt(ModelHashes.Resolve(ModelHashes.Player), ControlOps.PlayerCount) > 0 AndAlso PedQuery.Check(e, PedQuery.IsArmed) Then

                                    Return DirectCast(e, Ped)

                                End If

                            End If

                        Catch ex As Exception
                        End Try

                    Next

                End If

                ' Peds that passed CanTarget come last, so the earlier passes win whenever any of
                ' them finds a match.
                For Each e As Entity In targets

                    If PedQuery.Check(e, PedQuery.Exists) AndAlso Not models.Contains(ControlOps.GetInt(e, ControlOps.ModelHash)) AndAlso ModelChecks.Check(e, ModelChecks.IsAlive) Then

                        Return DirectCast(e, Ped)

                    End If

                Next

                Return Nothing

            End Function

            ''' <summary>
            ''' Will return whether another matching agent of the same crowd already targets the given entity.
            ''' </summary>
            ''' <param name="o">The entity to check.</param>
            ''' <returns>True if another agent targets it within range.</returns>
            ''' <remarks></remarks>
            Private Function ContainsEntity(ByVal o As Entity) As Boolean

                Dim peers As New List(Of CrowdAgent)

                For Each agent As CrowdAgent In DirectCast(_owner, CrowdState)._members

                    ' Agents pair up when both have IncludeCivilians, or both have IncludeAllies,
                    ' or neither agent has either flag. For example, an agent with only
                    ' IncludeCivilians never pairs with an agent that has no flags. This agent
                    ' always matches itself.
                    If (IncludeCivilians AndAlso agent.IncludeCivilians) OrElse (IncludeAllies AndAlso agent.IncludeAllies) OrElse (Not IncludeCivilians AndAlso Not IncludeAllies AndAlso Not agent.IncludeCivilians AndAlso Not agent.IncludeAllies) Then
                        peers.Add(agent)
                    End If

                Next

                For Each agent As CrowdAgent In peers

                    Try

                        ' Skips this agent, which was added to peers by the same test.
                        If agent IsNot Me Then

                            ' A match counts only when the entity's Range value is below 500.
                            ' Otherwise the shared target is ignored.
                            If EntityMatcher.IsSame(agent.Target, o, EntityMatcher.ByHandle) AndAlso ControlOps.GetInt(o, ControlOps.Range) < 500 Then

                                Return True

                            End If

                        End If

                    Catch ex As Exception
                    End Try

                Next

                Return False

            End Function

        End Class
    End Class
End Class
End Namespace
