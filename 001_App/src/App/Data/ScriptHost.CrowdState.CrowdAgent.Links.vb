' Chooses a Target for this crowd agent from the other members of its owning CrowdState. It
' collects candidates that carry the opposite flag or no flag, drops those whose Anchor matches
' the Target of an agent sharing a flag, and assigns the first remaining Anchor.
Imports GTA

Namespace App.Data
    Partial Public Class ScriptHost
        Partial Public Class CrowdState
            Partial Public Class CrowdAgent

                Private Sub CollectLinks()
                    ' An agent with neither flag takes no part in linking, so its Target is left
                    ' unchanged.
                    If Not Me.IncludeCivilians AndAlso Not Me.IncludeAllies Then
                        Exit Sub
                    End If
                    Dim candidates As New List(Of CrowdAgent)
                    For Each agent In DirectCast(Me._owner, CrowdState)._members
                        ' An agent with both flags would match itself here.
                        If agent IsNot Me AndAlso ((Me.IncludeCivilians AndAlso agent.IncludeAllies) OrElse (Me.IncludeAllies AndAlso agent.IncludeCivilians)) Then
                            candidates.Add(agent)
                        End If
                    Next
                    ' Flagless members are appended after the opposite-flag ones, so they come
                    ' later in the order that decides the pick. They cannot repeat from the first
                    ' loop, which requires a flag.
                    For Each agent In DirectCast(Me._owner, CrowdState)._members
                        If Not agent.IncludeCivilians AndAlso Not agent.IncludeAllies Then
                            candidates.Add(agent)
                        End If
                    Next
                    Dim linkedAgents As New List(Of CrowdAgent)
                    ' Linked agents share at least one flag with this agent, and their Targets
                    ' mark candidates that are already taken.
                    For Each agent In DirectCast(Me._owner, CrowdState)._members
                        If agent Is Me Then
                            Continue For
                        End If
                        If (Me.IncludeCivilians AndAlso agent.IncludeCivilians) OrElse (Me.IncludeAllies AndAlso agent.IncludeAllies) Then
                            linkedAgents.Add(agent)
                        End If
                    Next
                    ' Target stays unchanged when CountTargets over the candidates is not
                    ' positive.
                    If Not CountTargets(candidates) > 0 Then
                        Exit Sub
                    End If
                    Dim remaining As New List(Of CrowdAgent)
                    remaining.AddRange(candidates)
                    For Each candidate In candidates
                        ' The Try wraps each candidate, so a failure is logged and reported and
                        ' the loop moves on to the next candidate.
                        Try
                            For Each other In linkedAgents
                                If EntityMatcher.hht(DirectCast(other.Target, Entity), DirectCast(candidate.Anchor, Entity), EntityMatcher.hhp) Then
                                    remaining.Remove(candidate)
                                End If
                            Next
                        Catch ex As Exception
                            ExceptionLogger.gfc(ex, ExceptionLogger.gfb)
                            ErrorReporter.gdf(ErrorReporter.gcn)
                        End Try
                    Next
                    ' When CountTargets finds none remaining, the first candidate is appended, so
                    ' remaining is never empty at the index below.
                    If CountTargets(remaining) = 0 Then
                        remaining.Add(candidates(0))
                    End If
                    ' Only the first element of remaining is used, so candidate order decides the
                    ' pick.
                    Me.Target = remaining(0).Anchor
                End Sub
            End Class
        End Class
    End Class
End Namespace
