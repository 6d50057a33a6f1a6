' Splits a ped into linked pieces by spawning a second ped of the same model, attaching the two
' together and registering the result with the owning OutfitState. PartAttacher.AttachBodyPart
' creates or reuses SecondaryPed, links and bone-attaches both peds, ragdolls them, schedules them
' on EntityTimer and adds a new PartAttacher to the owner's _pedEntries. PartSequencer's
' constructor spawns a target ped and a prop, attaches the target to the source, and registers a
' pelvis entry for the source and a head entry for the target. UpdateAttachment then keeps the
' prop on the target's head. Each spawn is followed by Script.Wait(0) before its existence check.
Imports GTA
Imports GTA.Math
Imports GTA.Native

Namespace Scripts
    Partial Public Class Document

        Partial Public Class DismembermentTracker

            Partial Public Class OutfitState

                Partial Friend Class PartAttacher

                    ''' <summary>
                    ''' The ped being split; its model is reused for the spawned twin.
                    ''' </summary>
                    Public PrimaryPed As Ped
                    ''' <summary>
                    ''' Shared OutfitState whose _pedEntries and _matchedPeds lists receive the new
                    ''' entries and peds.
                    ''' </summary>
                    Private Owner As OutfitState
                    ''' <summary>
                    ''' The twin ped; an existing one is reused instead of spawning another.
                    ''' </summary>
                    Public SecondaryPed As Ped

                    ''' <summary>
                    ''' Returns the twin ped, or Nothing when BodyPart is not eligible or the spawn
                    ''' failed; TrackPeds decides whether both peds also go into the owner's
                    ''' _matchedPeds.
                    ''' </summary>
                    Public Function AttachBodyPart(ByVal TrackPeds As Boolean) As Ped
                        ' Only an unset BodyPart (0) or pelvis can be split; entries marked head
                        ' by PartSequencer fall through to the final Return Nothing.
                        If BodyPart = 0 OrElse BodyPart = TBodyPart.pelvis Then
                            If Not Entity.Exists(SecondaryPed) Then
                                ' Spawns the twin with PrimaryPed's model at a position chosen by
                                ' SpawnHelper, then yields a frame so the new ped exists before
                                ' the check below.
                                SecondaryPed = World.CreatePed(PrimaryPed.Model, SpawnHelper.FindPosition(15.0, 15.0, True))
                                Script.Wait(0)
                            End If
                            If Entity.Exists(SecondaryPed) Then
                                ' The entry for the twin is created now but only gets its BodyPart
                                ' set in the fullBody branch; it is added to _pedEntries either
                                ' way.
                                Dim NewAttacher As New PartAttacher(SecondaryPed, Owner)
                                [Function].Call(Of Ped)(CType(16812735942556757402UL, Hash), PrimaryPed, SecondaryPed)
                                PedSetup.Prepare(SecondaryPed)
                                PedSetup.Prepare(PrimaryPed)
                                InteriorControl.SetEnabled(SecondaryPed, True)
                                InteriorControl.SetEnabled(PrimaryPed, True)
                                EntityLinker.Link(SecondaryPed, PrimaryPed, False)
                                ' Full-body split: this attacher becomes upper and the twin's
                                ' entry becomes lower, so neither matches the check at the top on
                                ' a later call.
                                If BodyPart = TBodyPart.fullBody Then
                                    BodyPart = TBodyPart.upper
                                    ' IsFlagged swaps roles: which ped gets the 24816/56604 bone
                                    ' pair and which gets 0/57597, and which gets the -90 versus
                                    ' +90 Y rotation on bone 23553.
                                    If Not IsFlagged Then
                                        AttachBones(ControlOps.GetValue(SecondaryPed), 24816, 56604)
                                        AttachBones(ControlOps.GetValue(PrimaryPed), 0, 57597)
                                        ' Bone 23553 gets three plays in turn with 1.0, 2.0 and
                                        ' 1.0 in the seventh argument; the twin below gets the
                                        ' same sequence with the rotation mirrored.
                                        BoneAnimator.Play(PrimaryPed, 23553, "", "", New Vector3(0, 0, 0), New Vector3(0, -90, 0), 1.0, 1.0)
                                        BoneAnimator.Play(PrimaryPed, 23553, "", "", New Vector3(0, 0, 0), New Vector3(0, -90, 0), 2.0, 1.0)
                                        BoneAnimator.Play(PrimaryPed, 23553, "", "", New Vector3(0, 0, 0), New Vector3(0, -90, 0), 1.0, 1.0)
                                        BoneAnimator.Play(SecondaryPed, 23553, "", "", New Vector3(0, 0, 0), New Vector3(0, 90, 0), 1.0, 1.0)
                                        BoneAnimator.Play(SecondaryPed, 23553, "", "", New Vector3(0, 0, 0), New Vector3(0, 90, 0), 2.0, 1.0)
                                        BoneAnimator.Play(SecondaryPed, 23553, "", "", New Vector3(0, 0, 0), New Vector3(0, 90, 0), 1.0, 1.0)
                                    Else
                                        AttachBones(ControlOps.GetValue(PrimaryPed), 24816, 56604)
                                        AttachBones(ControlOps.GetValue(SecondaryPed), 0, 57597)
                                        BoneAnimator.Play(SecondaryPed, 23553, "", "", New Vector3(0, 0, 0), New Vector3(0, -90, 0), 1.0, 1.0)
                                        BoneAnimator.Play(SecondaryPed, 23553, "", "", New Vector3(0, 0, 0), New Vector3(0, -90, 0), 2.0, 1.0)
                                        BoneAnimator.Play(SecondaryPed, 23553, "", "", New Vector3(0, 0, 0), New Vector3(0, -90, 0), 1.0, 1.0)
                                        BoneAnimator.Play(PrimaryPed, 23553, "", "", New Vector3(0, 0, 0), New Vector3(0, 90, 0), 1.0, 1.0)
                                        BoneAnimator.Play(PrimaryPed, 23553, "", "", New Vector3(0, 0, 0), New Vector3(0, 90, 0), 2.0, 1.0)
                                        BoneAnimator.Play(PrimaryPed, 23553, "", "", New Vector3(0, 0, 0), New Vector3(0, 90, 0), 1.0, 1.0)
                                    End If
                                    ' Links the peds again after the bone setup, then attaches the
                                    ' twin to PrimaryPed with a 180 degree Z rotation, so the two
                                    ' halves face opposite ways.
                                    EntityLinker.Link(SecondaryPed, PrimaryPed, False)
                                    SecondaryPed.AttachTo(PrimaryPed, 0, New Vector3(0, 0, 0), New Vector3(0, 0, 180))
                                    NewAttacher.BodyPart = TBodyPart.lower
                                End If
                                ' Registers the twin's attacher with the owner, whether or not the
                                ' fullBody branch ran.
                                Owner._pedEntries.Add(NewAttacher)
                                PlayerSetter.Apply(SecondaryPed)
                                ' Both peds are ragdolled with identical arguments; -666 is cast
                                ' straight into the TRagdollType enum.
                                RagdollHelper.Start(SecondaryPed, -1, -1, CType(-666, ConfigHost.AnimationTasks.TRagdollType), True, True, False)
                                RagdollHelper.Start(PrimaryPed, -1, -1, CType(-666, ConfigHost.AnimationTasks.TRagdollType), True, True, False)
                                ' Speech stop, the native call with an empty string, and the
                                ' primary value of -1 are applied to the twin first and then to
                                ' PrimaryPed; the stop and native calls then run a second time in
                                ' the same order.
                                [Function].Call(Hash.STOP_CURRENT_PLAYING_AMBIENT_SPEECH, SecondaryPed)
                                [Function].Call(Hash.STOP_CURRENT_PLAYING_AMBIENT_SPEECH, PrimaryPed)
                                [Function].Call(CType(7818360706947881051UL, Hash), SecondaryPed, "")
                                [Function].Call(CType(7818360706947881051UL, Hash), PrimaryPed, "")
                                EntityValues.SetPrimaryValue(SecondaryPed, -1)
                                EntityValues.SetPrimaryValue(PrimaryPed, -1)
                                [Function].Call(Hash.STOP_CURRENT_PLAYING_AMBIENT_SPEECH, SecondaryPed)
                                [Function].Call(Hash.STOP_CURRENT_PLAYING_AMBIENT_SPEECH, PrimaryPed)
                                [Function].Call(CType(7818360706947881051UL, Hash), SecondaryPed, "")
                                [Function].Call(CType(7818360706947881051UL, Hash), PrimaryPed, "")
                                ' Both peds are scheduled with the same 10000 delay and True flag.
                                EntityTimer.Schedule(SecondaryPed, 10000, True)
                                EntityTimer.Schedule(PrimaryPed, 10000, True)
                                ' With TrackPeds the twin goes into _matchedPeds before
                                ' PrimaryPed.
                                If TrackPeds Then
                                    Owner._matchedPeds.Add(SecondaryPed)
                                    Owner._matchedPeds.Add(PrimaryPed)
                                End If
                                Return SecondaryPed
                            Else
                                ' Spawn failed: nothing is registered and no state on PrimaryPed
                                ' has been changed.
                                Return Nothing
                            End If
                        Else
                            Return Nothing
                        End If
                    End Function

                End Class

                Partial Public Class PartSequencer

                    ''' <summary>
                    ''' Owner state that receives the two PartAttacher entries built in the
                    ''' constructor.
                    ''' </summary>
                    Private _owner As OutfitState
                    Public SourcePed As Ped = Nothing
                    Public TargetPed As Ped = Nothing
                    Public PropEntity As Prop = Nothing
                    ''' <summary>
                    ''' Set, along with StartTime, only at the end of the constructor, and only when
                    ''' both the target ped and the prop were created.
                    ''' </summary>
                    Private IsActive As Boolean = False
                    Private StartTime As DateTime
                    Public IsReady As Boolean = False
                    Public PendingState As Object = Nothing
                    Public IsFading As Boolean = False
                    ''' <summary>
                    ''' Nothing on a Vector3 structure yields the zero vector, so Offset and
                    ''' Rotation start at (0,0,0).
                    ''' </summary>
                    Public Offset As Vector3 = Nothing
                    Public Rotation As Vector3 = Nothing

                    ''' <summary>
                    ''' Builds the target ped and prop and, only when both spawns succeed, attaches,
                    ''' damages, animates and registers them; otherwise IsActive stays False.
                    ''' </summary>
                    Public Sub New(ByVal BasePed As Ped, ByVal ParentState As OutfitState)
                        SourcePed = BasePed
                        _owner = ParentState
                        Dim ModelToLoad As Model = SourcePed.Model
                        ' Requests the source model before spawning a copy of it at a position
                        ' SpawnHelper finds, with 50.0 as its first argument.
                        ModelToLoad.Request()
                        TargetPed = World.CreatePed(SourcePed.Model, SpawnHelper.FindPosition(50.0, 15.0, True))
                        Script.Wait(0)
                        If Entity.Exists(TargetPed) Then
                            ' The flag is cleared here and set back to True near the end, around
                            ' the attachment and damage setup.
                            VehicleFlags.SetFlag(TargetPed, False)
                            EntityValues.SetSecondaryValue(TargetPed, 0)
                            [Function].Call(Of Ped)(CType(16812735942556757402UL, Hash), SourcePed, TargetPed)
                            [Function].Call(Hash.DISABLE_PED_PAIN_AUDIO, TargetPed, True)
                            Dim PropModel As New Model(780047980)
                            PropModel.Request()
                            PropEntity = World.CreateProp(PropModel, SpawnHelper.FindPosition(15.0, 15.0, True), False, False)
                            Script.Wait(0)
                            ' If the prop did not spawn, the target is released and the sequencer
                            ' is left inactive, though TargetPed still refers to it.
                            If Not Entity.Exists(PropEntity) Then
                                PlayerSetter.Release(TargetPed)
                            Else
                                EntityTimer.Schedule(PropEntity, 10000, True)
                                ' Attaches the target to the source at twice the offset from
                                ' ArgumentFlags, with its rotation.
                                TargetPed.AttachTo(SourcePed, 0, ArgumentFlags.GetOffset() * 2.0F, ArgumentFlags.GetRotation())
                                PlayerSetter.Apply(TargetPed)
                                ' The same damage pack is applied five times in a row.
                                DamagePacks.Apply(TargetPed, "", 1.0, 1.0)
                                DamagePacks.Apply(TargetPed, "", 1.0, 1.0)
                                DamagePacks.Apply(TargetPed, "", 1.0, 1.0)
                                DamagePacks.Apply(TargetPed, "", 1.0, 1.0)
                                DamagePacks.Apply(TargetPed, "", 1.0, 1.0)
                                ' Grid of native calls on zone 1: Y from 0.0 to 0.2 in steps of
                                ' 0.05 (five rows) by X from 0.3 to 0.7 in steps of 0.04 (up to
                                ' eleven columns; Double rounding can drop the last step).
                                For OffsetY As Double = 0.0 To 0.2 Step 0.05
                                    For OffsetX As Double = 0.3 To 0.7 Step 0.04
                                        [Function].Call(CType(17225521098971257615UL, Hash), TargetPed, 1, OffsetX, OffsetY, 279.33099365234375, 1.0, 6, 0.0, "")
                                    Next
                                Next
                                ' Second grid on zone 0: Height runs down from 1.0 to 0.8 by 0.05,
                                ' and X is 0.73 plus Shift from -0.13 to 0.11 by 0.03, so X spans
                                ' about 0.60 to 0.84.
                                For Height As Double = 1.0 To 0.8 Step -0.05
                                    For Shift As Double = -0.13 To 0.13 Step 0.03
                                        [Function].Call(CType(17225521098971257615UL, Hash), TargetPed, 0, 0.73 + Shift, Height, 279.33099365234375, 1.0, 6, 0.0, "")
                                    Next
                                Next
                                RefreshState()
                                ModelToLoad = TargetPed.Model
                                If ModelToLoad.Hash = New Model("").Hash Then
                                    OutfitHelper.SetComponent(TargetPed, ConfigHost.AnimationTasks.pedDrawableID.Torso, 2, 0, 0)
                                End If
                                ' Removes the blip that BlipLookup finds for the new target.
                                BlipControl.Remove(BlipLookup.GetBlip(TargetPed))
                                AnimationPlayer.Play(TargetPed, "", "", 20.0, CType(10, ConfigHost.AnimationTasks.animFlags), False, 1.0, 0.5, True, "", -8.0, -1)
                                VehicleFlags.SetFlag(TargetPed, True)
                                PedHelper.Finish(TargetPed)
                                ' The source is registered as pelvis, which makes it eligible for
                                ' a later PartAttacher.AttachBodyPart split; the target is
                                ' registered as head, which is not.
                                Dim NewAttacher As New PartAttacher(SourcePed, _owner)
                                NewAttacher.BodyPart = TBodyPart.pelvis
                                _owner._pedEntries.Add(NewAttacher)
                                NewAttacher = New PartAttacher(TargetPed, _owner)
                                NewAttacher.BodyPart = TBodyPart.head
                                _owner._pedEntries.Add(NewAttacher)
                                ' Bone 24818 on the source is played twice with the same +90 Y
                                ' rotation.
                                BoneAnimator.Play(SourcePed, 24818, "", "", New Vector3(0, 0, 0), New Vector3(0, 90, 0), 1.0, 1.0)
                                BoneAnimator.Play(SourcePed, 24818, "", "", New Vector3(0, 0, 0), New Vector3(0, 90, 0), 1.0, 1.0)
                                ' StartTime records when the sequence became active, using local
                                ' time from Now.
                                IsActive = True
                                StartTime = Now
                            End If
                        End If
                    End Sub

                    ''' <summary>
                    ''' Called repeatedly to reassert the prop on the target's head bone at a fixed
                    ''' offset; does nothing if either entity no longer exists.
                    ''' </summary>
                    Public Sub UpdateAttachment()
                        If Not Entity.Exists(TargetPed) OrElse Not Entity.Exists(PropEntity) Then
                            Return
                        End If
                        EntityAttacher.Attach(TargetPed, PropEntity, TargetPed.GetBoneIndex(Bone.SKEL_Head), 0, New Vector3(0.058F, -0.12F, 0.012F), New Vector3(0, 0, 0), False, False, False, False, True, False)
                    End Sub

                End Class

            End Class
        End Class
    End Class
End Namespace
