' Picks a target entity for a crowd agent and exposes shared helpers for its lists and current
' instance. FindTarget rebuilds the cached _candidates at most about once per second from peds
' near a centre point, filters them against Anchor, and sorts them by distance from Anchor. Each
' call then walks that cached list and returns the first entity that fits the requested Primary or
' Secondary kinds and the owner's agent settings. The static list helpers accept Object and cast
' it to the expected list type, so callers must pass a list of the matching element type.
Imports GTA
Imports GTA.Math

Namespace App.Data
    Partial Public Class ScriptHost

        ''' <summary>
        ''' The members take implicit values 0 to 3 in declared order, so a default-initialised
        ''' PlayState reads as Stopped.
        ''' </summary>
        Enum PlayState
            Stopped
            Paused
            Running
            Init
        End Enum

        Private Delegate Sub Callback()

        Partial Public Class CrowdState

            ''' <summary>
            ''' Values start at 1, so the default 0 of a TTeamType variable matches no named member.
            ''' </summary>
            Public Enum TTeamType
                ally = 1
                enemy = 2
                killer = 3
            End Enum

            Partial Public Class CrowdAgent
                ''' <summary>
                ''' Held as Object and read back by GetInstance with DirectCast, so it must hold a
                ''' CrowdAgent or Nothing.
                ''' </summary>
                Private Shared _current As Object

                Private Function FindTarget(center As Vector3, radius As Double, includePrimary As Boolean, includeSecondary As Boolean) As Entity
                    ' Rescans only when more than 1000 ms have passed since _lastCheck. For
                    ' example, 800 ms after the last scan the cached _candidates are reused, and
                    ' exactly 1000 ms also reuses them.
                    Dim now As DateTime = GameClock.Current(GameClock.CurrentHandle)
                    Dim elapsed As TimeSpan = ElapsedCalculator.Elapsed(now, _lastCheck, ElapsedCalculator.ElapsedHandle)
                    If SpanCalculator.Milliseconds(elapsed, SpanCalculator.MillisecondsHandle) > 1000.0 Then
                        _lastCheck = GameClock.Current(GameClock.CurrentHandle)
                        ClearCandidates(_candidates)
                        Dim peds As Ped() = PedScanner.Scan(center, CSng(radius), PedScanner.ScanHandle)
                        For i As Integer = 0 To peds.Length - 1
                            Dim candidate As Entity = peds(i)
                            ' The try wraps each ped separately, so a failing check logs the
                            ' error, resets the reporter and moves on to the next ped rather than
                            ' abandoning the scan.
                            Try
                                Dim eligible As Boolean = PedQuery.Matches(candidate, PedQuery.Usable) AndAlso
                                    Not EntityMatcher.IsSame(candidate, DirectCast(Anchor, Entity), EntityMatcher.IsSameHandle) AndAlso
                                    Not PedTargeting.Related(candidate, DirectCast(Anchor, Entity), PedTargeting.RelatedHandle) AndAlso
                                    ModelChecks.IsEligible(candidate, ModelChecks.IsEligibleHandle)
                                If eligible Then
                                    'Add ped to list of viable candidates
                                    _candidates.Add(candidate)
                                End If
                            Catch ex As Exception
                                ExceptionLogger.Log(ex, ExceptionLogger.LogHandle)
                                ErrorReporter.Reset(ErrorReporter.ResetHandle)
                            End Try
                        Next
                        ' Sorting around Anchor's position lets the loop below return the first
                        ' acceptable candidate in that order.
                        ListSorter.SortByDistance(_candidates, PositionUtil.GetPosition(Anchor, PositionUtil.GetPositionHandle), True, ListSorter.SortByDistanceHandle)
                    End If

                    ' Runs on every call, even between scans, so the include flags filter the
                    ' cached list each time, whatever flags were passed when it was built.
                    For Each candidate As Entity In _candidates
                        Dim matches As Boolean = (includePrimary AndAlso PedQuery.Matches(candidate, PedQuery.Primary)) OrElse
                            (includeSecondary AndAlso PedQuery.Matches(candidate, PedQuery.Secondary))
                        If matches Then
                            Dim agent As CrowdAgent = Nothing
                            ' Only Primary matches can be skipped here or resolved to an agent. A
                            ' match that is only Secondary keeps agent as Nothing and is returned
                            ' immediately.
                            If PedQuery.Matches(candidate, PedQuery.Primary) Then
                                Dim skip As Boolean = BoolConverter.ToBoolean(
                                    BoolConverter.ToBoolean(MemberAccessor.GetValue(_owner, MemberAccessor.GetValueHandle), BoolConverter.ToBooleanHandle) AndAlso
                                    EntityMatcher.IsSame(candidate, ModelFactory.Create(ModelHashes.Get(ModelHashes.GetHandle), ModelFactory.CreateHandle), EntityMatcher.IsSameHandle),
                                    BoolConverter.ToBooleanHandle)
                                If skip Then
                                    Continue For
                                End If
                                agent = MemberLookup.Find(_owner, DirectCast(candidate, Ped), MemberLookup.FindHandle)
                            End If
                            ' A Primary ped with no agent found is returned. One with an agent is
                            ' returned only if that agent sets IncludeCivilians or IncludeAllies.
                            If agent IsNot Nothing AndAlso Not agent.IncludeCivilians AndAlso Not agent.IncludeAllies Then
                                Continue For
                            End If
                            Return candidate
                        End If
                    Next
                    ' Returned when no cached candidate passes, including when the list is empty.
                    Return Nothing
                End Function

                Friend Shared Function HasNoInstance() As Boolean
                    Return _current Is Nothing
                End Function

                Friend Shared Function GetInstance() As CrowdAgent
                    Return DirectCast(_current, CrowdAgent)
                End Function

                ''' <summary>
                ''' These helpers cast their Object argument, so a list of another element type
                ''' throws InvalidCastException.
                ''' </summary>
                Friend Shared Sub ClearPeds(list As Object)
                    DirectCast(list, List(Of Ped)).Clear()
                End Sub

                Friend Shared Function CountPeds(list As Object) As Integer
                    Return DirectCast(list, List(Of Ped)).Count
                End Function

                ''' <summary>
                ''' RemoveAt throws ArgumentOutOfRangeException for an index outside 0 to Count-1.
                ''' </summary>
                Friend Shared Sub RemovePedAt(list As Object, index As Integer)
                    DirectCast(list, List(Of Ped)).RemoveAt(index)
                End Sub

                Friend Shared Function CountTargets(list As Object) As Integer
                    Return DirectCast(list, List(Of CrowdAgent)).Count
                End Function

                Friend Shared Function CountCandidates(list As Object) As Integer
                    Return DirectCast(list, List(Of Entity)).Count
                End Function

                Friend Shared Sub RemoveCandidateAt(list As Object, index As Integer)
                    DirectCast(list, List(Of Entity)).RemoveAt(index)
                End Sub

                Friend Shared Sub ClearCandidates(list As Object)
                    DirectCast(list, List(Of Entity)).Clear()
                End Sub
            End Class
        End Class
    End Class
End Namespace
