' Runs one pass of a paused overlay and lock state machine for a Behaviors object and returns a
' Boolean as Object. Each call first handles a burning mode, which the s flag starts and keys end.
' It then checks whether IsDone or IsPaused lets the rest run. A game-time gate arms the lock once
' per interval second and runs a player setup sequence. A countdown, stored in _isConfigured and
' _healthPoints, releases the lock after 50 units. Last, the overlay draws text for the current
' flags and handles one key per call.
Imports GTA
Imports GTA.Native
Imports GTA.Math
Imports System.Windows.Forms
Imports System.Drawing

Namespace App.Data
    Partial Public Class ScriptHost
        Partial Public Class Behaviors
            ''' <summary>
            ''' Every exit returns a Boolean boxed as Object: literal True or False, or the current
            ''' _isLocked. The caller gets True while the lock is held or a mode was just entered,
            ''' and False when Run bails out early or the lock is released.
            ''' </summary>
            Public Function Run(Optional ByVal o As Boolean = False, Optional ByVal s As Boolean = False, Optional ByVal [as] As Boolean = False) As Object
                ' _wasDone holds last tick's IsDone, so the check below passes only on the tick
                ' IsDone turns True. IsPaused is set once there and is not forced back on every
                ' tick, so the key handlers below can clear it.
                Dim done As Boolean = IsDone
                If done AndAlso Not _wasDone Then
                    IsPaused = True
                End If
                _wasDone = done

                ' _isRagdoll is set by the Back key further down. It stays set, so each gate pass
                ' returns True early, until a call passes [as].
                If _isRagdoll AndAlso [as] Then
                    _isRagdoll = False
                End If

                If s Then
                    ' The s flag forces this SetState call before any other branch. The burning
                    ' block and the main path below repeat the same call.
                    InteriorControl.SetState(Me, False, InteriorControl.SetStateTarget)
                End If

                ' While OffsetValue is nonzero, this block does not return. The steps below still
                ' run in the same call, and reaching the plain branch of the main overlay clears
                ' _isBurning.
                If _isBurning Then
                    InteriorControl.SetState(Me, False, InteriorControl.SetStateTarget)
                    ' A zero OffsetValue ends burning mode before anything is drawn. The call then
                    ' returns False, even when s is set.
                    If OffsetValue = 0 Then
                        _isBurning = False
                        Return False
                    End If
                    ' Draws the same backdrop and heading as the main overlay further down.
                    HudRectangle.Draw(0.5, 0.5, 0.8, 0.8, ColorFactory.FromArgb(180, 0, 0, 0, ColorFactory.FromArgbTarget), HudRectangle.DrawTarget)
                    TextRenderer.Draw(DirectCast(Attacker, String), 0.5, 0.3, ColorFactory2.GetColor(ColorFactory2.DefaultColor), True, True, 0.3, 0, True, 80, TextRenderer.DrawTarget)
                    ' Unlike the main overlay, HelpKey here is ignored while _isBloodied or
                    ' _isStunned is set.
                    If Not _isBloodied AndAlso Not _isStunned AndAlso KeyState.IsPressed(HelpKey, KeyState.IsPressedTarget) Then
                        AmbientEffects.Run(Me, AmbientEffects.Reset)
                    End If
                    ' X only ends burning mode if the confirmation succeeds, and then only after a
                    ' 1000 ms wait. A declined prompt leaves every flag as it was.
                    If KeyState.IsPressed(Keys.X, KeyState.IsPressedTarget) Then
                        If PromptState.Confirm(Me, Accessor.GetString(Me, Accessor.ConfirmText), PromptState.ConfirmTarget) Then
                            DelayHelper.Wait(1000, DelayHelper.WaitTarget)
                            _isBurning = False
                        End If
                    End If
                    TextRenderer.Draw(Localizer.GetText(96014, Localizer.TextTableKey), 0.75, 0.15, New Color(), False, True, 0.3, 0, True, 80, TextRenderer.DrawTarget)
                    ' Stunned replaces the two instruction lines with a dialog. The dialog is
                    ' shown again on every call while burning and stunned, and its result is
                    ' converted and discarded.
                    If Not _isStunned Then
                        TextRenderer.Draw(Composer.Join(Localizer.GetText(96066, Localizer.TextTableKey), Accessor.GetString(Me, Accessor.KeyText), Localizer.GetText(96150, Localizer.TextTableKey), Composer.JoinTarget), 0.5, 0.485, ColorFactory2.GetColor(ColorFactory2.DefaultColor), True, True, 0.3, 0, True, 80, TextRenderer.DrawTarget)
                        TextRenderer.Draw(Localizer.GetText(96224, Localizer.TextTableKey), 0.5, 0.52, ColorFactory2.GetColor(ColorFactory2.DefaultColor), True, True, 0.3, 0, True, 80, TextRenderer.DrawTarget)
                    Else
                        BoolConverter.ToBoolean(DialogInvoker.Show(Accessor.GetString(Me, Accessor.StunnedText), "", False, Localizer.GetText(18758, Localizer.TextTableKey), True, 0.3, 0, 80, Localizer.GetText(17452, Localizer.TextTableKey), 0, DialogInvoker.ShowTarget), BoolConverter.ToBooleanTarget)
                    End If
                    ' Back leaves burning mode and unpauses. Unless IsDone is now True, the gate
                    ' below then returns False in this same call.
                    If KeyState.IsPressed(Keys.Back, KeyState.IsPressedTarget) Then
                        IsPaused = False
                        _isBurning = False
                    End If
                End If

                ' Entering burning mode needs s and a nonzero OffsetValue. The call returns True
                ' at once, so the overlay above draws from the next call on. For example, s with
                ' OffsetValue 3 returns True on every call.
                If s AndAlso OffsetValue <> 0 Then
                    _isBurning = True
                    PedStyle.Apply(Me, PedStyle.DefaultStyle)
                    Return True
                End If

                ' Nothing below runs unless IsDone is True now or IsPaused is still set. IsPaused
                ' can come from the rising edge above or from code outside Run.
                If Not done AndAlso Not IsPaused Then
                    Return False
                End If

                InteriorControl.SetState(Me, False, InteriorControl.SetStateTarget)
                ' With OffsetValue 0 the main path stops here and returns False, even while the
                ' lock is held.
                If OffsetValue = 0 Then
                    Return False
                End If

                ' The game time is read once here for the gate. The countdown below reads it
                ' again.
                Dim elapsed As TimeSpan = TimeConverter2.FromMilliseconds(TimeHelper.GetGameTime(TimeHelper.GameTimeTarget), TimeConverter2.FromMillisecondsTarget)
                Dim seconds As Double = TimeReader.ReadSeconds(elapsed, TimeReader.ReadSecondsTarget)

                ' Seconds here is the game time read as a TimeSpan. The periodic trigger fires only
                ' when seconds is an exact multiple of _intervalSeconds, for example 10 or 15 with
                ' _intervalSeconds 5, but not 12. With _intervalSeconds 0 the floating Mod gives
                ' NaN, so only _isFrozen or o with _isLocked can open the gate.
                If seconds Mod _intervalSeconds = 0 OrElse _isFrozen OrElse (o AndAlso _isLocked) Then
                    ' _lastHandledSecond remembers the last second handled, so the many ticks inside
                    ' one second run the update once. o and _isFrozen bypass that, and _isFrozen is
                    ' consumed here as a one-shot.
                    If _lastHandledSecond <> seconds OrElse o OrElse _isFrozen Then
                        ' Both fields are updated before the early returns below, so the one-shot
                        ' and the per-second dedupe still apply when the branch exits early.
                        _isFrozen = False
                        _lastHandledSecond = seconds
                        ' _isFinished is set when a countdown expires. It is cleared on the next
                        ' interval-aligned second, which returns False without arming, so setup
                        ' can run again only on a later aligned second.
                        If seconds Mod _intervalSeconds = 0 AndAlso _isFinished Then
                            _isFinished = False
                            Return False
                        End If
                        ' This returns True and unpauses, but does not clear _isRagdoll. Setup is
                        ' skipped on every gate pass until [as] clears the flag.
                        If _isRagdoll Then
                            IsPaused = False
                            Return True
                        End If
                        ' A running countdown is left alone. The call returns True without
                        ' repeating setup.
                        If _isConfigured Then
                            Return True
                        End If
                        ' Setup zeroes _healthPoints and sets _isLocked and IsArmed. The lock
                        ' check below then passes, and the overlay draws on this same call.
                        PedStyle.Apply(Me, PedStyle.DefaultStyle)
                        _healthPoints = 0
                        _isLocked = True
                        IsArmed = True
                        ' When _isBloodied is set, the player sequence is skipped, but the lock
                        ' flags above are still set.
                        If Not _isBloodied Then
                            ' Each call in this sequence looks up the player character again
                            ' through ModelFactory and ModelHashes; nothing caches it.
                            ControlLock.Lock(ModelFactory.GetCharacter(ModelHashes.GetPlayer(ModelHashes.PlayerTarget), ModelFactory.CharacterTarget), True, True, ControlLock.LockTarget)
                            PlayerSetter.Apply(ModelFactory.GetCharacter(ModelHashes.GetPlayer(ModelHashes.PlayerTarget), ModelFactory.CharacterTarget), PlayerSetter.ApplyTarget)
                            BlipControl.Remove(BlipLookup.Find(ModelFactory.GetCharacter(ModelHashes.GetPlayer(ModelHashes.PlayerTarget), ModelFactory.CharacterTarget), BlipLookup.FindTarget), BlipControl.RemoveTarget)
                            VehicleFlags.SetFlag(ModelFactory.GetCharacter(ModelHashes.GetPlayer(ModelHashes.PlayerTarget), ModelFactory.CharacterTarget), False, VehicleFlags.SetFlagTarget)
                            DelayHelper.Wait(0, DelayHelper.WaitTarget)
                            NativeCaller.CallNative(CType(13330284274827555877UL, Hash), New InputArgument() {EntityRef.FromEntity(ModelFactory.GetCharacter(ModelHashes.GetPlayer(ModelHashes.PlayerTarget), ModelFactory.CharacterTarget), EntityRef.FromEntityTarget)}, NativeCaller.CallNativeTarget)
                            ScreenFade.FadeOut(ScreenFade.FadeOutTarget)
                            AnimationPlayer.Play(ModelFactory.GetCharacter(ModelHashes.GetPlayer(ModelHashes.PlayerTarget), ModelFactory.CharacterTarget), Localizer.GetText(96408, Localizer.TextTableKey), Localizer.GetText(96438, Localizer.TextTableKey), 8.0, ConfigHost.AnimationTasks.animFlags.normal, False, 1.0, 0.0, True, "", -8.0, -1, AnimationPlayer.PlayTarget)
                            ' Three native calls get the same localized string 96474 and the
                            ' integer 0. The notification below reuses that string.
                            [Function].Call(Of Boolean)(CType(3423943577717663365UL, Hash), New InputArgument() {InputArgs.FromString(Localizer.GetText(96474, Localizer.TextTableKey), InputArgs.FromStringTarget), IntArgs.FromInt(0, IntArgs.FromIntTarget)})
                            [Function].Call(Of Boolean)(CType(18303473030733143449UL, Hash), New InputArgument() {InputArgs.FromString(Localizer.GetText(96474, Localizer.TextTableKey), InputArgs.FromStringTarget), IntArgs.FromInt(0, IntArgs.FromIntTarget)})
                            [Function].Call(Of Boolean)(CType(8306253829043839218UL, Hash), New InputArgument() {InputArgs.FromString(Localizer.GetText(96474, Localizer.TextTableKey), InputArgs.FromStringTarget), IntArgs.FromInt(0, IntArgs.FromIntTarget)})
                            DelayHelper.Wait(0, DelayHelper.WaitTarget)
                            Notifier.Notify(-1, Localizer.GetText(96508, Localizer.TextTableKey), ModelFactory.GetCharacter(ModelHashes.GetPlayer(ModelHashes.PlayerTarget), ModelFactory.CharacterTarget), Localizer.GetText(96474, Localizer.TextTableKey), Notifier.NotifyTarget)
                            MarkerSpawner.Attach(ModelFactory.GetCharacter(ModelHashes.GetPlayer(ModelHashes.PlayerTarget), ModelFactory.CharacterTarget), Localizer.GetText(96530, Localizer.TextTableKey), Localizer.GetText(48014, Localizer.TextTableKey), New Vector3(0.1F, -0.1F, -0.1F), New Vector3(90.0F, 0.0F, 0.0F), 1.0, 1.0, MarkerSpawner.AttachTarget)
                        End If
                    End If
                End If

                ' _isLocked is False here, so this returns False.
                If Not _isLocked Then
                    Return _isLocked
                End If

                ' remaining stays 0 unless a countdown is running. Only the countdown text reads
                ' it.
                Dim remaining As Integer = 0
                If _isConfigured Then
                    elapsed = TimeConverter2.FromMilliseconds(TimeHelper.GetGameTime(TimeHelper.GameTimeTarget), TimeConverter2.FromMillisecondsTarget)
                    ' remaining is the rounded difference between the measured span and
                    ' _healthPoints. For example, a measure of 130.4 with _healthPoints 100 gives
                    ' 30.
                    remaining = CInt(NumberConverter.Round(SpanCalculator.Measure(elapsed, SpanCalculator.MeasureTarget) - _healthPoints, NumberConverter.RoundTarget))
                    ' Above 50, the countdown expires: the lock is released and _isFinished is set
                    ' for the gate above. For example, 151 minus 100 gives 51. Drawing still
                    ' happens this call, and the final return gives False.
                    If remaining > 50 Then
                        _healthPoints = 0
                        _isConfigured = False
                        _isLocked = False
                        _isFinished = True
                    End If
                End If

                ' The overlay draws while either IsArmed or IsPaused is set. Clearing IsPaused
                ' alone keeps it visible while IsArmed holds.
                If IsArmed OrElse IsPaused Then
                    HudRectangle.Draw(0.5, 0.5, 0.8, 0.8, ColorFactory.FromArgb(180, 0, 0, 0, ColorFactory.FromArgbTarget), HudRectangle.DrawTarget)
                    TextRenderer.Draw(DirectCast(Attacker, String), 0.5, 0.3, ColorFactory2.GetColor(ColorFactory2.DefaultColor), True, True, 0.3, 0, True, 80, TextRenderer.DrawTarget)
                    ' Here HelpKey is not gated by _isBloodied or _isStunned. Also, X only waits
                    ' after a confirmation and changes no state.
                    If KeyState.IsPressed(HelpKey, KeyState.IsPressedTarget) Then
                        AmbientEffects.Run(Me, AmbientEffects.Reset)
                    End If
                    If KeyState.IsPressed(Keys.X, KeyState.IsPressedTarget) Then
                        If PromptState.Confirm(Me, Accessor.GetString(Me, Accessor.ConfirmText), PromptState.ConfirmTarget) Then
                            DelayHelper.Wait(1000, DelayHelper.WaitTarget)
                        End If
                    End If

                    If _isConfigured Then
                        ' Shows 50 minus remaining, so remaining 30 displays 20. Any remaining
                        ' above 50 has already cleared _isConfigured above, so this branch never
                        ' shows a negative count.
                        TextRenderer.Draw(StringJoiner.Join(Localizer.GetText(96554, Localizer.TextTableKey), Localizer.GetText(50 - remaining, Localizer.NumberText), StringJoiner.JoinTarget), 0.5, 0.5, ColorFactory2.GetColor(ColorFactory2.DefaultColor), True, True, 0.3, 0, True, 80, TextRenderer.DrawTarget)
                    ElseIf _isBloodied Then
                        TextRenderer.Draw(Localizer.GetText(96580, Localizer.TextTableKey), 0.5, 0.5, ColorFactory2.GetColor(ColorFactory2.DefaultColor), True, True, 0.3, 0, True, 80, TextRenderer.DrawTarget)
                        ' F applies AlternateStyle but leaves IsPaused and IsArmed unchanged.
                        If KeyState.IsPressed(Keys.F, KeyState.IsPressedTarget) Then
                            PedStyle.Apply(Me, PedStyle.AlternateStyle)
                        End If
                    Else
                        ' The plain branch ends burning mode, so the two overlays stop drawing
                        ' together from the next call.
                        _isBurning = False
                        TextRenderer.Draw(Localizer.GetText(96014, Localizer.TextTableKey), 0.75, 0.15, New Color(), False, True, 0.3, 0, True, 80, TextRenderer.DrawTarget)
                        If Not _isStunned Then
                            ' The full instructions need _intervalSeconds above 0, the same
                            ' condition that enables NextKey below.
                            If Not _isEnabled AndAlso _intervalSeconds > 0 Then
                                TextRenderer.Draw(Composer.Join(Localizer.GetText(96666, Localizer.TextTableKey), Accessor.GetString(Me, Accessor.TitleText), Localizer.GetText(96728, Localizer.TextTableKey), Composer.JoinTarget), 0.5, 0.375, ColorFactory2.GetColor(ColorFactory2.DefaultColor), True, True, 0.3, 0, True, 80, TextRenderer.DrawTarget)
                                TextRenderer.Draw(Composer.Join(Localizer.GetText(96764, Localizer.TextTableKey), Accessor.GetString(Me, Accessor.KeyText), Localizer.GetText(96802, Localizer.TextTableKey), Composer.JoinTarget), 0.5, 0.425, ColorFactory2.GetColor(ColorFactory2.DefaultColor), True, True, 0.3, 0, True, 80, TextRenderer.DrawTarget)
                                TextRenderer.Draw(Composer.Join(Localizer.GetText(96882, Localizer.TextTableKey), Accessor.GetString(Me, Accessor.DetailText), Localizer.GetText(96918, Localizer.TextTableKey), Composer.JoinTarget), 0.5, 0.47, ColorFactory2.GetColor(ColorFactory2.DefaultColor), True, True, 0.3, 0, True, 80, TextRenderer.DrawTarget)
                                TextRenderer.Draw(Localizer.GetText(97050, Localizer.TextTableKey), 0.5, 0.5, ColorFactory2.GetColor(ColorFactory2.DefaultColor), True, True, 0.3, 0, True, 80, TextRenderer.DrawTarget)
                                TextRenderer.Draw(Localizer.GetText(97148, Localizer.TextTableKey), 0.5, 0.525, ColorFactory2.GetColor(ColorFactory2.DefaultColor), True, True, 0.3, 0, True, 80, TextRenderer.DrawTarget)
                                ' _isDirty adds a line with _retryCount. The same flag enables the
                                ' PreviousKey action below.
                                If _isDirty Then
                                    TextRenderer.Draw(StringJoiner2.JoinAll(New String() {Localizer.GetText(97318, Localizer.TextTableKey), Accessor.GetString(Me, Accessor.OptionText), Localizer.GetText(97354, Localizer.TextTableKey), Localizer.GetText(_retryCount, Localizer.NumberText), Localizer.GetText(97440, Localizer.TextTableKey)}, StringJoiner2.JoinAllTarget), 0.5, 0.57, ColorFactory2.GetColor(ColorFactory2.DefaultColor), True, True, 0.3, 0, True, 80, TextRenderer.DrawTarget)
                                End If
                                ' The IsSelected line matches the ExitKey action below. Otherwise
                                ' the Parent line shows unless _isPaused is set, a field that Run
                                ' only reads.
                                If IsSelected Then
                                    TextRenderer.Draw(Composer.Join(Localizer.GetText(97454, Localizer.TextTableKey), Accessor.GetString(Me, Accessor.SelectText), Localizer.GetText(97508, Localizer.TextTableKey), Composer.JoinTarget), 0.5, 0.625, ColorFactory2.GetColor(ColorFactory2.DefaultColor), True, True, 0.3, 0, True, 80, TextRenderer.DrawTarget)
                                ElseIf Not _isPaused Then
                                    TextRenderer.Draw(StringJoiner.Join(Localizer.GetText(97576, Localizer.TextTableKey), DirectCast(Parent, String), StringJoiner.JoinTarget), 0.5, 0.625, ColorFactory2.GetColor(ColorFactory2.DefaultColor), True, True, 0.3, 0, True, 80, TextRenderer.DrawTarget)
                                End If
                            Else
                                ' This fallback runs when _isEnabled is set or _intervalSeconds is
                                ' 0 or less. Its lines depend on _isEnabled rather than
                                ' _intervalSeconds.
                                TextRenderer.Draw(StringJoiner2.JoinAll(New String() {Localizer.GetText(97618, Localizer.TextTableKey), DirectCast(Target, String), Localizer.GetText(97658, Localizer.TextTableKey), Accessor.GetString(Me, Accessor.TitleText), Localizer.GetText(97692, Localizer.TextTableKey)}, StringJoiner2.JoinAllTarget), 0.5, 0.5, ColorFactory2.GetColor(ColorFactory2.DefaultColor), True, True, 0.3, 0, True, 80, TextRenderer.DrawTarget)
                                If Not _isEnabled Then
                                    TextRenderer.Draw(Composer.Join(Localizer.GetText(97722, Localizer.TextTableKey), Accessor.GetString(Me, Accessor.KeyText), Localizer.GetText(96150, Localizer.TextTableKey), Composer.JoinTarget), 0.5, 0.55, ColorFactory2.GetColor(ColorFactory2.DefaultColor), True, True, 0.3, 0, True, 80, TextRenderer.DrawTarget)
                                    TextRenderer.Draw(Composer.Join(Localizer.GetText(96882, Localizer.TextTableKey), Accessor.GetString(Me, Accessor.OptionText), Localizer.GetText(97758, Localizer.TextTableKey), Composer.JoinTarget), 0.5, 0.595, ColorFactory2.GetColor(ColorFactory2.DefaultColor), True, True, 0.3, 0, True, 80, TextRenderer.DrawTarget)
                                    If IsSelected Then
                                        TextRenderer.Draw(Composer.Join(Localizer.GetText(97454, Localizer.TextTableKey), Accessor.GetString(Me, Accessor.SelectText), Localizer.GetText(97508, Localizer.TextTableKey), Composer.JoinTarget), 0.5, 0.65, ColorFactory2.GetColor(ColorFactory2.DefaultColor), True, True, 0.3, 0, True, 80, TextRenderer.DrawTarget)
                                    ElseIf Not _isPaused Then
                                        TextRenderer.Draw(StringJoiner.Join(Localizer.GetText(97576, Localizer.TextTableKey), DirectCast(Parent, String), StringJoiner.JoinTarget), 0.5, 0.65, ColorFactory2.GetColor(ColorFactory2.DefaultColor), True, True, 0.3, 0, True, 80, TextRenderer.DrawTarget)
                                    End If
                                Else
                                    TextRenderer.Draw(Composer.Join(Localizer.GetText(97810, Localizer.TextTableKey), Accessor.GetString(Me, Accessor.KeyText), Localizer.GetText(96150, Localizer.TextTableKey), Composer.JoinTarget), 0.5, 0.55, ColorFactory2.GetColor(ColorFactory2.DefaultColor), True, True, 0.3, 0, True, 80, TextRenderer.DrawTarget)
                                    If Not _isPaused Then
                                        TextRenderer.Draw(Localizer.GetText(97826, Localizer.TextTableKey), 0.5, 0.6, ColorFactory2.GetColor(ColorFactory2.DefaultColor), True, True, 0.3, 0, True, 80, TextRenderer.DrawTarget)
                                        TextRenderer.Draw(Localizer.GetText(97878, Localizer.TextTableKey), 0.5, 0.625, ColorFactory2.GetColor(ColorFactory2.DefaultColor), True, True, 0.3, 0, True, 80, TextRenderer.DrawTarget)
                                    End If
                                End If
                            End If
                        Else
                            ' Stunned shows only the stunned text. The NextKey action below is
                            ' blocked by the same flag.
                            TextRenderer.Draw(Accessor.GetString(Me, Accessor.StunnedText), 0.5, 0.5, ColorFactory2.GetColor(ColorFactory2.DefaultColor), True, True, 0.3, 0, True, 80, TextRenderer.DrawTarget)
                        End If
                    End If
                    ' This closing line is drawn for every overlay branch.
                    TextRenderer.Draw(Localizer.GetText(96224, Localizer.TextTableKey), 0.5, 0.75, ColorFactory2.GetColor(ColorFactory2.DefaultColor), True, True, 0.3, 0, True, 80, TextRenderer.DrawTarget)

                    ' The keys form one If/ElseIf chain, so only the first matching key acts per
                    ' call. For example, NextKey held together with Back applies FinalStyle and
                    ' ignores Back.
                    If Not _isStunned AndAlso _intervalSeconds > 0 AndAlso KeyState.IsPressed(NextKey, KeyState.IsPressedTarget) Then
                        IsPaused = False
                        PedStyle.Apply(Me, PedStyle.FinalStyle)
                    ElseIf _isDirty AndAlso KeyState.IsPressed(PreviousKey, KeyState.IsPressedTarget) Then
                        ' IsPaused is cleared before the prompt, so the overlay can close even
                        ' when the purchase prompt is declined.
                        IsPaused = False
                        Dim price As String = Accessor.GetString(Me, Accessor.PriceText)
                        If PromptState.Confirm(Me, StringJoiner2.JoinAll(New String() {Localizer.GetText(97986, Localizer.TextTableKey), NameResolver.Resolve(Me, DirectCast(TargetLabel, String), NameResolver.ResolveTarget), Localizer.GetText(98142, Localizer.TextTableKey), price, Localizer.GetText(98160, Localizer.TextTableKey), DirectCast(Subtitle, String)}, StringJoiner2.JoinAllTarget), PromptState.ConfirmTarget) Then
                            DialogInvoker.Show(Localizer.GetText(98184, Localizer.TextTableKey), DirectCast(Attacker, String), False, Localizer.GetText(18758, Localizer.TextTableKey), True, 0.3, 0, 80, Localizer.GetText(17452, Localizer.TextTableKey), 0, DialogInvoker.ShowTarget)
                        End If
                    ElseIf IsSelected AndAlso KeyState.IsPressed(ExitKey, KeyState.IsPressedTarget) Then
                        IsPaused = False
                        Dim validated As Boolean = False
                        ' AmbientEffects.Run with Validate decides the outcome. Only a True result
                        ' leads to the 1000 ms wait and the dialog.
                        If AmbientEffects.Run(Me, AmbientEffects.Validate) Then
                            validated = True
                        End If
                        If validated Then
                            DelayHelper.Wait(1000, DelayHelper.WaitTarget)
                            DialogInvoker.Show(Localizer.GetText(98392, Localizer.TextTableKey), DirectCast(Attacker, String), False, Localizer.GetText(18758, Localizer.TextTableKey), True, 0.3, 0, 80, Localizer.GetText(17452, Localizer.TextTableKey), 0, DialogInvoker.ShowTarget)
                        End If
                    ElseIf KeyState.IsPressed(Keys.Back, KeyState.IsPressedTarget) Then
                        ' Back sets _isRagdoll, so the next gate pass unpauses and returns True
                        ' without setup. IsArmed is kept during a countdown, so its overlay stays
                        ' visible.
                        _isRagdoll = True
                        IsPaused = False
                        If Not _isConfigured Then
                            IsArmed = False
                        End If
                    End If
                End If

                ' Returns True while the lock from setup or a running countdown is still held.
                Return _isLocked
            End Function
        End Class
    End Class
End Namespace
