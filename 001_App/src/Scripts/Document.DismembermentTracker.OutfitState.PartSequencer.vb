' Stages and runs a paired-ped sequence in which a source ped, a target ped and an optional prop
' or fallback entity are tied together. SetupPeds halts and links the peds, attaches the prop (or
' else PendingState) to the source's head, then starts a ragdoll, particles and timers, and sets
' IsReady last. RunScriptedSequence is the per-call update: it keeps the target's animation going,
' locks the entities, and checks elapsed time against StartTime. RunSafetyChecks and KillPeds act
' on the same TargetPed, PendingState and PropEntity fields. The shared PendingApplier backs the
' two static accessors.
Namespace Scripts
	Partial Public Class Document
		Partial Public Class DismembermentTracker
			Partial Public Class OutfitState

				Partial Public Class PartSequencer
					''' <summary>
					''' Shared by every PartSequencer, so HasNoInstance and GetInstance see one
					''' value for the whole class.
					''' </summary>
					Private Shared PendingApplier As Object


					''' <summary>
					''' Each entity is handled in its own Try, so a failure on one is logged and
					''' reported and the remaining entities are still released.
					''' </summary>
					Public Sub RunSafetyChecks()
						Try
							' Peds of the model resolved through ModelHashes are left alone, and
							' any other existing target is released.
							If PedQuery.Exists(CType(Me.TargetPed, GTA.Entity), PedQuery.ExistsTarget) AndAlso Not EntityMatcher.IsModel(CType(Me.TargetPed, GTA.Entity), ModelFactory.Create(ModelHashes.Resolve(ModelHashes.ResolveTarget), ModelFactory.CreateTarget), EntityMatcher.IsModelTarget) Then
								PlayerSetter.Apply(Me.TargetPed, PlayerSetter.ReleaseAction)
							End If
						Catch ex As Exception
							ExceptionLogger.Log(ex, ExceptionLogger.LogTarget)
							ErrorReporter.Report(ErrorReporter.ReportTarget)
						End Try
						Try
							If PedQuery.Exists(CType(Me.PendingState, GTA.Entity), PedQuery.ExistsTarget) AndAlso Not EntityMatcher.IsModel(CType(Me.PendingState, GTA.Entity), ModelFactory.Create(ModelHashes.Resolve(ModelHashes.ResolveTarget), ModelFactory.CreateTarget), EntityMatcher.IsModelTarget) Then
								PlayerSetter.Apply(Me.PendingState, PlayerSetter.ReleaseAction)
							End If
						Catch ex As Exception
							ExceptionLogger.Log(ex, ExceptionLogger.LogTarget)
							ErrorReporter.Report(ErrorReporter.ReportTarget)
						End Try
						Try
							' The prop gets only an existence check and no model filter before it
							' is released.
							If PedQuery.Exists(CType(Me.PropEntity, GTA.Entity), PedQuery.ExistsTarget) Then
								PlayerSetter.Apply(Me.PropEntity, PlayerSetter.ReleaseAction)
							End If
						Catch ex As Exception
							ExceptionLogger.Log(ex, ExceptionLogger.LogTarget)
							ErrorReporter.Report(ErrorReporter.ReportTarget)
						End Try
					End Sub


					''' <summary>
					''' Applies the entity blip action to the target and the pending entity when
					''' each exists, and leaves the prop untouched.
					''' </summary>
					Public Sub KillPeds()
						If PedQuery.Exists(CType(Me.TargetPed, GTA.Entity), PedQuery.ExistsTarget) Then
							BlipControl.Apply(Me.TargetPed, BlipControl.EntityAction)
						End If
						If PedQuery.Exists(CType(Me.PendingState, GTA.Entity), PedQuery.ExistsTarget) Then
							BlipControl.Apply(Me.PendingState, BlipControl.EntityAction)
						End If
					End Sub


					''' <summary>
					''' Nothing happens when the target no longer exists; every later step assumes a
					''' live TargetPed.
					''' </summary>
					Public Sub RunScriptedSequence()
						If Not PedQuery.Exists(CType(Me.TargetPed, GTA.Entity), PedQuery.ExistsTarget) Then
							Exit Sub
						End If
						' The prop takes precedence, and PendingState is used only when no prop
						' exists, the same order SetupPeds follows.
						If PedQuery.Exists(CType(Me.PropEntity, GTA.Entity), PedQuery.ExistsTarget) Then
							If ModelChecks.Check(Me.PropEntity, ModelChecks.StateCheck) Then
								VehicleFlags.SetFlag(Me.PropEntity, False, VehicleFlags.HoldFlag)
							End If
							TimedEffects.Apply(Me.PropEntity, 0, TimedEffects.ResetTarget)
						ElseIf PedQuery.Exists(CType(Me.PendingState, GTA.Entity), PedQuery.ExistsTarget) Then
							If ModelChecks.Check(Me.PendingState, ModelChecks.StateCheck) Then
								VehicleFlags.SetFlag(Me.PendingState, False, VehicleFlags.HoldFlag)
							End If
							TimedEffects.Apply(Me.PendingState, 0, TimedEffects.ResetTarget)
						End If
						If Not ModelChecks.Check(Me.TargetPed, ModelChecks.StateCheck) Then
							VehicleFlags.SetFlag(Me.TargetPed, True, VehicleFlags.HoldFlag)
						End If
						PedTasks.Run(CType(Me.TargetPed, GTA.Ped), PedTasks.ResetTarget)
						' The same dictionary and clip text ids are used for the check, the play
						' call and the timing calls, so changing one pair means changing all of
						' them.
						If Not ConditionChecker.IsPlayingAnim(CType(Me.TargetPed, GTA.Entity), Localizer.GetText(110460, Localizer.TextTableKey), Localizer.GetText(39108, Localizer.TextTableKey), 1.0, ConditionChecker.IsPlayingAnimTarget) Then
							' If the target is not yet playing the clip, a pose-check pass starts
							' it at speed 20.0; otherwise two hashed natives, a 1000 timed effect
							' and a blip action on the target's blip run instead.
							If ModelChecks.Check(Me.TargetPed, ModelChecks.PoseCheck) Then
								AnimationPlayer.Play(CType(Me.TargetPed, GTA.Ped), Localizer.GetText(110460, Localizer.TextTableKey), Localizer.GetText(39108, Localizer.TextTableKey), 20.0, CType(10, ConfigHost.AnimationTasks.animFlags), False, 1.0, 0.5, True, "", -8.0, -1, AnimationPlayer.PlayTarget)
							Else
								NativeCaller.CallNative(CType(8195582117541601333UL, GTA.Native.Hash), New GTA.Native.InputArgument() {EntityRef.ToArgument(CType(Me.TargetPed, GTA.Ped), EntityRef.ToArgumentTarget)}, NativeCaller.CallTarget)
								NativeCaller.CallNative(CType(10199190270953494990UL, GTA.Native.Hash), New GTA.Native.InputArgument() {EntityRef.ToArgument(CType(Me.TargetPed, GTA.Ped), EntityRef.ToArgumentTarget)}, NativeCaller.CallTarget)
								TimedEffects.Apply(Me.TargetPed, 1000, TimedEffects.ApplyTarget)
								BlipControl.Apply(BlipLookup.Find(Me.TargetPed, BlipLookup.FindTarget), BlipControl.BlipAction)
							End If
						Else
							' When the clip is already playing, it is adjusted through the speed
							' target with 0.5 and then through the time target with 0.0.
							AnimationTiming.SetTime(CType(Me.TargetPed, GTA.Entity), Localizer.GetText(110460, Localizer.TextTableKey), Localizer.GetText(39108, Localizer.TextTableKey), 0.5, AnimationTiming.SpeedTarget)
							AnimationTiming.SetTime(CType(Me.TargetPed, GTA.Entity), Localizer.GetText(110460, Localizer.TextTableKey), Localizer.GetText(39108, Localizer.TextTableKey), 0.0, AnimationTiming.TimeTarget)
							If ModelChecks.Check(Me.TargetPed, ModelChecks.PoseCheck) Then
								BlipControl.Apply(Me.TargetPed, BlipControl.EntityAction)
							End If
						End If
						' The notify, native call and LockFlag steps run on every pass that gets
						' past the first check, whichever animation branch was taken.
						SequenceNotifier.Notify(Me, SequenceNotifier.NotifyTarget)
						NativeCaller.CallNative(CType(13312289524232936207UL, GTA.Native.Hash), New GTA.Native.InputArgument() {EntityRef.ToArgument(CType(Me.TargetPed, GTA.Ped), EntityRef.ToArgumentTarget)}, NativeCaller.CallTarget)
						VehicleFlags.SetFlag(Me.TargetPed, True, VehicleFlags.LockFlag)
						If PedQuery.Exists(CType(Me.PendingState, GTA.Entity), PedQuery.ExistsTarget) Then
							NativeCaller.CallNative(CType(13312289524232936207UL, GTA.Native.Hash), New GTA.Native.InputArgument() {EntityRef.ToArgument(CType(Me.PendingState, GTA.Ped), EntityRef.ToArgumentTarget)}, NativeCaller.CallTarget)
							VehicleFlags.SetFlag(Me.PendingState, True, VehicleFlags.LockFlag)
						End If
						Dim overdue As Boolean
						' Overdue is true only while IsActive and the span total since StartTime
						' is strictly above 50.0; for example, 50.5 triggers it and exactly 50.0
						' does not.
						If Me.IsActive Then
							Dim current As Date = GameClock.Current(GameClock.CurrentTarget)
							Dim elapsed As TimeSpan = ElapsedCalculator.Subtract(current, Me.StartTime, ElapsedCalculator.SubtractTarget)
							overdue = SpanCalculator.Total(elapsed, SpanCalculator.TotalTarget) > 50.0
						Else
							overdue = False
						End If
						If overdue Then
							InteriorControl.SetActive(Me, False, InteriorControl.SequenceTarget)
						End If
						' A fading sequence releases the target and any prop, then raises an
						' exception with localized text, so callers must be ready to catch it to
						' end the sequence.
						If Me.IsFading Then
							PlayerSetter.Apply(Me.TargetPed, PlayerSetter.ReleaseAction)
							If PedQuery.Exists(CType(Me.PropEntity, GTA.Entity), PedQuery.ExistsTarget) Then
								PlayerSetter.Apply(Me.PropEntity, PlayerSetter.ReleaseAction)
							End If
							Throw New Exception(Localizer.GetText(288, Localizer.TextTableKey))
						End If
					End Sub


					''' <summary>
					''' Even with skipSource set, SourcePed is still used below for the head
					''' attachment, the ragdoll and the particles, so it must refer to a valid ped.
					''' </summary>
					Public Sub SetupPeds(Optional ByVal skipSource As Boolean = False)
						' IsActive is cleared at the start and IsReady is set only at the end, so
						' an exception partway through leaves IsReady unchanged.
						Me.IsActive = False
						If Not skipSource Then
							PedTasks.Run(CType(Me.SourcePed, GTA.Ped), PedTasks.HaltTarget)
							InteriorControl.SetActive(Me.SourcePed, True, InteriorControl.EntityTarget)
							' Source and target are linked to the owner with different bone-id
							' pairs, 31086/56604 and 0/39317.
							BoneLinker.Link(Me._owner, ControlOps.GetHandle(Me.SourcePed, ControlOps.GetHandleTarget), 31086, 56604, BoneLinker.LinkTarget)
						End If
						PedTasks.Run(CType(Me.TargetPed, GTA.Ped), PedTasks.HaltTarget)
						InteriorControl.SetActive(Me.TargetPed, True, InteriorControl.EntityTarget)
						BoneLinker.Link(Me._owner, ControlOps.GetHandle(Me.TargetPed, ControlOps.GetHandleTarget), 0, 39317, BoneLinker.LinkTarget)
						If PedQuery.Exists(CType(Me.PropEntity, GTA.Entity), PedQuery.ExistsTarget) Then
							PlayerSetter.Apply(Me.PropEntity, PlayerSetter.KeepAction)
							' The prop is attached to the source's head bone with a fixed offset
							' and rotation, and the same pair is reused for its particle effect
							' below.
							EntityAttacher.Attach(Me.PropEntity, CType(Me.SourcePed, GTA.Entity), BoneIndexer.GetIndex(Me.SourcePed, GTA.Bone.SKEL_Head, BoneIndexer.GetIndexTarget), New GTA.Math.Vector3(0.038F, 0.008F, 0.085F), New GTA.Math.Vector3(180.0F, -90.0F, 140.0F), EntityAttacher.AttachTarget)
							PlayerSetter.Apply(Me.PropEntity, PlayerSetter.KeepAction)
							' Offset is applied only when it is not the zero vector, and it is
							' then passed both to the offset applier and as the position.
							If VectorCompare.Differs(Me.Offset, New GTA.Math.Vector3(), VectorCompare.DiffersTarget) Then
								OffsetApplier.Apply(Me.PropEntity, Me.Offset, Me.Rotation, OffsetApplier.ApplyTarget)
								PositionSetter.SetPosition(Me.PropEntity, Me.Offset, PositionSetter.SetPositionTarget)
							End If
						ElseIf PedQuery.Exists(CType(Me.PendingState, GTA.Entity), PedQuery.ExistsTarget) Then
							PlayerSetter.Apply(Me.PendingState, PlayerSetter.KeepAction)
							EntityAttacher.Attach(Me.PendingState, CType(Me.SourcePed, GTA.Entity), BoneIndexer.GetIndex(Me.SourcePed, GTA.Bone.SKEL_Head, BoneIndexer.GetIndexTarget), New GTA.Math.Vector3(0.038F, 0.008F, 0.085F), New GTA.Math.Vector3(180.0F, -90.0F, 140.0F), EntityAttacher.AttachTarget)
							' Unlike the prop branch, the pending entity also gets the entity blip
							' action and no custom offset.
							PlayerSetter.Apply(Me.PendingState, PlayerSetter.KeepAction)
							BlipControl.Apply(Me.PendingState, BlipControl.EntityAction)
						End If
						RagdollControl.Start(CType(Me.SourcePed, GTA.Ped), -1, -1, CType(-666, ConfigHost.AnimationTasks.TRagdollType), True, True, False, RagdollControl.StartTarget)
						' The source's particle effect is placed on bone 24818 and scheduled
						' through ParticleScheduler with a 1000 value, like the other effects in
						' this method.
						ParticleScheduler.Schedule(BoneParticleFactory.OnBone(CType(Me.SourcePed, GTA.Entity), 24818, Localizer.GetText(110204, Localizer.TextTableKey), Localizer.GetText(110246, Localizer.TextTableKey), New GTA.Math.Vector3(0.0F, 0.0F, 0.0F), New GTA.Math.Vector3(0.0F, 90.0F, 0.0F), 1.0, 1.0, -1, Nothing, -1.0, -1.0, True, BoneParticleFactory.OnBoneTarget), CType(Me.SourcePed, GTA.Entity), 1000, -1.0, -1.0, True, ParticleScheduler.ScheduleTarget)
						If PedQuery.Exists(CType(Me.PropEntity, GTA.Entity), PedQuery.ExistsTarget) Then
							ParticleScheduler.Schedule(ParticleFactory.OnEntity(CType(Me.PropEntity, GTA.Entity), Localizer.GetText(110204, Localizer.TextTableKey), Localizer.GetText(110246, Localizer.TextTableKey), New GTA.Math.Vector3(0.038F, 0.008F, 0.085F), New GTA.Math.Vector3(180.0F, -90.0F, 140.0F), 1.0, 1.0, False, -1, Nothing, -1.0, -1.0, True, ParticleFactory.OnEntityTarget), CType(Me.PropEntity, GTA.Entity), 1000, -1.0, -1.0, True, ParticleScheduler.ScheduleTarget)
							EntityTimers.Schedule(CType(Me.PropEntity, GTA.Entity), 10000, True, EntityTimers.ScheduleTarget)
						ElseIf PedQuery.Exists(CType(Me.PendingState, GTA.Entity), PedQuery.ExistsTarget) Then
							' In this fallback the particle effect goes on TargetPed at scale 0.5,
							' while the 10000 timer is set on PendingState.
							ParticleScheduler.Schedule(ParticleFactory.OnEntity(CType(Me.TargetPed, GTA.Entity), Localizer.GetText(110204, Localizer.TextTableKey), Localizer.GetText(110246, Localizer.TextTableKey), New GTA.Math.Vector3(0.0F, 0.0F, 0.0F), New GTA.Math.Vector3(0.0F, 0.0F, 0.0F), 0.5, 1.0, False, -1, Nothing, -1.0, -1.0, True, ParticleFactory.OnEntityTarget), CType(Me.TargetPed, GTA.Entity), 1000, -1.0, -1.0, True, ParticleScheduler.ScheduleTarget)
							EntityTimers.Schedule(CType(Me.PendingState, GTA.Entity), 10000, True, EntityTimers.ScheduleTarget)
						End If
						' The target always gets a 10000 timer, whichever of the prop and pending
						' branches ran.
						EntityTimers.Schedule(CType(Me.TargetPed, GTA.Entity), 10000, True, EntityTimers.ScheduleTarget)
						Me.IsReady = True
					End Sub


					Friend Shared Function HasNoInstance() As Boolean
						Return (PendingApplier Is Nothing)
					End Function


					''' <summary>
					''' The stored object is cast to PartSequencer, so when HasNoInstance is true
					''' the result is Nothing.
					''' </summary>
					Friend Shared Function GetInstance() As Document.DismembermentTracker.OutfitState.PartSequencer
						Return CType(PendingApplier, Document.DismembermentTracker.OutfitState.PartSequencer)
					End Function


				End Class


				''' <summary>
				''' Values run from 0 for fullBody to 7 for pelvis in declaration order, so adding
				''' members in the middle renumbers the later ones.
				''' </summary>
				Public Enum TBodyPart
					fullBody
					upper
					lower
					legs
					arms
					head
					torso
					pelvis
				End Enum


			End Class


			''' <summary>
			''' none is 0, so an uninitialized TStatus reads as none.
			''' </summary>
			Public Enum TStatus
				none
				notLoaded
				loaded
			End Enum


		End Class


		''' <summary>
		''' none is 2 here, so a default menuResult is navigate (0) and not none.
		''' </summary>
		Public Enum menuResult
			navigate
			selectItem
			none
			valuesInc
			valuesDec
		End Enum


	End Class
End Namespace
