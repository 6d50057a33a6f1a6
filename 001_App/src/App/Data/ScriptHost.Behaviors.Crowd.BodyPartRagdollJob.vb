' Two peds are paired inside a Crowd and driven through scripted ragdoll and attachment steps.
' ApplyBodyPartEffects reuses or spawns a second ped, links it to the job's Ped with the same
' native and helper calls on each side, and for fullBody also binds, attaches and adds mirrored
' bone effects. It then ragdolls both peds, adds a new BodyPartRagdollJob to the owner's Members
' and returns the second ped. PedEntry's constructor spawns MainPed from Partner's model plus a
' prop, sets up MainPed, and adds a pelvis job for Partner and a head job for MainPed.
' UpdateAttachment re-attaches the prop to MainPed and depends on the constructor having set both.
Imports GTA
Imports GTA.Math

Namespace App.Data
    Partial Public Class ScriptHost
        Partial Public Class Behaviors
            Partial Public Class Crowd

                Partial Friend Class BodyPartRagdollJob

                    ''' <summary>
                    ''' Does work only when BodyPart is 0 or pelvis; any other value returns Nothing
                    ''' before touching any entity. On success it returns the second ped (_ped), not
                    ''' this job's Ped, and registers a new job for it in the owner's Members.
                    ''' </summary>
                    Public Function ApplyBodyPartEffects(registerPeds As Boolean) As GTA.Ped
                        If Not (BodyPart = 0 OrElse BodyPart = TBodyPart.pelvis) Then
                            Return Nothing
                        End If

                        ' An existing _ped is reused; only a missing one is replaced by a spawn
                        ' using Ped's model at a point from AroundPlayer(15.0, 15.0, True).
                        ' Wait(0) yields once so the new entity can be checked.
                        If Not PedQuery.Exists(CType(_ped, GTA.Entity), PedQuery.ExistsTarget) Then
                            _ped = PedSpawner.Spawn(ModelLookup.GetModel(Ped, ModelLookup.GetModelTarget), PositionHelper.AroundPlayer(15.0, 15.0, True, PositionHelper.AroundPlayerTarget), PedSpawner.SpawnTarget)
                            DelayHelper.Wait(0, DelayHelper.WaitTarget)
                        End If

                        ' This second check catches a failed spawn: it returns Nothing before any
                        ' job is created or added, so a failed call leaves the owner unchanged.
                        If Not PedQuery.Exists(CType(_ped, GTA.Entity), PedQuery.ExistsTarget) Then
                            Return Nothing
                        End If

                        ' The new job wraps _ped and the same owner. It is added to Members only
                        ' at the end, after the fullBody branch may have set its BodyPart to
                        ' lower.
                        Dim job As New BodyPartRagdollJob(CType(_ped, GTA.Ped), CType(_owner, Crowd))
                        ' Same native call as in the PedEntry constructor, here with this job's
                        ' Ped first and _ped second.
                        GTA.Native.Function.Call(Of GTA.Ped)(CType(16812735942556757402UL, GTA.Native.Hash), New GTA.Native.InputArgument() {EntityRef.ToArgument(CType(Ped, GTA.Ped), EntityRef.ToArgumentTarget), EntityRef.ToArgument(CType(_ped, GTA.Ped), EntityRef.ToArgumentTarget)})
                        ' The next four calls apply the same helpers to _ped and then Ped, so both
                        ' sides of the pair get identical setup.
                        PedActions.Run(CType(_ped, GTA.Ped), PedActions.RunTarget)
                        PedActions.Run(CType(Ped, GTA.Ped), PedActions.RunTarget)
                        InteriorControl.Apply(_ped, True, InteriorControl.ApplyTarget)
                        InteriorControl.Apply(Ped, True, InteriorControl.ApplyTarget)
                        EntityPairs.Apply(CType(_ped, GTA.Entity), CType(Ped, GTA.Entity), False, EntityPairs.ApplyTarget)

                        ' Only a fullBody job attaches the pair. This job switches to upper and
                        ' the new one gets lower, so this job no longer reports fullBody and the
                        ' branch does not repeat for it.
                        If BodyPart = TBodyPart.fullBody Then
                            BodyPart = TBodyPart.upper
                            ' The two arms mirror each other. When inactive, _ped gets the binding
                            ' with 24816/56604 and Ped gets 0/57597, and Ped's effects use a Y
                            ' rotation of -90 while _ped's use +90. When active, the peds swap in
                            ' both the bindings and the rotations.
                            If Not IsActive Then
                                JobBinder.Bind(Me, ControlOps.Resolve(_ped, ControlOps.ResolveTarget), 24816, 56604, JobBinder.BindTarget)
                                JobBinder.Bind(Me, ControlOps.Resolve(Ped, ControlOps.ResolveTarget), 0, 57597, JobBinder.BindTarget)
                                ' Three effects are started per ped on bone 23553, each with its
                                ' own localized text pair. The middle one passes 2.0 where the
                                ' others pass 1.0 as their first scale argument.
                                BoneEffects.Start(CType(Ped, GTA.Entity), 23553, Localizer.GetText(110204, Localizer.TextTableKey), Localizer.GetText(110246, Localizer.TextTableKey), New Vector3(0F, 0F, 0F), New Vector3(0F, -90F, 0F), 1.0, 1.0, BoneEffects.StartTarget)
                                BoneEffects.Start(CType(Ped, GTA.Entity), 23553, Localizer.GetText(110274, Localizer.TextTableKey), Localizer.GetText(110300, Localizer.TextTableKey), New Vector3(0F, 0F, 0F), New Vector3(0F, -90F, 0F), 2.0, 1.0, BoneEffects.StartTarget)
                                BoneEffects.Start(CType(Ped, GTA.Entity), 23553, Localizer.GetText(110332, Localizer.TextTableKey), Localizer.GetText(48014, Localizer.TextTableKey), New Vector3(0F, 0F, 0F), New Vector3(0F, -90F, 0F), 1.0, 1.0, BoneEffects.StartTarget)
                                BoneEffects.Start(CType(_ped, GTA.Entity), 23553, Localizer.GetText(110204, Localizer.TextTableKey), Localizer.GetText(110246, Localizer.TextTableKey), New Vector3(0F, 0F, 0F), New Vector3(0F, 90F, 0F), 1.0, 1.0, BoneEffects.StartTarget)
                                BoneEffects.Start(CType(_ped, GTA.Entity), 23553, Localizer.GetText(110274, Localizer.TextTableKey), Localizer.GetText(110300, Localizer.TextTableKey), New Vector3(0F, 0F, 0F), New Vector3(0F, 90F, 0F), 2.0, 1.0, BoneEffects.StartTarget)
                                BoneEffects.Start(CType(_ped, GTA.Entity), 23553, Localizer.GetText(110332, Localizer.TextTableKey), Localizer.GetText(48014, Localizer.TextTableKey), New Vector3(0F, 0F, 0F), New Vector3(0F, 90F, 0F), 1.0, 1.0, BoneEffects.StartTarget)
                            Else
                                ' Mirror of the inactive arm: Ped now takes the 24816/56604
                                ' binding, and _ped takes the -90 rotation effects.
                                JobBinder.Bind(Me, ControlOps.Resolve(Ped, ControlOps.ResolveTarget), 24816, 56604, JobBinder.BindTarget)
                                JobBinder.Bind(Me, ControlOps.Resolve(_ped, ControlOps.ResolveTarget), 0, 57597, JobBinder.BindTarget)
                                BoneEffects.Start(CType(_ped, GTA.Entity), 23553, Localizer.GetText(110204, Localizer.TextTableKey), Localizer.GetText(110246, Localizer.TextTableKey), New Vector3(0F, 0F, 0F), New Vector3(0F, -90F, 0F), 1.0, 1.0, BoneEffects.StartTarget)
                                BoneEffects.Start(CType(_ped, GTA.Entity), 23553, Localizer.GetText(110274, Localizer.TextTableKey), Localizer.GetText(110300, Localizer.TextTableKey), New Vector3(0F, 0F, 0F), New Vector3(0F, -90F, 0F), 2.0, 1.0, BoneEffects.StartTarget)
                                BoneEffects.Start(CType(_ped, GTA.Entity), 23553, Localizer.GetText(110332, Localizer.TextTableKey), Localizer.GetText(48014, Localizer.TextTableKey), New Vector3(0F, 0F, 0F), New Vector3(0F, -90F, 0F), 1.0, 1.0, BoneEffects.StartTarget)
                                BoneEffects.Start(CType(Ped, GTA.Entity), 23553, Localizer.GetText(110204, Localizer.TextTableKey), Localizer.GetText(110246, Localizer.TextTableKey), New Vector3(0F, 0F, 0F), New Vector3(0F, 90F, 0F), 1.0, 1.0, BoneEffects.StartTarget)
                                BoneEffects.Start(CType(Ped, GTA.Entity), 23553, Localizer.GetText(110274, Localizer.TextTableKey), Localizer.GetText(110300, Localizer.TextTableKey), New Vector3(0F, 0F, 0F), New Vector3(0F, 90F, 0F), 2.0, 1.0, BoneEffects.StartTarget)
                                BoneEffects.Start(CType(Ped, GTA.Entity), 23553, Localizer.GetText(110332, Localizer.TextTableKey), Localizer.GetText(48014, Localizer.TextTableKey), New Vector3(0F, 0F, 0F), New Vector3(0F, 90F, 0F), 1.0, 1.0, BoneEffects.StartTarget)
                            End If
                            ' EntityPairs is applied again with the same arguments once the
                            ' bindings and effects exist, then _ped is attached to Ped at a zero
                            ' offset with a Z rotation of 180.
                            EntityPairs.Apply(CType(_ped, GTA.Entity), CType(Ped, GTA.Entity), False, EntityPairs.ApplyTarget)
                            AttachControl.Attach(_ped, CType(Ped, GTA.Entity), 0, New Vector3(0F, 0F, 0F), New Vector3(0F, 0F, 180F), AttachControl.AttachTarget)
                            ' The partner job is marked lower, so together with this job's upper
                            ' the pair covers both halves.
                            job.BodyPart = TBodyPart.lower
                        End If

                        ' The job is added to Members regardless of registerPeds; only the Peds
                        ' list below depends on that flag.
                        CType(_owner, Crowd).Members.Add(job)
                        ' Only _ped gets the setup step; Ped is left as it was.
                        PlayerSetter.Apply(_ped, PlayerSetter.SetupTarget)
                        ' Both peds ragdoll with identical arguments, including the value -666
                        ' cast to TRagdollType.
                        RagdollControl.Start(CType(_ped, GTA.Ped), -1, -1, CType(-666, ConfigHost.AnimationTasks.TRagdollType), True, True, False, RagdollControl.StartTarget)
                        RagdollControl.Start(CType(Ped, GTA.Ped), -1, -1, CType(-666, ConfigHost.AnimationTasks.TRagdollType), True, True, False, RagdollControl.StartTarget)
                        ' For each ped in turn, the hashed natives and the localized string
                        ' argument are applied once, then PedSettings with -1, then the same
                        ' native pair a second time.
                        NativeCaller.Invoke(CType(8823625181532992711UL, GTA.Native.Hash), New GTA.Native.InputArgument() {EntityRef.ToArgument(CType(_ped, GTA.Ped), EntityRef.ToArgumentTarget)}, NativeCaller.InvokeTarget)
                        NativeCaller.Invoke(CType(8823625181532992711UL, GTA.Native.Hash), New GTA.Native.InputArgument() {EntityRef.ToArgument(CType(Ped, GTA.Ped), EntityRef.ToArgumentTarget)}, NativeCaller.InvokeTarget)
                        NativeCaller.Invoke(CType(7818360706947881051UL, GTA.Native.Hash), New GTA.Native.InputArgument() {EntityRef.ToArgument(CType(_ped, GTA.Ped), EntityRef.ToArgumentTarget), InputArgs.FromString(Localizer.GetText(110374, Localizer.TextTableKey), InputArgs.FromStringTarget)}, NativeCaller.InvokeTarget)
                        NativeCaller.Invoke(CType(7818360706947881051UL, GTA.Native.Hash), New GTA.Native.InputArgument() {EntityRef.ToArgument(CType(Ped, GTA.Ped), EntityRef.ToArgumentTarget), InputArgs.FromString(Localizer.GetText(110374, Localizer.TextTableKey), InputArgs.FromStringTarget)}, NativeCaller.InvokeTarget)
                        PedSettings.Apply(_ped, -1, PedSettings.RagdollTarget)
                        PedSettings.Apply(Ped, -1, PedSettings.RagdollTarget)
                        NativeCaller.Invoke(CType(8823625181532992711UL, GTA.Native.Hash), New GTA.Native.InputArgument() {EntityRef.ToArgument(CType(_ped, GTA.Ped), EntityRef.ToArgumentTarget)}, NativeCaller.InvokeTarget)
                        NativeCaller.Invoke(CType(8823625181532992711UL, GTA.Native.Hash), New GTA.Native.InputArgument() {EntityRef.ToArgument(CType(Ped, GTA.Ped), EntityRef.ToArgumentTarget)}, NativeCaller.InvokeTarget)
                        NativeCaller.Invoke(CType(7818360706947881051UL, GTA.Native.Hash), New GTA.Native.InputArgument() {EntityRef.ToArgument(CType(_ped, GTA.Ped), EntityRef.ToArgumentTarget), InputArgs.FromString(Localizer.GetText(110374, Localizer.TextTableKey), InputArgs.FromStringTarget)}, NativeCaller.InvokeTarget)
                        NativeCaller.Invoke(CType(7818360706947881051UL, GTA.Native.Hash), New GTA.Native.InputArgument() {EntityRef.ToArgument(CType(Ped, GTA.Ped), EntityRef.ToArgumentTarget), InputArgs.FromString(Localizer.GetText(110374, Localizer.TextTableKey), InputArgs.FromStringTarget)}, NativeCaller.InvokeTarget)
                        ' Both peds get a 10000 timer through EntityTimers, the same value used
                        ' for the prop in PedEntry.
                        EntityTimers.Apply(CType(_ped, GTA.Entity), 10000, True, EntityTimers.ApplyTarget)
                        EntityTimers.Apply(CType(Ped, GTA.Entity), 10000, True, EntityTimers.ApplyTarget)

                        ' With registerPeds False, the peds are not added to the owner's Peds
                        ' list, although the job is still in Members.
                        If registerPeds Then
                            CType(_owner, Crowd).Peds.Add(CType(_ped, GTA.Ped))
                            CType(_owner, Crowd).Peds.Add(CType(Ped, GTA.Ped))
                        End If

                        Return CType(_ped, GTA.Ped)
                    End Function
                End Class

                Partial Public Class PedEntry
                    ''' <summary>
                    ''' Holds the owning Crowd as Object; every use casts it back to Crowd before
                    ''' touching Members.
                    ''' </summary>
                    Private _groupHandle As Object
                    ''' <summary>
                    ''' Becomes True only on the last lines of the constructor, so any early return
                    ''' leaves it False.
                    ''' </summary>
                    Private _hasTarget As Boolean = False
                    ''' <summary>
                    ''' Stamped from GameClock after every setup step succeeds; an early return
                    ''' leaves it at its default DateTime.
                    ''' </summary>
                    Private _startTime As DateTime
                    Public IsComplete As Boolean = False
                    Public Interrupted As Boolean = False
                    ''' <summary>
                    ''' Vector3 is a structure, so Nothing gives the zero vector for Position and
                    ''' Rotation until something assigns them.
                    ''' </summary>
                    Public Position As Vector3 = Nothing
                    Public Rotation As Vector3 = Nothing

                    ''' <summary>
                    ''' Setup runs in a fixed order: spawn MainPed, create the prop, attach and
                    ''' style MainPed, then add the two jobs. Either existence check can stop it
                    ''' midway, leaving the jobs unadded and the later fields at their defaults.
                    ''' </summary>
                    Public Sub New(partnerPed As GTA.Ped, owner As Crowd)
                        Partner = partnerPed
                        _groupHandle = owner
                        ' The model is requested before the spawn, and MainPed spawns from
                        ' AroundPlayer(50.0, 15.0, True), farther out than the prop's (15.0, 15.0,
                        ' True).
                        ModelLoader.Request(ModelLookup.GetModel(Partner, ModelLookup.GetModelTarget), ModelLoader.RequestTarget)
                        MainPed = PedSpawner.Spawn(ModelLookup.GetModel(Partner, ModelLookup.GetModelTarget), PositionHelper.AroundPlayer(50.0, 15.0, True, PositionHelper.AroundPlayerTarget), PedSpawner.SpawnTarget)
                        DelayHelper.Wait(0, DelayHelper.WaitTarget)
                        ' If MainPed failed to spawn, the constructor stops here, leaving Prop
                        ' unset and no jobs added.
                        If Not PedQuery.Exists(CType(MainPed, GTA.Entity), PedQuery.ExistsTarget) Then
                            Return
                        End If

                        ' VehicleFlags is turned off before setup and back on near the end, so
                        ' MainPed is set up with it off.
                        VehicleFlags.Apply(MainPed, False, VehicleFlags.ApplyTarget)
                        PedSettings.Apply(MainPed, 0, PedSettings.SpawnTarget)
                        ' Same native call as in ApplyBodyPartEffects, with Partner first and
                        ' MainPed second.
                        GTA.Native.Function.Call(Of GTA.Ped)(CType(16812735942556757402UL, GTA.Native.Hash), New GTA.Native.InputArgument() {EntityRef.ToArgument(CType(Partner, GTA.Ped), EntityRef.ToArgumentTarget), EntityRef.ToArgument(CType(MainPed, GTA.Ped), EntityRef.ToArgumentTarget)})
                        NativeCaller.Invoke(CType(12223926206249021672UL, GTA.Native.Hash), New GTA.Native.InputArgument() {EntityRef.ToArgument(CType(MainPed, GTA.Ped), EntityRef.ToArgumentTarget), BoolArgs.FromBoolean(True, BoolArgs.FromBooleanTarget)}, NativeCaller.InvokeTarget)

                        Dim propModel As New GTA.Model(780047980)
                        ModelLoader.Request(propModel, ModelLoader.RequestTarget)
                        Prop = PropSpawner.Create(propModel, PositionHelper.AroundPlayer(15.0, 15.0, True, PositionHelper.AroundPlayerTarget), False, False, PropSpawner.CreateTarget)
                        DelayHelper.Wait(0, DelayHelper.WaitTarget)
                        ' If the prop is missing, MainPed is passed to the release path and the
                        ' constructor stops, but MainPed stays assigned.
                        If Not PedQuery.Exists(CType(Prop, GTA.Entity), PedQuery.ExistsTarget) Then
                            PlayerSetter.Apply(MainPed, PlayerSetter.ReleaseTarget)
                            Return
                        End If

                        EntityTimers.Apply(CType(Prop, GTA.Entity), 10000, True, EntityTimers.ApplyTarget)
                        ' MainPed is attached to Partner using the ArgumentFlags offset vector
                        ' scaled by 2.0 and the ArgumentFlags rotation vector as given.
                        AttachControl.Attach(MainPed, CType(Partner, GTA.Entity), 0, VectorMath.Scale(ArgumentFlags.GetVector(ArgumentFlags.OffsetSource), 2.0F, VectorMath.ScaleTarget), ArgumentFlags.GetVector(ArgumentFlags.RotationSource), AttachControl.AttachTarget)
                        PlayerSetter.Apply(MainPed, PlayerSetter.SetupTarget)
                        ' Five clipsets are applied in sequence to MainPed, each with 1.0, 1.0.
                        ClipsetControl.Apply(CType(MainPed, GTA.Ped), Localizer.GetText(110394, Localizer.TextTableKey), 1.0, 1.0, ClipsetControl.ApplyTarget)
                        ClipsetControl.Apply(CType(MainPed, GTA.Ped), Localizer.GetText(73304, Localizer.TextTableKey), 1.0, 1.0, ClipsetControl.ApplyTarget)
                        ClipsetControl.Apply(CType(MainPed, GTA.Ped), Localizer.GetText(73410, Localizer.TextTableKey), 1.0, 1.0, ClipsetControl.ApplyTarget)
                        ClipsetControl.Apply(CType(MainPed, GTA.Ped), Localizer.GetText(73278, Localizer.TextTableKey), 1.0, 1.0, ClipsetControl.ApplyTarget)
                        ClipsetControl.Apply(CType(MainPed, GTA.Ped), Localizer.GetText(73342, Localizer.TextTableKey), 1.0, 1.0, ClipsetControl.ApplyTarget)

                        ' A grid of the same native with type argument 1. y starts at 0 and steps
                        ' by 0.05, x starts at 0.3 and steps by 0.04, and every other argument
                        ' stays fixed. The steps are Double, so whether the end values 0.2 and 0.7
                        ' are hit depends on rounding.
                        For yValue As Double = 0.0 To 0.2 Step 0.05
                            For xValue As Double = 0.3 To 0.7 Step 0.04
                                NativeCaller.Invoke(CType(17225521098971257615UL, GTA.Native.Hash), New GTA.Native.InputArgument() {EntityRef.ToArgument(CType(MainPed, GTA.Ped), EntityRef.ToArgumentTarget), IntArgs.FromInteger(1, IntArgs.FromIntegerTarget), FloatArgs.FromDouble(xValue, FloatArgs.FromDoubleTarget), FloatArgs.FromDouble(yValue, FloatArgs.FromDoubleTarget), FloatArgs.FromDouble(279.33099365234375, FloatArgs.FromDoubleTarget), FloatArgs.FromDouble(1.0, FloatArgs.FromDoubleTarget), IntArgs.FromInteger(6, IntArgs.FromIntegerTarget), FloatArgs.FromDouble(0.0, FloatArgs.FromDoubleTarget), InputArgs.FromString(Localizer.GetText(110434, Localizer.TextTableKey), InputArgs.FromStringTarget)}, NativeCaller.InvokeTarget)
                            Next
                        Next

                        ' A second grid with type argument 0. Height steps down from 1.0 by 0.05
                        ' toward 0.8, and x is 0.73 plus an offset stepping by 0.03 from -0.13.
                        ' The first x is 0.60, and the last offset within 0.13 is 0.11, giving an
                        ' x of 0.84.
                        For heightValue As Double = 1.0 To 0.8 Step -0.05
                            For offsetValue As Double = -0.13 To 0.13 Step 0.03
                                NativeCaller.Invoke(CType(17225521098971257615UL, GTA.Native.Hash), New GTA.Native.InputArgument() {EntityRef.ToArgument(CType(MainPed, GTA.Ped), EntityRef.ToArgumentTarget), IntArgs.FromInteger(0, IntArgs.FromIntegerTarget), FloatArgs.FromDouble(0.73 + offsetValue, FloatArgs.FromDoubleTarget), FloatArgs.FromDouble(heightValue, FloatArgs.FromDoubleTarget), FloatArgs.FromDouble(279.33099365234375, FloatArgs.FromDoubleTarget), FloatArgs.FromDouble(1.0, FloatArgs.FromDoubleTarget), IntArgs.FromInteger(6, IntArgs.FromIntegerTarget), FloatArgs.FromDouble(0.0, FloatArgs.FromDoubleTarget), InputArgs.FromString(Localizer.GetText(110434, Localizer.TextTableKey), InputArgs.FromStringTarget)}, NativeCaller.InvokeTarget)
                            Next
                        Next

                        EntryBinder.Apply(Me, EntryBinder.ApplyTarget)
                        ' MainPed gets the torso variation (2, 0, 0) only when its model hash
                        ' equals that of the model named by localized text 40562.
                        If ModelHash.GetHash(ModelLookup.GetModel(MainPed, ModelLookup.GetModelTarget), ModelHash.GetHashTarget) = ModelHash.GetHash(New GTA.Model(Localizer.GetText(40562, Localizer.TextTableKey)), ModelHash.GetHashTarget) Then
                            PedComponents.SetVariation(CType(MainPed, GTA.Ped), ConfigHost.AnimationTasks.pedDrawableID.Torso, 2, 0, 0, PedComponents.SetVariationTarget)
                        End If
                        BlipControl.Apply(BlipLookup.GetBlip(MainPed, BlipLookup.GetBlipTarget), BlipControl.ApplyTarget)
                        ' The animation flags come from the integer 10 cast to animFlags, and the
                        ' empty string fills one of the unused text arguments.
                        AnimationPlayer.Play(CType(MainPed, GTA.Ped), Localizer.GetText(110460, Localizer.TextTableKey), Localizer.GetText(39108, Localizer.TextTableKey), 20.0, CType(10, ConfigHost.AnimationTasks.animFlags), False, 1.0, 0.5, True, "", -8.0, -1, AnimationPlayer.PlayTarget)
                        VehicleFlags.Apply(MainPed, True, VehicleFlags.ApplyTarget)
                        PedRelations.Apply(MainPed, PedRelations.ApplyTarget)

                        ' Two jobs are added to the owner. Partner's uses pelvis, one of the two
                        ' values the guard in ApplyBodyPartEffects accepts, and MainPed's uses
                        ' head.
                        Dim job As New BodyPartRagdollJob(CType(Partner, GTA.Ped), CType(_groupHandle, Crowd))
                        job.BodyPart = TBodyPart.pelvis
                        CType(_groupHandle, Crowd).Members.Add(job)
                        job = New BodyPartRagdollJob(CType(MainPed, GTA.Ped), CType(_groupHandle, Crowd))
                        job.BodyPart = TBodyPart.head
                        CType(_groupHandle, Crowd).Members.Add(job)

                        ' Partner gets two effects on bone 24818, reusing the text pairs from the
                        ' second and third effects in ApplyBodyPartEffects, both with a Y rotation
                        ' of +90.
                        BoneEffects.Start(CType(Partner, GTA.Entity), 24818, Localizer.GetText(110274, Localizer.TextTableKey), Localizer.GetText(110300, Localizer.TextTableKey), New Vector3(0F, 0F, 0F), New Vector3(0F, 90F, 0F), 1.0, 1.0, BoneEffects.StartTarget)
                        BoneEffects.Start(CType(Partner, GTA.Entity), 24818, Localizer.GetText(110332, Localizer.TextTableKey), Localizer.GetText(48014, Localizer.TextTableKey), New Vector3(0F, 0F, 0F), New Vector3(0F, 90F, 0F), 1.0, 1.0, BoneEffects.StartTarget)
                        _hasTarget = True
                        _startTime = GameClock.GetNow(GameClock.NowTarget)
                    End Sub

                    ''' <summary>
                    ''' Re-attaches Prop to the MainPed bone looked up from 31086 at offset (0.058,
                    ''' -0.12, 0.012). Nothing happens if either entity is missing, for example
                    ''' after the constructor stopped early.
                    ''' </summary>
                    Public Sub UpdateAttachment()
                        If Not PedQuery.Exists(CType(MainPed, GTA.Entity), PedQuery.ExistsTarget) OrElse Not PedQuery.Exists(CType(Prop, GTA.Entity), PedQuery.ExistsTarget) Then
                            Return
                        End If
                        BoneAttach.Attach(CType(MainPed, GTA.Entity), CType(Prop, GTA.Entity), BoneLookup.GetIndex(MainPed, CType(31086, GTA.Bone), BoneLookup.GetIndexTarget), 0, New Vector3(0.058F, -0.12F, 0.012F), New Vector3(0F, 0F, 0F), False, False, False, False, True, False, BoneAttach.AttachTarget)
                    End Sub
                End Class

            End Class
        End Class
    End Class
End Namespace
