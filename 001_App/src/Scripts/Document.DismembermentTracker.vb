' Runs a per-frame state machine for the player's dismemberment sequence and draws its full-screen
' overlay. ProcessFrame is meant to be called every tick. Each call handles the frozen overlay
' first, then a freeze request, then gates on visibility and _elapsedTime, and then checks whether
' the current time falls on a _hitCount-second boundary. On a boundary it runs the trigger
' sequence on the player ped and sets _isDismembered and _isBleeding. Later calls keep drawing the
' overlay, run a 50-second countdown while _isLimbSevered is set, and react to keys. All state
' lives in the class's private flags, so the order in which they are tested and cleared each frame
' decides what the player sees.
Namespace Scripts
    Partial Public Class Document
        Partial Public Class DismembermentTracker
            ''' <summary>
            ''' The result is always a Boolean boxed as Object. It is False when frozen with no
            ''' elapsed time, True when entering frozen mode, False when gated out, False when a
            ''' boundary is swallowed after a finished countdown, and True while ragdoll or a
            ''' severed limb blocks the trigger. Otherwise it is _isDismembered. forceUpdate
            ''' bypasses the same-second check, and it only starts the trigger off a boundary when
            ''' already dismembered. freeze requests frozen mode, and resetRagdoll clears the
            ''' ragdoll latch.
            ''' </summary>
            Public Function ProcessFrame(Optional forceUpdate As Boolean = False, Optional freeze As Boolean = False, Optional resetRagdoll As Boolean = False) As Object
                Dim visibleNow As Boolean = IsVisible
                ' Only the rising edge of IsVisible sets _isSwimming. That latch keeps the method
                ' running through the visibility gate further down after visibility drops again.
                If visibleNow AndAlso Not _wasVisible Then
                    _isSwimming = True
                End If
                ' Stored so the next call sees only transitions, not the steady visible state.
                _wasVisible = visibleNow

                ' _isRagdoll is set by the Back key in the dismembered overlay and makes the
                ' trigger return early. Only a caller passing resetRagdoll clears it.
                If _isRagdoll AndAlso resetRagdoll Then
                    _isRagdoll = False
                End If

                If freeze Then
                    InteriorControl.SetActive(Me, False, InteriorControl.SetActiveTarget)
                End If

                ' The frozen block returns only when _elapsedTime is zero. Otherwise execution
                ' falls through to the freeze and visibility checks, so the dismembered overlay
                ' below can also run in the same call.
                If _isFrozen Then
                    InteriorControl.SetActive(Me, False, InteriorControl.SetActiveTarget)
                    ' With no elapsed time there is nothing to show, so frozen mode ends and the
                    ' call reports False.
                    If _elapsedTime = 0 Then
                        _isFrozen = False
                        Return False
                    End If
                    ' Uses the same backdrop and name line as the dismembered overlay below: a
                    ' black fill with alpha 180 of 255, so the scene stays visible but dimmed.
                    HudRectangle.Draw(0.5, 0.5, 0.8, 0.8, ColorFactory.FromArgb(180, 0, 0, 0, ColorFactory.FromArgbTarget), HudRectangle.DrawTarget)
                    TextRenderer.Draw(DirectCast(_playerName, String), 0.5, 0.3, ColorFactory2.TextColor(ColorFactory2.TextColorTarget), True, True, 0.3, 0, True, 80, TextRenderer.DrawTarget)
                    ' In frozen mode the toggle is refused while headless or fleeing. The
                    ' dismembered overlay accepts the same key without these checks.
                    If Not _isHeadless AndAlso Not _isFleeing AndAlso KeyState.IsPressed(_toggleKey, KeyState.IsPressedTarget) Then
                        AmbientEffects.Apply(Me, AmbientEffects.ToggleEffect)
                    End If
                    ' X leaves frozen mode only if the prompt is confirmed. The 1000 ms wait runs
                    ' before the flag is cleared.
                    If KeyState.IsPressed(System.Windows.Forms.Keys.X, KeyState.IsPressedTarget) AndAlso PromptState.Confirm(Me, TrackerTextReader.Read(Me, TrackerTextReader.PromptText), PromptState.ConfirmTarget) Then
                        DelayHelper.Wait(1000, DelayHelper.WaitTarget)
                        _isFrozen = False
                    End If
                    TextRenderer.Draw(Localizer.GetText(96014, Localizer.TextTableKey), 0.75, 0.15, New System.Drawing.Color(), False, True, 0.3, 0, True, 80, TextRenderer.DrawTarget)
                    ' When fleeing, a dialog replaces the two text lines. Its result is converted
                    ' to Boolean and discarded.
                    If Not _isFleeing Then
                        TextRenderer.Draw(Composer.Concat(Localizer.GetText(96066, Localizer.TextTableKey), TrackerTextReader.Read(Me, TrackerTextReader.StatusText), Localizer.GetText(96150, Localizer.TextTableKey), Composer.ConcatTarget), 0.5, 0.485, ColorFactory2.TextColor(ColorFactory2.TextColorTarget), True, True, 0.3, 0, True, 80, TextRenderer.DrawTarget)
                        TextRenderer.Draw(Localizer.GetText(96224, Localizer.TextTableKey), 0.5, 0.52, ColorFactory2.TextColor(ColorFactory2.TextColorTarget), True, True, 0.3, 0, True, 80, TextRenderer.DrawTarget)
                    Else
                        BoolConverter.ToBoolean(DialogInvoker.Show(TrackerTextReader.Read(Me, TrackerTextReader.InfoText), "", False, Localizer.GetText(18758, Localizer.TextTableKey), True, 0.3, 0, 80, Localizer.GetText(17452, Localizer.TextTableKey), 0, DialogInvoker.ShowTarget), BoolConverter.ToBooleanTarget)
                    End If
                    ' Back clears both _isSwimming and _isFrozen. Unless IsVisible is true, the
                    ' visibility gate below then ends the call.
                    If KeyState.IsPressed(System.Windows.Forms.Keys.Back, KeyState.IsPressedTarget) Then
                        _isSwimming = False
                        _isFrozen = False
                    End If
                End If

                ' A freeze request takes effect only when there is elapsed time. It sets frozen
                ' mode, runs ResetHelper and returns True before any trigger or overlay logic, and
                ' the frozen block above takes over on the following calls. As long as freeze
                ' keeps being passed, this repeats on every call.
                If freeze AndAlso _elapsedTime <> 0 Then
                    _isFrozen = True
                    ResetHelper.Run(Me, ResetHelper.RunTarget)
                    Return True
                End If

                ' Not visible and not latched by a rising edge: nothing to track this frame.
                If Not visibleNow AndAlso Not _isSwimming Then
                    Return False
                End If
                ' The deactivation is repeated on every active frame, not just once.
                InteriorControl.SetActive(Me, False, InteriorControl.SetActiveTarget)
                If _elapsedTime = 0 Then
                    Return False
                End If

                Dim currentTime As TimeSpan = TimeConverter2.ToSpan(TimeHelper.Current(TimeHelper.CurrentTarget), TimeConverter2.ToSpanTarget)
                Dim seconds As Double = TimeReader.TotalSeconds(currentTime, TimeReader.TotalSecondsTarget)
                ' The trigger fires on exact multiples of _hitCount seconds. For example, with
                ' _hitCount 15, 45 Mod 15 = 0 fires but 46 Mod 15 = 1 does not. _isStunned forces
                ' a run. forceUpdate counts here only when already dismembered.
                If seconds Mod _hitCount = 0 OrElse _isStunned OrElse (forceUpdate AndAlso _isDismembered) Then
                    ' Many frames share the same seconds value, so _lastUpdateTime stops the
                    ' trigger repeating within it. forceUpdate and _isStunned bypass that check,
                    ' and _isStunned is cleared at once so it forces a single run.
                    If _lastUpdateTime <> seconds OrElse forceUpdate OrElse _isStunned Then
                        _isStunned = False
                        _lastUpdateTime = seconds
                        ' _isFalling is set when the countdown expires. The first boundary after
                        ' that is swallowed and returns False, so a finished sequence is not
                        ' restarted on the same pass.
                        If seconds Mod _hitCount = 0 AndAlso _isFalling Then
                            _isFalling = False
                            Return False
                        End If
                        ' In ragdoll state the boundary is consumed without running the sequence.
                        ' Clearing _isSwimming lets invisible frames stop at the gate again.
                        If _isRagdoll Then
                            _isSwimming = False
                            Return True
                        End If
                        ' A severed-limb countdown is already running, so the trigger does not
                        ' restart it.
                        If _isLimbSevered Then
                            Return True
                        End If
                        ' Trigger sequence. _boneCount is zeroed here because the countdown below
                        ' subtracts it from the current seconds value.
                        ResetHelper.Run(Me, ResetHelper.RunTarget)
                        _boneCount = 0
                        _isDismembered = True
                        _isBleeding = True
                        ' When headless, every player-ped step is skipped, but the flags above are
                        ' still set. Each step calls ModelFactory.GetPed again rather than reusing
                        ' one reference.
                        If Not _isHeadless Then
                            ControlLock.Freeze(ModelFactory.GetPed(ModelHashes.PlayerModel(ModelHashes.PlayerModelTarget), ModelFactory.GetPedTarget), True, True, ControlLock.FreezeTarget)
                            PlayerSetter.Apply(ModelFactory.GetPed(ModelHashes.PlayerModel(ModelHashes.PlayerModelTarget), ModelFactory.GetPedTarget), PlayerSetter.ApplyTarget)
                            BlipControl.Remove(BlipLookup.Find(ModelFactory.GetPed(ModelHashes.PlayerModel(ModelHashes.PlayerModelTarget), ModelFactory.GetPedTarget), BlipLookup.FindTarget), BlipControl.RemoveTarget)
                            VehicleFlags.SetFlag(ModelFactory.GetPed(ModelHashes.PlayerModel(ModelHashes.PlayerModelTarget), ModelFactory.GetPedTarget), False, VehicleFlags.SetFlagTarget)
                            ' A zero-length wait separates the ped setup from the native call that
                            ' follows. The same wait appears again before the notification.
                            DelayHelper.Wait(0, DelayHelper.WaitTarget)
                            NativeCaller.Call(CType(13330284274827555877UL, GTA.Native.Hash), New GTA.Native.InputArgument() {EntityRef.ToArgument(ModelFactory.GetPed(ModelHashes.PlayerModel(ModelHashes.PlayerModelTarget), ModelFactory.GetPedTarget), EntityRef.ToArgumentTarget)}, NativeCaller.CallTarget)
                            ScreenFade.FadeOut(ScreenFade.FadeOutTarget)
                            AnimationPlayer.Play(ModelFactory.GetPed(ModelHashes.PlayerModel(ModelHashes.PlayerModelTarget), ModelFactory.GetPedTarget), Localizer.GetText(96408, Localizer.TextTableKey), Localizer.GetText(96438, Localizer.TextTableKey), 8.0, ConfigHost.AnimationTasks.animFlags.normal, False, 1.0, 0.0, True, "", -8.0, -1, AnimationPlayer.PlayTarget)
                            ' The three native calls take the same localized text and 0, and their
                            ' Boolean results are discarded.
                            GTA.Native.Function.Call(Of Boolean)(CType(3423943577717663365UL, GTA.Native.Hash), New GTA.Native.InputArgument() {InputArgs.FromString(Localizer.GetText(96474, Localizer.TextTableKey), InputArgs.FromStringTarget), IntArgs.FromInt(0, IntArgs.FromIntTarget)})
                            GTA.Native.Function.Call(Of Boolean)(CType(18303473030733143449UL, GTA.Native.Hash), New GTA.Native.InputArgument() {InputArgs.FromString(Localizer.GetText(96474, Localizer.TextTableKey), InputArgs.FromStringTarget), IntArgs.FromInt(0, IntArgs.FromIntTarget)})
                            GTA.Native.Function.Call(Of Boolean)(CType(8306253829043839218UL, GTA.Native.Hash), New GTA.Native.InputArgument() {InputArgs.FromString(Localizer.GetText(96474, Localizer.TextTableKey), InputArgs.FromStringTarget), IntArgs.FromInt(0, IntArgs.FromIntTarget)})
                            DelayHelper.Wait(0, DelayHelper.WaitTarget)
                            Notifier.Show(-1, Localizer.GetText(96508, Localizer.TextTableKey), ModelFactory.GetPed(ModelHashes.PlayerModel(ModelHashes.PlayerModelTarget), ModelFactory.GetPedTarget), Localizer.GetText(96474, Localizer.TextTableKey), Notifier.ShowTarget)
                            ' Attaches the marker to the player ped with offset (0.1, -0.1, -0.1)
                            ' and rotation (90, 0, 0).
                            MarkerSpawner.Attach(ModelFactory.GetPed(ModelHashes.PlayerModel(ModelHashes.PlayerModelTarget), ModelFactory.GetPedTarget), Localizer.GetText(96530, Localizer.TextTableKey), Localizer.GetText(48014, Localizer.TextTableKey), New GTA.Math.Vector3(0.1F, -0.1F, -0.1F), New GTA.Math.Vector3(90.0F, 0.0F, 0.0F), 1.0, 1.0, MarkerSpawner.AttachTarget)
                        End If
                    End If
                End If

                ' Runs on every call while dismembered, including the call that just ran the
                ' trigger.
                If _isDismembered Then
                    ' Stays 0 when no limb is severed, so the countdown text is not used then.
                    Dim secondsPassed As Integer = 0
                    If _isLimbSevered Then
                        currentTime = TimeConverter2.ToSpan(TimeHelper.Current(TimeHelper.CurrentTarget), TimeConverter2.ToSpanTarget)
                        ' Fix truncates toward zero before the Integer conversion. For example,
                        ' Seconds 120 minus _boneCount 65 gives 55.
                        secondsPassed = CInt(Fix(NumberConverter.ToNumber(SpanCalculator.Seconds(currentTime, SpanCalculator.SecondsTarget) - _boneCount, NumberConverter.ToNumberTarget)))
                        ' Past 50 the sequence ends: the flags are cleared and _isFalling is set
                        ' to swallow the next boundary. The rest of this block still runs this
                        ' frame with the cleared flags, and the final return gives False.
                        If secondsPassed > 50 Then
                            _boneCount = 0
                            _isLimbSevered = False
                            _isDismembered = False
                            _isFalling = True
                        End If
                    End If

                    ' The overlay is shown while bleeding, or while the visibility latch is still
                    ' set.
                    If _isBleeding OrElse _isSwimming Then
                        HudRectangle.Draw(0.5, 0.5, 0.8, 0.8, ColorFactory.FromArgb(180, 0, 0, 0, ColorFactory.FromArgbTarget), HudRectangle.DrawTarget)
                        TextRenderer.Draw(DirectCast(_playerName, String), 0.5, 0.3, ColorFactory2.TextColor(ColorFactory2.TextColorTarget), True, True, 0.3, 0, True, 80, TextRenderer.DrawTarget)
                        If KeyState.IsPressed(_toggleKey, KeyState.IsPressedTarget) Then
                            AmbientEffects.Apply(Me, AmbientEffects.ToggleEffect)
                        End If
                        ' Here a confirmed X only waits. Unlike the frozen overlay, no flag
                        ' changes.
                        If KeyState.IsPressed(System.Windows.Forms.Keys.X, KeyState.IsPressedTarget) AndAlso PromptState.Confirm(Me, TrackerTextReader.Read(Me, TrackerTextReader.PromptText), PromptState.ConfirmTarget) Then
                            DelayHelper.Wait(1000, DelayHelper.WaitTarget)
                        End If

                        If _isLimbSevered Then
                            ' Shows the remaining time, 50 minus secondsPassed, through the number
                            ' table. For example, 20 seconds passed shows 30, and exactly 50 shows
                            ' 0; at 51 the reset above has already cleared _isLimbSevered.
                            TextRenderer.Draw(StringJoiner.Concat(Localizer.GetText(96554, Localizer.TextTableKey), Localizer.GetText(50 - secondsPassed, Localizer.NumberTableKey), StringJoiner.ConcatTarget), 0.5, 0.5, ColorFactory2.TextColor(ColorFactory2.TextColorTarget), True, True, 0.3, 0, True, 80, TextRenderer.DrawTarget)
                        ElseIf _isHeadless Then
                            TextRenderer.Draw(Localizer.GetText(96580, Localizer.TextTableKey), 0.5, 0.5, ColorFactory2.TextColor(ColorFactory2.TextColorTarget), True, True, 0.3, 0, True, 80, TextRenderer.DrawTarget)
                            ' F applies HeadlessStyle only in the headless branch.
                            If KeyState.IsPressed(System.Windows.Forms.Keys.F, KeyState.IsPressedTarget) Then
                                PedStyle.Apply(Me, PedStyle.HeadlessStyle)
                            End If
                        Else
                            ' The normal branch clears _isFrozen, so the frozen overlay does not
                            ' draw on top on the next call.
                            _isFrozen = False
                            TextRenderer.Draw(Localizer.GetText(96014, Localizer.TextTableKey), 0.75, 0.15, New System.Drawing.Color(), False, True, 0.3, 0, True, 80, TextRenderer.DrawTarget)
                            If Not _isFleeing Then
                                ' The detailed layout appears only when not tracked and _hitCount
                                ' is positive. Its rows step down the screen from y 0.375 to
                                ' 0.625.
                                If Not _isTracked AndAlso _hitCount > 0 Then
                                    TextRenderer.Draw(Composer.Concat(Localizer.GetText(96666, Localizer.TextTableKey), TrackerValueReader.Read(Me, TrackerValueReader.TargetValue), Localizer.GetText(96728, Localizer.TextTableKey), Composer.ConcatTarget), 0.5, 0.375, ColorFactory2.TextColor(ColorFactory2.TextColorTarget), True, True, 0.3, 0, True, 80, TextRenderer.DrawTarget)
                                    TextRenderer.Draw(Composer.Concat(Localizer.GetText(96764, Localizer.TextTableKey), TrackerTextReader.Read(Me, TrackerTextReader.StatusText), Localizer.GetText(96802, Localizer.TextTableKey), Composer.ConcatTarget), 0.5, 0.425, ColorFactory2.TextColor(ColorFactory2.TextColorTarget), True, True, 0.3, 0, True, 80, TextRenderer.DrawTarget)
                                    TextRenderer.Draw(Composer.Concat(Localizer.GetText(96882, Localizer.TextTableKey), TrackerValueReader.Read(Me, TrackerValueReader.StateValue), Localizer.GetText(96918, Localizer.TextTableKey), Composer.ConcatTarget), 0.5, 0.47, ColorFactory2.TextColor(ColorFactory2.TextColorTarget), True, True, 0.3, 0, True, 80, TextRenderer.DrawTarget)
                                    TextRenderer.Draw(Localizer.GetText(97050, Localizer.TextTableKey), 0.5, 0.5, ColorFactory2.TextColor(ColorFactory2.TextColorTarget), True, True, 0.3, 0, True, 80, TextRenderer.DrawTarget)
                                    TextRenderer.Draw(Localizer.GetText(97148, Localizer.TextTableKey), 0.5, 0.525, ColorFactory2.TextColor(ColorFactory2.TextColorTarget), True, True, 0.3, 0, True, 80, TextRenderer.DrawTarget)
                                    ' An extra row at y 0.57 appears only when _isBlooded, with
                                    ' _stumbleCount formatted through the number table.
                                    If _isBlooded Then
                                        TextRenderer.Draw(StringJoiner2.Concat(New String() {Localizer.GetText(97318, Localizer.TextTableKey), TrackerValueReader.Read(Me, TrackerValueReader.CountValue), Localizer.GetText(97354, Localizer.TextTableKey), Localizer.GetText(_stumbleCount, Localizer.NumberTableKey), Localizer.GetText(97440, Localizer.TextTableKey)}, StringJoiner2.ConcatTarget), 0.5, 0.57, ColorFactory2.TextColor(ColorFactory2.TextColorTarget), True, True, 0.3, 0, True, 80, TextRenderer.DrawTarget)
                                    End If
                                    ' Shows the menu line when the menu is open, otherwise the
                                    ' context line. When the menu is closed and _isHeld is set,
                                    ' neither is shown.
                                    If IsMenuOpen Then
                                        TextRenderer.Draw(Composer.Concat(Localizer.GetText(97454, Localizer.TextTableKey), TrackerValueReader.Read(Me, TrackerValueReader.MenuValue), Localizer.GetText(97508, Localizer.TextTableKey), Composer.ConcatTarget), 0.5, 0.625, ColorFactory2.TextColor(ColorFactory2.TextColorTarget), True, True, 0.3, 0, True, 80, TextRenderer.DrawTarget)
                                    ElseIf Not _isHeld Then
                                        TextRenderer.Draw(StringJoiner.Concat(Localizer.GetText(97576, Localizer.TextTableKey), DirectCast(Context, String), StringJoiner.ConcatTarget), 0.5, 0.625, ColorFactory2.TextColor(ColorFactory2.TextColorTarget), True, True, 0.3, 0, True, 80, TextRenderer.DrawTarget)
                                    End If
                                Else
                                    ' Reached when tracked, or when _hitCount is zero or negative.
                                    ' The target line sits at the centre.
                                    TextRenderer.Draw(StringJoiner2.Concat(New String() {Localizer.GetText(97618, Localizer.TextTableKey), DirectCast(Target, String), Localizer.GetText(97658, Localizer.TextTableKey), TrackerValueReader.Read(Me, TrackerValueReader.TargetValue), Localizer.GetText(97692, Localizer.TextTableKey)}, StringJoiner2.ConcatTarget), 0.5, 0.5, ColorFactory2.TextColor(ColorFactory2.TextColorTarget), True, True, 0.3, 0, True, 80, TextRenderer.DrawTarget)
                                    ' Not tracked in this branch means _hitCount is not positive.
                                    ' The status, count and menu rows then follow, shifted down to
                                    ' y 0.55 to 0.65.
                                    If Not _isTracked Then
                                        TextRenderer.Draw(Composer.Concat(Localizer.GetText(97722, Localizer.TextTableKey), TrackerTextReader.Read(Me, TrackerTextReader.StatusText), Localizer.GetText(96150, Localizer.TextTableKey), Composer.ConcatTarget), 0.5, 0.55, ColorFactory2.TextColor(ColorFactory2.TextColorTarget), True, True, 0.3, 0, True, 80, TextRenderer.DrawTarget)
                                        TextRenderer.Draw(Composer.Concat(Localizer.GetText(96882, Localizer.TextTableKey), TrackerValueReader.Read(Me, TrackerValueReader.CountValue), Localizer.GetText(97758, Localizer.TextTableKey), Composer.ConcatTarget), 0.5, 0.595, ColorFactory2.TextColor(ColorFactory2.TextColorTarget), True, True, 0.3, 0, True, 80, TextRenderer.DrawTarget)
                                        If IsMenuOpen Then
                                            TextRenderer.Draw(Composer.Concat(Localizer.GetText(97454, Localizer.TextTableKey), TrackerValueReader.Read(Me, TrackerValueReader.MenuValue), Localizer.GetText(97508, Localizer.TextTableKey), Composer.ConcatTarget), 0.5, 0.65, ColorFactory2.TextColor(ColorFactory2.TextColorTarget), True, True, 0.3, 0, True, 80, TextRenderer.DrawTarget)
                                        ElseIf Not _isHeld Then
                                            TextRenderer.Draw(StringJoiner.Concat(Localizer.GetText(97576, Localizer.TextTableKey), DirectCast(Context, String), StringJoiner.ConcatTarget), 0.5, 0.65, ColorFactory2.TextColor(ColorFactory2.TextColorTarget), True, True, 0.3, 0, True, 80, TextRenderer.DrawTarget)
                                        End If
                                    Else
                                        ' Tracked: a status row at 0.55, and two further rows only
                                        ' when not held.
                                        TextRenderer.Draw(Composer.Concat(Localizer.GetText(97810, Localizer.TextTableKey), TrackerTextReader.Read(Me, TrackerTextReader.StatusText), Localizer.GetText(96150, Localizer.TextTableKey), Composer.ConcatTarget), 0.5, 0.55, ColorFactory2.TextColor(ColorFactory2.TextColorTarget), True, True, 0.3, 0, True, 80, TextRenderer.DrawTarget)
                                        If Not _isHeld Then
                                            TextRenderer.Draw(Localizer.GetText(97826, Localizer.TextTableKey), 0.5, 0.6, ColorFactory2.TextColor(ColorFactory2.TextColorTarget), True, True, 0.3, 0, True, 80, TextRenderer.DrawTarget)
                                            TextRenderer.Draw(Localizer.GetText(97878, Localizer.TextTableKey), 0.5, 0.625, ColorFactory2.TextColor(ColorFactory2.TextColorTarget), True, True, 0.3, 0, True, 80, TextRenderer.DrawTarget)
                                        End If
                                    End If
                                End If
                            Else
                                ' While fleeing, a single info text replaces all of the detail
                                ' rows.
                                TextRenderer.Draw(TrackerTextReader.Read(Me, TrackerTextReader.InfoText), 0.5, 0.5, ColorFactory2.TextColor(ColorFactory2.TextColorTarget), True, True, 0.3, 0, True, 80, TextRenderer.DrawTarget)
                            End If
                        End If

                        ' The footer line is drawn at y 0.75 in every overlay branch.
                        TextRenderer.Draw(Localizer.GetText(96224, Localizer.TextTableKey), 0.5, 0.75, ColorFactory2.TextColor(ColorFactory2.TextColorTarget), True, True, 0.3, 0, True, 80, TextRenderer.DrawTarget)

                        ' The ElseIf chain handles only the first matching key per frame, in the
                        ' order dismember, reset, menu, Back. Each branch clears _isSwimming.
                        ' Dismember requires the same positive _hitCount that the detailed layout
                        ' checks.
                        If Not _isFleeing AndAlso _hitCount > 0 AndAlso KeyState.IsPressed(_dismemberKey, KeyState.IsPressedTarget) Then
                            _isSwimming = False
                            PedStyle.Apply(Me, PedStyle.DismemberStyle)
                        ElseIf _isBlooded AndAlso KeyState.IsPressed(_resetKey, KeyState.IsPressedTarget) Then
                            _isSwimming = False
                            ' The model text is read before the prompt so it can be embedded in
                            ' the confirmation message.
                            Dim modelText As String = TrackerValueReader.Read(Me, TrackerValueReader.ModelValue)
                            ' The prompt joins six parts, including the resolved _boneName and
                            ' _pedModel. The dialog appears only after confirmation.
                            If PromptState.Confirm(Me, StringJoiner2.Concat(New String() {Localizer.GetText(97986, Localizer.TextTableKey), NameResolver.Resolve(Me, DirectCast(_boneName, String), NameResolver.ResolveTarget), Localizer.GetText(98142, Localizer.TextTableKey), modelText, Localizer.GetText(98160, Localizer.TextTableKey), DirectCast(_pedModel, String)}, StringJoiner2.ConcatTarget), PromptState.ConfirmTarget) Then
                                DialogInvoker.Show(Localizer.GetText(98184, Localizer.TextTableKey), DirectCast(_playerName, String), False, Localizer.GetText(18758, Localizer.TextTableKey), True, 0.3, 0, 80, Localizer.GetText(17452, Localizer.TextTableKey), 0, DialogInvoker.ShowTarget)
                            End If
                        ElseIf IsMenuOpen AndAlso KeyState.IsPressed(_menuKey, KeyState.IsPressedTarget) Then
                            _isSwimming = False
                            Dim saved As Boolean = False
                            ' SaveEffect reports success. The 1000 ms wait and the dialog happen
                            ' only when it returns True.
                            If AmbientEffects.Apply(Me, AmbientEffects.SaveEffect) Then
                                saved = True
                            End If
                            If saved Then
                                DelayHelper.Wait(1000, DelayHelper.WaitTarget)
                                DialogInvoker.Show(Localizer.GetText(98392, Localizer.TextTableKey), DirectCast(_playerName, String), False, Localizer.GetText(18758, Localizer.TextTableKey), True, 0.3, 0, 80, Localizer.GetText(17452, Localizer.TextTableKey), 0, DialogInvoker.ShowTarget)
                            End If
                        ElseIf KeyState.IsPressed(System.Windows.Forms.Keys.Back, KeyState.IsPressedTarget) Then
                            ' Back latches _isRagdoll, so later boundaries return True without
                            ' rerunning the trigger until a caller passes resetRagdoll.
                            _isRagdoll = True
                            _isSwimming = False
                            ' _isBleeding is kept while a limb is severed, so the countdown
                            ' overlay stays on screen until it expires.
                            If Not _isLimbSevered Then
                                _isBleeding = False
                            End If
                        End If
                    End If
                End If
                ' Normal exit: reports whether the dismembered state is still active after this
                ' frame's changes.
                Return _isDismembered
            End Function
        End Class
    End Class
End Namespace
