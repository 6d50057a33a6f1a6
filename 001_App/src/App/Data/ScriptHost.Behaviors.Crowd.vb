' Tracks nearby peds for a crowd behavior, holding ragdoll jobs in Members and per-ped entries in
' Slots, both ticked or torn down by index from the end. The constructor loads a stored on/off
' setting, which ToggleActive flips and saves. TryRegisterPed and ShouldTrackPed add jobs to
' Members. ProcessNearbyPeds runs each tick: it reacts once when a pending event from
' TryHandleEvent meets the end of the busy state, advances every slot, and at most once per 500
' span applies ragdoll and silencing calls to Peds. CleanupEntries tears down members, then slots,
' and empties both lists.
Imports GTA
Imports GTA.Native

Namespace App.Data
Partial Public Class ScriptHost
    Partial Public Class Behaviors

        ''' <summary>
        ''' Returns the table text, or an empty string if the lookup throws.
        ''' </summary>
        Private Function LoadConfigText() As String
            Try

                Return Localizer.gdo(106494, Localizer.TextTableKey)

            Catch ex As Exception

            End Try

            Return ""
        End Function

        ''' <summary>
        ''' Same as LoadConfigText but for another table entry, with the same empty-string result on
        ''' any exception.
        ''' </summary>
        Private Function LoadFallbackText() As String
            Try

                Return Localizer.gdo(106520, Localizer.TextTableKey)

            Catch ex As Exception

            End Try

            Return ""
        End Function

        Partial Public Class Crowd

            ''' <summary>
            ''' Busy result from the previous ProcessNearbyPeds call, kept so the next call can spot
            ''' the change from busy to not busy.
            ''' </summary>
            Private _isBusy As Boolean
            ''' <summary>
            ''' Set by TryHandleEvent and cleared only when ProcessNearbyPeds acts on it.
            ''' </summary>
            Private _isPending As Boolean
            Private Members As List(Of BodyPartRagdollJob)
            Public Slots As List(Of PedEntry)
            Public IsActive As Boolean
            Private _owner As Object
            ''' <summary>
            ''' The constructor never sets this, so it starts at the Date default and the first
            ''' throttled check measures from that value.
            ''' </summary>
            Private _lastCheckTime As Date
            Public CurrentResult As Object
            ''' <summary>
            ''' Only read and trimmed in this class, and kept to at most 20 entries once the
            ''' throttled block has run.
            ''' </summary>
            Private Peds As List(Of Ped)
            Private PedHandles As List(Of Integer)

            Sub New(owner As ScriptNamespace.ScriptHandle)

                ErrorReporter.gdf(ErrorReporter.gcl)
                ErrorReporter.gdf(ErrorReporter.gcm)

                _isBusy = False

                _isPending = False
                Members = New List(Of BodyPartRagdollJob)

                Slots = New List(Of PedEntry)
                IsActive = True
                CurrentResult = Nothing

                Peds = New List(Of Ped)
                PedHandles = New List(Of Integer)
                _owner = owner

                ' IsActive is True here, so True is the fallback when no stored value is found
                ' under these two keys.
                IsActive = EntityChecker.goc(_owner, Localizer.gdo(110112, Localizer.TextTableKey), Localizer.gdo(142, Localizer.TextTableKey), IsActive, True, EntityChecker.gob)
            End Sub

            Public Sub ToggleActive()
                IsActive = Not IsActive
                ' Saves under the same two keys the constructor reads, so the new state is loaded
                ' next time.
                FileWriter.hbp(_owner, Localizer.gdo(110112, Localizer.TextTableKey), Localizer.gdo(142, Localizer.TextTableKey), IsActive, FileWriter.hbo)
            End Sub


            Public Sub ProcessNearbyPeds()

                Dim playerBusy As Boolean = CompletionChecker.hph(ModelFactory.glj(ModelHashes.glh(ModelHashes.glg), ModelFactory.gli), CompletionChecker.hox)

                ' Fires once per event: it needs a pending flag, a busy previous call and a
                ' not-busy current call, then clears the flag.
                If _isPending AndAlso Not playerBusy AndAlso _isBusy Then
                    _isPending = False
                    ht.gmg(Me, ControlOps.gqs(ModelFactory.glj(ModelHashes.glh(ModelHashes.glg), ModelFactory.gli), ControlOps.gqa), ht.gmf)
                End If

                ' Stored after the test so the next call compares against this call's result.
                _isBusy = playerBusy

                ' Walks from the end so RemoveSlotAt shifts only entries already visited; with
                ' three slots, removing index 2 leaves 0 and 1 in place.
                For slotIndex As Integer = CountSlots(Slots) - 1 To 0 Step -1

                    Try

                        acr.jic(Slots(slotIndex), acr.jhx)

                    Catch ex As Exception

                        ' Only an exception whose text matches table entry 288 drops the slot; any
                        ' other exception is ignored and the slot is tried again next call.
                        If ExceptionText.gey(ex, ExceptionText.geu) = Localizer.gdo(288, Localizer.TextTableKey) Then
                            RemoveSlotAt(Slots, slotIndex)
                        End If

                    End Try

                Next

                Dim currentTime As Date = GameClock.glq(GameClock.glp)
                Dim elapsed As TimeSpan = ElapsedCalculator.gnk(currentTime, _lastCheckTime, ElapsedCalculator.gnj)

                ' Throttles the ped pass; other calls skip it completely.
                If SpanCalculator.gno(elapsed, SpanCalculator.gnl) > 500 Then

                    ' Reads the clock again instead of reusing currentTime.
                    _lastCheckTime = GameClock.glq(GameClock.glp)

                    For Each nearbyPed As Ped In Peds

                        Try

                            If PedQuery.gzb(nearbyPed, PedQuery.gyu) Then

                                ' Either check is enough, and the second passes for any value of 0
                                ' or more.
                                If ModelChecks.gih(nearbyPed, ModelChecks.ghx) OrElse ControlOps.gqs(nearbyPed, ControlOps.gqd) >= 0 Then

                                    ' The same calls follow for each matching ped, and an
                                    ' exception in any of them skips the rest for that ped only.
                                    mu.hfm(nearbyPed, 2000, 2000, ConfigHost.AnimationTasks.TRagdollType.None, True, True, False, mu.hfl)
                                    NativeCaller.gru(Hash.DISABLE_PED_PAIN_AUDIO, New InputArgument() {EntityRef.gvz(nearbyPed, EntityRef.gvy), IntArgs.grs(1, IntArgs.grr)}, NativeCaller.grt)
                                    NativeCaller.gru(Hash.STOP_PED_SPEAKING, New InputArgument() {EntityRef.gvz(nearbyPed, EntityRef.gvy), IntArgs.grs(1, IntArgs.grr)}, NativeCaller.grt)
                                    NativeCaller.gru(Hash.STOP_CURRENT_PLAYING_AMBIENT_SPEECH, New InputArgument() {EntityRef.gvz(nearbyPed, EntityRef.gvy)}, NativeCaller.grt)
                                    BlipControl.hed(nearbyPed, BlipControl.hdo)

                                End If

                            End If

                        Catch ex As Exception

                        End Try

                    Next

                    ' Drops the oldest entries from the front; with 23 peds, three are removed at
                    ' index 0 until 20 remain.
                    While Peds.Count > 20
                        Peds.RemoveAt(0)
                    End While

                End If

            End Sub

            Public Sub CleanupEntries()

                ' Exceptions are ignored so one failing member does not stop teardown of the rest.
                For memberIndex As Integer = CountMembers(Members) - 1 To 0 Step -1

                    Try

                        acr.jic(Members(memberIndex), acr.jhy)

                    Catch ex As Exception

                    End Try

                Next

                ' The list is cleared whether or not each teardown call succeeded.
                ClearMembers(Members)

                For slotIndex As Integer = CountSlots(Slots) - 1 To 0 Step -1

                    Try

                        acr.jic(Slots(slotIndex), acr.jhz)

                    Catch ex As Exception

                    End Try

                Next

                ClearSlots(Slots)

            End Sub

            ''' <summary>
            ''' Returns False only if a call here throws; when the handle matches the one compared
            ''' at the pending check, it arms that check.
            ''' </summary>
            Public Function TryHandleEvent(pedHandle As Integer, otherHandle As Integer, eventType As Integer) As Boolean

                Dim result As Boolean

                Try

                    act.jih(pedHandle, otherHandle, eventType, act.jig)

                    If pedHandle = ControlOps.gqs(ModelFactory.glj(ModelHashes.glh(ModelHashes.glg), ModelFactory.gli), ControlOps.gqa) Then
                        _isPending = True
                    End If

                    result = True

                Catch ex As Exception

                    result = False

                End Try

                Return result

            End Function

            Public Sub ReleaseHandle(handle As Integer)

                Try

                    ' Any exception is ignored, so callers get no signal of failure.
                    DelayHelper.gtw(handle, DelayHelper.gtv)

                Catch ex As Exception

                End Try

            End Sub


            Private Function IsPedNearby(candidate As Ped, Optional maxDistance As Integer = 150) As Boolean

                ' Both must hold; the distance bound is strict, so a value of exactly 150 fails
                ' with the default.
                Return ControlOps.gqs(candidate, ControlOps.gqd) < maxDistance AndAlso ModelChecks.gih(candidate, ModelChecks.gie)

            End Function

            Public Function TryGetFlag() As Boolean

                Try
                    ' False when the lookup throws.
                    Return hk.gkv(Localizer.gdo(110156, Localizer.TextTableKey), hk.gkl)

                Catch ex As Exception

                End Try

                Return False

            End Function

            Public Function TryRegisterPed(targetPed As Ped, Optional otherPed As Ped = Nothing, Optional forceNew As Boolean = False, Optional maxDistance As Integer = 150, Optional startNow As Boolean = True, Optional activate As Boolean = False) As Boolean

                ' Cleared first so a refused call leaves no result from an earlier registration.
                CurrentResult = Nothing

                If Not IsActive Then
                    Return False
                End If

                If Not acu.jil(Me, acu.jij) Then
                    Return False
                End If

                If Not acv.jio(Me, targetPed, maxDistance, acv.jin) Then
                    Return False
                End If

                Dim trackedPed As Ped = targetPed

                If Not PedQuery.gzb(trackedPed, PedQuery.gyu) Then
                    Return False
                End If

                ' Reuses the ped's existing job unless forceNew is set, in which case a second job
                ' for the same ped is added.
                Dim job As BodyPartRagdollJob = FindMember(trackedPed)

                If job Is Nothing OrElse forceNew Then
                    job = New BodyPartRagdollJob(trackedPed, Me)
                    job._ped = otherPed
                    job.IsActive = activate
                    Members.Add(job)
                End If

                CurrentResult = acw.jir(job, startNow, acw.jiq)

                Return True

            End Function

            Public Function ShouldTrackPed(candidate As Ped) As Boolean

                ' When this check passes the ped is refused; otherwise a new pelvis job is always
                ' added, with no test for an existing one.
                If PedTargeting.hrn(Me, candidate, PedTargeting.hrl) Then
                    Return False
                End If

                Dim job As BodyPartRagdollJob = New BodyPartRagdollJob(candidate, Me)
                job.BodyPart = TBodyPart.pelvis
                Members.Add(job)

                Return True

            End Function

        End Class

    End Class

End Class

End Namespace
