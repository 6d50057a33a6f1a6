' Keeps state for a set of peds in two lists, PartAttacher entries and PartSequencer records,
' behind an on/off flag that the constructor reads from a stored setting and Toggle writes back.
' ProcessPeds tracks a pause flag against a check on the player's model, steps every record, and
' every 500 ms ragdolls and silences qualifying peds in _matchedPeds before trimming that list to
' 20. TryTrack and AddPedEntry add attachers, AddRecord adds fading sequencers after clearing the
' ped's props, and ReleaseAll steps both lists once more and empties them. TryStart sets the pause
' flag that ProcessPeds later clears.
Imports GTA
Imports GTA.Native

Namespace Scripts
Partial Public Class Document

    Partial Public Class DismembermentTracker

        ''' <summary>
        ''' Returns localized text for a fixed key, or an empty string if the lookup throws.
        ''' </summary>
        Private Function LoadText() As String
            Dim text As String
            Try
                text = Localizer.gdo(106520, Localizer.TextTableKey)
            Catch ex As Exception
                text = ""
            End Try
            Return text
        End Function

        Partial Public Class OutfitState
            ''' <summary>
            ''' Holds the player check result from the previous ProcessPeds call, which lets a
            ''' change from true to false be seen. It is separate from the public IsActive, which
            ''' gates TryTrack.
            ''' </summary>
            Private _isActive As Boolean = False
            ''' <summary>
            ''' Set by TryStart when its target is the player and cleared by ProcessPeds.
            ''' </summary>
            Private _isPaused As Boolean = False
            Private _pedEntries As List(Of PartAttacher) = New List(Of PartAttacher)
            Public PedRecords As List(Of PartSequencer) = New List(Of PartSequencer)
            Public IsActive As Boolean = True
            Private _player As Object
            Private _lastUpdate As DateTime
            Public Handle As Object = Nothing
            Private _matchedPeds As List(Of Ped) = New List(Of Ped)
            Private _indices As List(Of Integer) = New List(Of Integer)

            Public Sub New(owner As ScriptNamespace.ScriptHandle)
                Me._player = owner
                ' The current IsActive (True) is passed as the default when the stored setting is
                ' read under these two keys.
                Me.IsActive = EntityChecker.goc(Me._player, Localizer.gdo(110112, Localizer.TextTableKey), Localizer.gdo(142, Localizer.TextTableKey), Me.IsActive, True, EntityChecker.gob)
            End Sub

            Public Sub Toggle()
                Me.IsActive = Not Me.IsActive
                ' Writes the flipped value under the same two keys the constructor reads, so it
                ' persists.
                FileWriter.hbp(Me._player, Localizer.gdo(110112, Localizer.TextTableKey), Localizer.gdo(142, Localizer.TextTableKey), Me.IsActive, FileWriter.hbo)
            End Sub

            Public Sub ProcessPeds()
                Dim playerState As Boolean = CompletionChecker.hph(ModelFactory.glj(ModelHashes.glh(ModelHashes.glg), ModelFactory.gli), CompletionChecker.hox)
                If Me._isPaused AndAlso Not playerState AndAlso Me._isActive Then
                    Me._isPaused = False
                    ht.gmg(Me, ControlOps.gqs(ModelFactory.glj(ModelHashes.glh(ModelHashes.glg), ModelFactory.gli), ControlOps.gqa), ht.gme)
                End If
                Me._isActive = playerState

                ' Runs backward so that RemoveTargetAt does not shift records that are still to be
                ' visited.
                For index As Integer = CountTargets(Me.PedRecords) - 1 To 0 Step -1
                    Try
                        acr.jic(Me.PedRecords(index), acr.jhu)
                    Catch ex As Exception
                        ' A record is dropped only when the exception text matches localized
                        ' string 288. Any other failure is swallowed and the record is kept and
                        ' stepped again on the next call.
                        If ExceptionText.gey(ex, ExceptionText.geu) = Localizer.gdo(288, Localizer.TextTableKey) Then
                            RemoveTargetAt(Me.PedRecords, index)
                        End If
                    End Try
                Next

                Dim currentTime As DateTime = GameClock.glq(GameClock.glp)
                Dim elapsed As TimeSpan = ElapsedCalculator.gnk(currentTime, Me._lastUpdate, ElapsedCalculator.gnj)
                ' Throttles the block to run once more than 500 ms have passed, then restarts the
                ' interval from a fresh clock read.
                If SpanCalculator.gno(elapsed, SpanCalculator.gnl) > 500.0 Then
                    Me._lastUpdate = GameClock.glq(GameClock.glp)
                    Dim isTarget As Boolean
                    For Each foundPed As Ped In Me._matchedPeds
                        Try
                            If PedQuery.gzb(foundPed, PedQuery.gyu) Then
                                ' A ped qualifies if the model check passes or the ControlOps
                                ' value is zero or more.
                                isTarget = ModelChecks.gih(foundPed, ModelChecks.ghx) OrElse ControlOps.gqs(foundPed, ControlOps.gqd) >= 0
                                If isTarget Then
                                    mu.hfm(foundPed, 2000, 2000, CType(-666, ConfigHost.AnimationTasks.TRagdollType), True, True, False, mu.hfl)
                                    ' Pain audio and speech are disabled with argument 1. An
                                    ' exception anywhere in this sequence skips the rest for that
                                    ' ped only, because each ped has its own Try.
                                    NativeCaller.gru(Hash.DISABLE_PED_PAIN_AUDIO, New InputArgument() {EntityRef.gvz(foundPed, EntityRef.gvy), IntArgs.grs(1, IntArgs.grr)}, NativeCaller.grt)
                                    NativeCaller.gru(Hash.STOP_PED_SPEAKING, New InputArgument() {EntityRef.gvz(foundPed, EntityRef.gvy), IntArgs.grs(1, IntArgs.grr)}, NativeCaller.grt)
                                    NativeCaller.gru(CType(13312289524232936207UL, Hash), New InputArgument() {EntityRef.gvz(foundPed, EntityRef.gvy)}, NativeCaller.grt)
                                    BlipControl.hed(foundPed, BlipControl.hdo)
                                End If
                            End If
                        Catch ex As Exception
                        End Try
                    Next

                    ' Keeps at most 20 peds by removing from the front. For example, 23 peds lead
                    ' to three removals at index 0.
                    While CountPeds(Me._matchedPeds) > 20
                        RemovePedAt(Me._matchedPeds, 0)
                    End While
                End If
            End Sub

            Public Sub ReleaseAll()
                ' Releases each entry on its own with failures ignored, so one bad entry does not
                ' stop the rest. Both lists are cleared whatever happens.
                For index As Integer = Me._pedEntries.Count - 1 To 0 Step -1
                    Try
                        acr.jic(Me._pedEntries(index), acr.jhv)
                    Catch ex As Exception
                    End Try
                Next
                ClearEntries(Me._pedEntries)

                For index As Integer = CountTargets(Me.PedRecords) - 1 To 0 Step -1
                    Try
                        acr.jic(Me.PedRecords(index), acr.jhw)
                    Catch ex As Exception
                    End Try
                Next
                ClearTargets(Me.PedRecords)
            End Sub

            ''' <summary>
            ''' Returns False if act.jih throws. The pause flag is set only after that call succeeds
            ''' and only when targetHandle equals the player's value.
            ''' </summary>
            Public Function TryStart(targetHandle As Integer, sourceHandle As Integer, kind As Integer) As Boolean
                Dim result As Boolean
                Try
                    act.jih(targetHandle, sourceHandle, kind, act.jif)
                    If targetHandle = ControlOps.gqs(ModelFactory.glj(ModelHashes.glh(ModelHashes.glg), ModelFactory.gli), ControlOps.gqa) Then
                        Me._isPaused = True
                    End If
                    result = True
                Catch ex As Exception
                    result = False
                End Try
                Return result
            End Function

            ''' <summary>
            ''' Any exception from the call is swallowed.
            ''' </summary>
            Public Sub Dispatch(value As Integer)
                Try
                    DelayHelper.gtw(value, DelayHelper.gtu)
                Catch ex As Exception
                End Try
            End Sub

            ''' <summary>
            ''' Returns False when the value reaches the range, so with the default of 150 a value
            ''' of 150 fails. A value of 149 returns the result of the model check.
            ''' </summary>
            Private Function IsWithinRange(ped As Ped, Optional range As Integer = 150) As Boolean
                If ControlOps.gqs(ped, ControlOps.gqd) >= range Then
                    Return False
                Else
                    Return ModelChecks.gih(ped, ModelChecks.gie)
                End If
            End Function

            ''' <summary>
            ''' Returns False if the setting lookup throws.
            ''' </summary>
            Public Function CheckSetting() As Boolean
                Dim result As Boolean
                Try
                    result = hk.gkv(Localizer.gdo(110156, Localizer.TextTableKey), hk.gkl)
                Catch ex As Exception
                    result = False
                End Try
                Return result
            End Function

            Public Function TryTrack(target As Ped,
                                     Optional secondary As Ped = Nothing,
                                     Optional replaceExisting As Boolean = False,
                                     Optional range As Integer = 150,
                                     Optional attach As Boolean = True,
                                     Optional flagged As Boolean = False) As Boolean
                ' Handle is cleared first, so every early False return leaves it Nothing.
                Me.Handle = Nothing
                If Not Me.IsActive Then Return False
                If Not acu.jil(Me, acu.jii) Then Return False
                If Not acv.jio(Me, target, range, acv.jim) Then Return False

                Dim ped As Ped = target
                If Not PedQuery.gzb(ped, PedQuery.gyu) Then Return False

                ' secondary and flagged are applied only when a new entry is created. An entry
                ' that is reused keeps its earlier values.
                Dim entry As PartAttacher = FindEntry(ped)
                If entry Is Nothing OrElse replaceExisting Then
                    entry = New PartAttacher(ped, Me)
                    entry.SecondaryPed = secondary
                    entry.IsFlagged = flagged
                    Me._pedEntries.Add(entry)
                End If
                Me.Handle = acw.jir(entry, attach, acw.jip)
                Return True
            End Function

            Public Function AddPedEntry(ped As Ped) As Boolean
                ' Returns False without adding anything when hrn reports true for this ped.
                If PedTargeting.hrn(Me, ped, PedTargeting.hrk) Then Return False

                Dim entry As New PartAttacher(ped, Me)
                ' This entry is tied to the pelvis, unlike TryTrack, which leaves BodyPart unset.
                entry.BodyPart = TBodyPart.pelvis
                Me._pedEntries.Add(entry)
                Return True
            End Function

            Public Function AddRecord(ped As Ped) As Boolean
                If PedTargeting.hrn(Me, ped, PedTargeting.hrk) Then Return False

                ' Props are cleared before the acx call and before the record is created.
                NativeCaller.gru(Hash.CLEAR_ALL_PED_PROPS, New InputArgument() {EntityRef.gvz(ped, EntityRef.gvy)}, NativeCaller.grt)
                acx.jiy(Me, ControlOps.gqs(ped, ControlOps.gqa), 31086, 56604, acx.jis)

                Dim record As New PartSequencer(ped, Me)
                ' The record is marked as fading before it joins PedRecords, so the next
                ' ProcessPeds call steps it.
                record.IsFading = True
                Me.PedRecords.Add(record)

                Return True
            End Function

        End Class

    End Class

End Class
End Namespace
