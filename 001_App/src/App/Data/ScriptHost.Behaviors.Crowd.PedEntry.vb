' Coordinates a crowd entry made of a main ped, a partner, and either a prop or a side ped.
' ApplyAttachments fixes the prop or side ped to the partner's head, starts the partner's ragdoll
' and attachment tracking, and sets IsComplete. RunSequence then drives the main ped's clip,
' refreshes persistence, enforces a 50-second target timeout and throws when Interrupted is set.
' RunPrimaryLoop and kill release entities and remove blips. EntityRegistry pairs a name and
' handle with an owned Document and keeps a category that never stays empty.
Imports GTA
Imports GTA.Math
Imports GTA.Native
Imports Scripts

Namespace App.Data
    Partial Public Class ScriptHost
        Partial Public Class Behaviors
            Partial Public Class Crowd
                Partial Public Class PedEntry
                    ''' <summary>
                    ''' Ped that receives the attachments: the prop or side ped goes on its head
                    ''' bone, and it gets the ragdoll and tracked bone attachment.
                    ''' </summary>
                    Public Partner As Ped
                    Public MainPed As Ped
                    ''' <summary>
                    ''' Typed as Entity but checked with PedQuery.Exists like the peds; whenever it
                    ''' exists it takes priority over SidePed in each branch below.
                    ''' </summary>
                    Public Prop As Entity
                    Public SidePed As Ped

                    ''' <summary>
                    ''' Each release sits in its own Try with the exception swallowed, so a failure
                    ''' on one entity still lets the others be released. MainPed and SidePed are
                    ''' skipped when they have the model from ModelHashes.Resolve, while Prop is
                    ''' released whenever it exists.
                    ''' </summary>
                    Public Sub RunPrimaryLoop()
                        Try
                            If PedQuery.Exists(MainPed, PedQuery.ExistsCall) AndAlso Not EntityMatcher.HasModel(MainPed, ModelFactory.Create(ModelHashes.Resolve(ModelHashes.ResolveCall), ModelFactory.CreateCall), EntityMatcher.HasModelCall) Then
                                PlayerSetter.Apply(MainPed, PlayerSetter.Release)
                            End If
                        Catch ex As Exception
                        End Try

                        Try
                            If PedQuery.Exists(SidePed, PedQuery.ExistsCall) AndAlso Not EntityMatcher.HasModel(SidePed, ModelFactory.Create(ModelHashes.Resolve(ModelHashes.ResolveCall), ModelFactory.CreateCall), EntityMatcher.HasModelCall) Then
                                PlayerSetter.Apply(SidePed, PlayerSetter.Release)
                            End If
                        Catch ex As Exception
                        End Try

                        Try
                            If PedQuery.Exists(Prop, PedQuery.ExistsCall) Then
                                PlayerSetter.Apply(Prop, PlayerSetter.Release)
                            End If
                        Catch ex As Exception
                        End Try
                    End Sub

                    ''' <summary>
                    ''' Removes blips from MainPed and SidePed only, skipping either one that no
                    ''' longer exists; Prop and Partner are left alone.
                    ''' </summary>
                    Public Sub kill()
                        If PedQuery.Exists(MainPed, PedQuery.ExistsCall) Then
                            BlipControl.Apply(MainPed, BlipControl.Remove)
                        End If
                        If PedQuery.Exists(SidePed, PedQuery.ExistsCall) Then
                            BlipControl.Apply(SidePed, BlipControl.Remove)
                        End If
                    End Sub

                    ''' <summary>
                    ''' Does nothing at all unless MainPed exists, so a removed main ped silently
                    ''' ends the sequence.
                    ''' </summary>
                    Public Sub RunSequence()
                        If PedQuery.Exists(MainPed, PedQuery.ExistsCall) Then
                            ' Only one companion is handled: Prop when present, otherwise SidePed.
                            ' The chosen one loses its collision flag only if it passes
                            ' PrimaryTest, and is then faded with 0 and Instant.
                            If PedQuery.Exists(Prop, PedQuery.ExistsCall) Then
                                If ModelChecks.Test(Prop, ModelChecks.PrimaryTest) Then
                                    VehicleFlags.Set(Prop, False, VehicleFlags.CollisionFlag)
                                End If
                                EntityFader.Apply(Prop, 0, EntityFader.Instant)
                            ElseIf PedQuery.Exists(SidePed, PedQuery.ExistsCall) Then
                                If ModelChecks.Test(SidePed, ModelChecks.PrimaryTest) Then
                                    VehicleFlags.Set(SidePed, False, VehicleFlags.CollisionFlag)
                                End If
                                EntityFader.Apply(SidePed, 0, EntityFader.Instant)
                            End If

                            ' The inverse check turns the collision flag back on for the main ped
                            ' only when it fails PrimaryTest.
                            If Not ModelChecks.Test(MainPed, ModelChecks.PrimaryTest) Then
                                VehicleFlags.Set(MainPed, True, VehicleFlags.CollisionFlag)
                            End If
                            PedTasks.Apply(MainPed, PedTasks.ClearSecondary)

                            ' Branches on whether MainPed is already playing the clip named by
                            ' entries 110460 and 39108 at rate 1.0.
                            If Not ConditionChecker.IsPlaying(MainPed, Localizer.GetString(110460, Localizer.TextTableKey), Localizer.GetString(39108, Localizer.TextTableKey), 1.0, ConditionChecker.IsPlayingCall) Then
                                ' When the clip is not playing and SecondaryTest fails, two
                                ' natives run, MainPed fades over 1000, and its blip is removed.
                                ' When SecondaryTest passes, the clip starts with HoldLastFrame
                                ' instead, so a later call takes the Else branch below.
                                If Not ModelChecks.Test(MainPed, ModelChecks.SecondaryTest) Then
                                    NativeCaller.Invoke(CType(8195582117541601333UL, Hash), New InputArgument() {EntityRef.ToArgument(MainPed, EntityRef.ToArgumentCall)}, NativeCaller.InvokeCall)
                                    NativeCaller.Invoke(CType(10199190270953494990UL, Hash), New InputArgument() {EntityRef.ToArgument(MainPed, EntityRef.ToArgumentCall)}, NativeCaller.InvokeCall)
                                    EntityFader.Apply(MainPed, 1000, EntityFader.Timed)
                                    BlipControl.Apply(BlipLookup.Get(MainPed, BlipLookup.GetCall), BlipControl.RemoveBlip)
                                Else
                                    AnimationPlayer.Play(MainPed, Localizer.GetString(110460, Localizer.TextTableKey), Localizer.GetString(39108, Localizer.TextTableKey), 20.0, ConfigHost.AnimationTasks.animFlags.HoldLastFrame, False, 1.0, 0.5, True, "", -8.0, -1, AnimationPlayer.PlayCall)
                                End If
                            Else
                                ' With the clip already playing, its speed is set to 0.5 and its
                                ' time to 0.0; MainPed's blip is removed only if it passes
                                ' SecondaryTest.
                                AnimationSpeed.Set(MainPed, Localizer.GetString(110460, Localizer.TextTableKey), Localizer.GetString(39108, Localizer.TextTableKey), 0.5, AnimationSpeed.SetSpeed)
                                AnimationSpeed.Set(MainPed, Localizer.GetString(110460, Localizer.TextTableKey), Localizer.GetString(39108, Localizer.TextTableKey), 0.0, AnimationSpeed.SetTime)
                                If ModelChecks.Test(MainPed, ModelChecks.SecondaryTest) Then
                                    BlipControl.Apply(MainPed, BlipControl.Remove)
                                End If
                            End If

                            ' Runs on every call that gets past the MainPed check, whatever branch
                            ' was taken, followed by the same native and PersistFlag on MainPed
                            ' and, if present, SidePed.
                            SequenceHooks.Finish(Me, SequenceHooks.FinishCall)
                            NativeCaller.Invoke(CType(13312289524232936207UL, Hash), New InputArgument() {EntityRef.ToArgument(MainPed, EntityRef.ToArgumentCall)}, NativeCaller.InvokeCall)
                            VehicleFlags.Set(MainPed, True, VehicleFlags.PersistFlag)
                            If PedQuery.Exists(SidePed, PedQuery.ExistsCall) Then
                                NativeCaller.Invoke(CType(13312289524232936207UL, Hash), New InputArgument() {EntityRef.ToArgument(SidePed, EntityRef.ToArgumentCall)}, NativeCaller.InvokeCall)
                                VehicleFlags.Set(SidePed, True, VehicleFlags.PersistFlag)
                            End If

                            ' _hasTarget is cleared by ApplyAttachments. When set, a start at
                            ' 12:00:00 and a current clock of 12:00:51 give 51 s, which is over
                            ' 50, so the target is released with False; exactly 50.0 does not
                            ' trigger.
                            If _hasTarget Then
                                Dim currentTime As DateTime = GameClock.Now(GameClock.NowCall)
                                Dim elapsed As TimeSpan = ElapsedCalculator.Subtract(currentTime, _startTime, ElapsedCalculator.SubtractCall)
                                If SpanCalculator.TotalSeconds(elapsed, SpanCalculator.TotalSecondsCall) > 50.0 Then
                                    TargetHooks.Release(Me, False, TargetHooks.ReleaseCall)
                                End If
                            End If

                            ' Releases MainPed and Prop (not SidePed) and then throws with message
                            ' 288, so callers must catch it. The release steps run before the
                            ' throw because nothing after it executes.
                            If Interrupted Then
                                PlayerSetter.Apply(MainPed, PlayerSetter.Release)
                                If PedQuery.Exists(Prop, PedQuery.ExistsCall) Then
                                    PlayerSetter.Apply(Prop, PlayerSetter.Release)
                                End If
                                Throw New Exception(Localizer.GetString(288, Localizer.TextTableKey))
                            End If
                        End If
                    End Sub

                    ''' <summary>
                    ''' Starts by clearing _hasTarget. skipPartner only skips clearing and linking
                    ''' the partner; the head attachment, ragdoll and tracking later still use
                    ''' Partner.
                    ''' </summary>
                    Public Sub ApplyAttachments(Optional skipPartner As Boolean = False)
                        _hasTarget = False
                        If Not skipPartner Then
                            PedTasks.Apply(Partner, PedTasks.Clear)
                            InteriorControl.SetFlag(Partner, True, InteriorControl.SetFlagCall)
                            ' Partner and MainPed join the same _groupHandle with different
                            ' numeric arguments (31086/56604 versus 0/39317).
                            GroupLinks.Connect(_groupHandle, ControlOps.GetHandle(Partner, ControlOps.GetHandleCall), 31086, 56604, GroupLinks.ConnectCall)
                        End If
                        PedTasks.Apply(MainPed, PedTasks.Clear)
                        InteriorControl.SetFlag(MainPed, True, InteriorControl.SetFlagCall)
                        GroupLinks.Connect(_groupHandle, ControlOps.GetHandle(MainPed, ControlOps.GetHandleCall), 0, 39317, GroupLinks.ConnectCall)

                        If PedQuery.Exists(Prop, PedQuery.ExistsCall) Then
                            PlayerSetter.Apply(Prop, PlayerSetter.Persist)
                            ' Prop and SidePed share this head-bone offset and rotation, and the
                            ' Prop path repeats them in its tracked attachment below.
                            EntityAttacher.Attach(Prop, Partner, BoneIndex.Get(Partner, Bone.SKEL_Head, BoneIndex.GetCall), New Vector3(0.038F, 0.008F, 0.085F), New Vector3(180.0F, -90.0F, 140.0F), EntityAttacher.AttachCall)
                            PlayerSetter.Apply(Prop, PlayerSetter.Persist)
                            ' A zero Position is treated as unset, so the attached placement is
                            ' kept unless an explicit position was given.
                            If VectorCompare.NotEqual(Position, New Vector3(), VectorCompare.NotEqualCall) Then
                                EntityPlacement.Place(Prop, Position, Rotation, EntityPlacement.PlaceCall)
                                PositionSetter.Set(Prop, Position, PositionSetter.SetCall)
                            End If
                        ElseIf PedQuery.Exists(SidePed, PedQuery.ExistsCall) Then
                            PlayerSetter.Apply(SidePed, PlayerSetter.Persist)
                            EntityAttacher.Attach(SidePed, Partner, BoneIndex.Get(Partner, Bone.SKEL_Head, BoneIndex.GetCall), New Vector3(0.038F, 0.008F, 0.085F), New Vector3(180.0F, -90.0F, 140.0F), EntityAttacher.AttachCall)
                            PlayerSetter.Apply(SidePed, PlayerSetter.Persist)
                            BlipControl.Apply(SidePed, BlipControl.Remove)
                        End If

                        ' Both duration arguments are -1 with the Custom ragdoll type.
                        RagdollControl.Start(Partner, -1, -1, ConfigHost.AnimationTasks.TRagdollType.Custom, True, True, False, RagdollControl.StartCall)
                        ' The bone attachment on bone 24818 uses entries 110204 and 110246, the
                        ' same pair as the prop attachments below, and is tracked on Partner with
                        ' 1000.
                        AttachmentTracker.Track(BoneAttachment.Create(Partner, 24818, Localizer.GetString(110204, Localizer.TextTableKey), Localizer.GetString(110246, Localizer.TextTableKey), New Vector3(0.0F, 0.0F, 0.0F), New Vector3(0.0F, 90.0F, 0.0F), 1.0, 1.0, -1, Nothing, -1.0, -1.0, True, BoneAttachment.CreateCall), Partner, 1000, -1.0, -1.0, True, AttachmentTracker.TrackCall)

                        ' With a Prop, the tracked attachment mirrors the head offset and the Prop
                        ' is scheduled for cleanup. In the SidePed case the attachment is created
                        ' on MainPed with zero offsets and 0.5, while the cleanup is scheduled on
                        ' SidePed.
                        If PedQuery.Exists(Prop, PedQuery.ExistsCall) Then
                            AttachmentTracker.Track(PropAttachment.Create(Prop, Localizer.GetString(110204, Localizer.TextTableKey), Localizer.GetString(110246, Localizer.TextTableKey), New Vector3(0.038F, 0.008F, 0.085F), New Vector3(180.0F, -90.0F, 140.0F), 1.0, 1.0, False, -1, Nothing, -1.0, -1.0, True, PropAttachment.CreateCall), Prop, 1000, -1.0, -1.0, True, AttachmentTracker.TrackCall)
                            EntityCleanup.Schedule(Prop, 10000, True, EntityCleanup.ScheduleCall)
                        ElseIf PedQuery.Exists(SidePed, PedQuery.ExistsCall) Then
                            AttachmentTracker.Track(PropAttachment.Create(MainPed, Localizer.GetString(110204, Localizer.TextTableKey), Localizer.GetString(110246, Localizer.TextTableKey), New Vector3(0.0F, 0.0F, 0.0F), New Vector3(0.0F, 0.0F, 0.0F), 0.5, 1.0, False, -1, Nothing, -1.0, -1.0, True, PropAttachment.CreateCall), MainPed, 1000, -1.0, -1.0, True, AttachmentTracker.TrackCall)
                            EntityCleanup.Schedule(SidePed, 10000, True, EntityCleanup.ScheduleCall)
                        End If

                        ' MainPed is always scheduled with 10000. IsComplete is set last, so it
                        ' becomes True only when every step above ran without throwing.
                        EntityCleanup.Schedule(MainPed, 10000, True, EntityCleanup.ScheduleCall)
                        IsComplete = True
                    End Sub
                End Class

                ''' <summary>
                ''' Body regions numbered 0 to 7, with fullBody as 0.
                ''' </summary>
                Public Enum TBodyPart
                    fullBody = 0
                    upper = 1
                    lower = 2
                    legs = 3
                    arms = 4
                    head = 5
                    torso = 6
                    pelvis = 7
                End Enum
            End Class
        End Class

        Partial Public Class EntityRegistry
            Private _owner As Document = Nothing
            ''' <summary>
            ''' Initial value is replaced by the constructor's entityName.
            ''' </summary>
            Public Name As String = Localizer.GetString(21496, Localizer.TextTableKey)
            Public Target As Object = Nothing
            Public Commands As New List(Of EntityRecord)
            Public Label As Object = Nothing
            ''' <summary>
            ''' Fallback category that SetTag restores whenever it is given an empty tag.
            ''' </summary>
            Private _defaultCategory As Object = Localizer.GetString(142, Localizer.TextTableKey)
            Private _defaultLabel As Object = ""
            Private _blips As New List(Of Document.DescriptionElement)

            ''' <summary>
            ''' The owned Document takes Name, readOnlyFlag and visible and stores defaultValue.
            ''' Label wraps handleName, which defaults to an empty string, with an empty second
            ''' argument.
            ''' </summary>
            Public Sub New(entityName As String, defaultValue As Document, Optional handleName As String = "", Optional readOnlyFlag As Boolean = False, Optional visible As Boolean = True)
                Name = entityName
                Label = New ScriptNamespace.ScriptHandle(handleName, "")
                _owner = New Document(Name, False, readOnlyFlag, visible)
                _owner.DefaultValue = defaultValue
            End Sub

            Public Sub SetTag(tag As String)
                _defaultCategory = tag
                ' Comparing with "" after CStr also matches a Nothing tag in VB, so both null and
                ' empty tags fall back to entry 142.
                If CStr(_defaultCategory) = "" Then
                    _defaultCategory = Localizer.GetString(142, Localizer.TextTableKey)
                End If
            End Sub
        End Class
    End Class
End Namespace
