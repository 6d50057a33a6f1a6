Option Strict On

Namespace App.Data
    Partial Public Class ScriptHost
        Partial Public Class Behaviors

            ''' <summary>
            ''' Excluded from JIT inlining, so this method always keeps its own stack frame.
            ''' </summary>
            <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)>
            Public Function UpdateMenu(Optional ByVal asPlayer As Boolean = False, Optional ByVal immediate As Boolean = False, Optional ByVal clearRagdoll As Boolean = False) As Object
                ' IsDone is captured once so every later check in this call sees the same value.
                Dim wasDone As Boolean = IsDone
                ' Nothing in this method sets IsPlayer back to False, so one call with asPlayer
                ' True leaves it set for every later call, and that flag gates the player-side
                ' block and the panel further down.
                If asPlayer Then
                    IsPlayer = True
                End If
                ' IsPaused is set only on the rising edge of IsDone, comparing against the value
                ' kept from the previous call. Example: IsDone reading False, True, True over
                ' three calls pauses on the second call only, so unpausing on the third is not
                ' undone.
                If wasDone AndAlso Not _wasDone Then
                    IsPaused = True
                End If
                ' Must be stored after the edge comparison above; storing it first would make
                ' wasDone and _wasDone always equal and the pause would never be set.
                _wasDone = wasDone
                ' clearRagdoll only clears the flag; within this method it is set only by the Back
                ' key in the locked panel.
                If _isRagdoll AndAlso clearRagdoll Then
                    _isRagdoll = False
                End If
                ' With immediate True, InteriorControl.iiq runs here and can run again in the
                ' burning block and after the done/paused gate, so one call may reach it three
                ' times.
                If immediate Then
                    InteriorControl.iiq(Me, False, InteriorControl.iin)
                End If

                ' Burning overlay: with OffsetValue at zero it is dropped and the method returns
                ' False. Otherwise the overlay draws and execution continues into the checks
                ' below.
                If _isBurning Then
                    ' This call comes before the OffsetValue test, so it runs even on the tick
                    ' where a zero OffsetValue drops the overlay.
                    InteriorControl.iiq(Me, False, InteriorControl.iin)
                    If OffsetValue = 0.0 Then
                        _isBurning = False
                        Return False
                    End If
                    HudRectangle.hpj(0.5, 0.5, 0.8, 0.8, ColorFactory.ghe(180, 0, 0, 0, ColorFactory.ghd), HudRectangle.hpi)
                    TextRenderer.hpl(CStr(Attacker), 0.5, 0.3, ColorFactory2.guq(ColorFactory2.guk), True, True, 0.3, 0, True, 80, TextRenderer.hpk)
                    ' Unlike the locked panel, which reacts to HelpKey unconditionally, the
                    ' overlay ignores it while bloodied or stunned.
                    If Not _isBloodied AndAlso Not _isStunned AndAlso KeyState.gzf(HelpKey, KeyState.gze) Then
                        AmbientEffects.ixz(Me, AmbientEffects.ixm)
                    End If
                    ' Only a confirmed PromptState.gfr result changes state here; a declined
                    ' prompt leaves _isBurning set, so the overlay returns next tick.
                    If KeyState.gzf(System.Windows.Forms.Keys.X, KeyState.gze) Then
                        If PromptState.gfr(Me, Accessor.jdw(Me, Accessor.jdf), PromptState.gfq) Then
                            ' The overlay stays open unless the prompt is confirmed, and after
                            ' confirmation it closes following a 1000 wait.
                            DelayHelper.gtw(1000, DelayHelper.gtn)
                            _isBurning = False
                        End If
                    End If
                    TextRenderer.hpl(Localizer.gdo(96014, Localizer.TextTableKey), 0.75, 0.15, Nothing, False, True, 0.3, 0, True, 80, TextRenderer.hpk)
                    ' The stunned flag picks between two layouts: two lines at 0.485 and 0.52, or
                    ' the single Accessor jdh line at 0.5.
                    If Not _isStunned Then
                        TextRenderer.hpl(Composer.gug(Localizer.gdo(96066, Localizer.TextTableKey), Accessor.jdw(Me, Accessor.jdg), Localizer.gdo(96150, Localizer.TextTableKey), Composer.guf), 0.5, 0.485, ColorFactory2.guq(ColorFactory2.guk), True, True, 0.3, 0, True, 80, TextRenderer.hpk)
                        TextRenderer.hpl(Localizer.gdo(96224, Localizer.TextTableKey), 0.5, 0.52, ColorFactory2.guq(ColorFactory2.guk), True, True, 0.3, 0, True, 80, TextRenderer.hpk)
                    Else
                        TextRenderer.hpl(Accessor.jdw(Me, Accessor.jdh), 0.5, 0.5, ColorFactory2.guq(ColorFactory2.guk), True, True, 0.3, 0, True, 80, TextRenderer.hpk)
                    End If
                    ' Back leaves the overlay, clears the pause and records the exit through
                    ' Logger with a fresh ScriptHandle.
                    If KeyState.gzf(System.Windows.Forms.Keys.Back, KeyState.gze) Then
                        ' Clearing IsPaused here matters: if IsDone is also False, the later gate
                        ' returns False instead of entering the lock logic.
                        IsPaused = False
                        _isBurning = False
                        ' A new ScriptHandle is built on each Back press from the Accessor jdo
                        ' value, with an empty second argument.
                        Dim handle As ScriptNamespace.ScriptHandle = New ScriptNamespace.ScriptHandle(Accessor.jdw(Me, Accessor.jdo), "")
                        Logger.gfj(handle, EntityFieldIds.jer(Me, EntityFieldIds.jdx), Accessor.jdw(Me, Accessor.jdp), "", Logger.gfi)
                    End If
                End If

                ' This check comes after the burning block, so the overlay is entered now and
                ' first drawn on the next tick. It returns True without reaching the lock logic.
                If immediate AndAlso OffsetValue <> 0.0 Then
                    _isBurning = True
                    ' The same PedStyle.izg call with izb runs again at lock entry, so both the
                    ' overlay and the lock start with it.
                    PedStyle.izg(Me, PedStyle.izb)
                    Return True
                End If
                ' When neither done nor paused there is nothing to maintain, and the lock state is
                ' not read.
                If Not wasDone AndAlso Not IsPaused Then
                    Return False
                End If
                ' Runs on every call that gets past the done/paused gate, including calls that
                ' then return False on a zero OffsetValue.
                InteriorControl.iiq(Me, False, InteriorControl.iin)
                ' A zero OffsetValue returns False before any timing work, leaving the lock flags
                ' as they are.
                If OffsetValue = 0.0 Then
                    Return False
                End If

                ' The time is read once here and reused for every Mod test below, so the firing
                ' decision and _lastHandledSecond see the same seconds value.
                Dim clock As TimeSpan = TimeConverter2.iow(TimeHelper.iyl(TimeHelper.iyk), TimeConverter2.iov)
                Dim seconds As Double = TimeReader.gve(clock, TimeReader.gvd)
                ' Fires when seconds is an exact multiple of _intervalSeconds, or when frozen, or
                ' when a player call arrives while already locked. Example: with _intervalSeconds
                ' 30, seconds 120 fires and 125 does not. At _intervalSeconds zero the Double
                ' remainder is NaN, which never equals 0.0, so only the other two conditions can
                ' fire.
                If seconds Mod _intervalSeconds = 0.0 OrElse _isFrozen OrElse (asPlayer AndAlso _isLocked) Then
                    ' _lastHandledSecond keeps the seconds value that last fired, so one matching
                    ' second fires once rather than on every tick inside it. asPlayer and _isFrozen
                    ' bypass that guard.
                    If _lastHandledSecond <> seconds OrElse asPlayer OrElse _isFrozen Then
                        ' _isFrozen is a one-shot override: it forces one firing and is cleared by
                        ' that firing.
                        _isFrozen = False
                        ' Recorded before any of the early returns below, so a second spent on the
                        ' finished, ragdoll or configured return is not handled again by later
                        ' ticks within it.
                        _lastHandledSecond = seconds
                        ' A finished countdown consumes exactly one firing second. The flag is
                        ' cleared and the method returns False without re-entering the lock.
                        If seconds Mod _intervalSeconds = 0.0 AndAlso _isFinished Then
                            _isFinished = False
                            Return False
                        End If
                        ' While _isRagdoll stays set, each firing pass only unpauses and returns
                        ' True; the lock is not entered and the panel block below is skipped for
                        ' that tick.
                        If _isRagdoll Then
                            IsPaused = False
                            Return True
                        End If
                        ' While the countdown runs, a firing pass reports True and leaves
                        ' _healthPoints alone, so the countdown is not restarted.
                        If _isConfigured Then
                            Return True
                        End If
                        ' Lock entry: _healthPoints is reset to zero, then both _isLocked and
                        ' IsArmed are set, which makes the panel below draw for the player.
                        PedStyle.izg(Me, PedStyle.izb)
                        ' _healthPoints is the base that elapsed is measured from at the countdown
                        ' step, and this is the only value this method stores in it besides the
                        ' reset on expiry.
                        _healthPoints = 0
                        _isLocked = True
                        IsArmed = True
                        ' The player-side effects run only when IsPlayer is set and the character
                        ' is not bloodied. Otherwise the lock is taken silently.
                        If Not _isBloodied AndAlso IsPlayer Then
                            ' The ModelFactory.glj expression is re-evaluated for each call in
                            ' this block rather than held in a local.
                            ControlLock.gsy(ModelFactory.glj(ModelHashes.glh(ModelHashes.glg), ModelFactory.gli), True, True, ControlLock.gsw)
                            PlayerSetter.had(ModelFactory.glj(ModelHashes.glh(ModelHashes.glg), ModelFactory.gli), PlayerSetter.gzs)
                            BlipControl.hed(BlipLookup.hfk(ModelFactory.glj(ModelHashes.glh(ModelHashes.glg), ModelFactory.gli), BlipLookup.hfj), BlipControl.hdp)
                            VehicleFlags.gsr(ModelFactory.glj(ModelHashes.glh(ModelHashes.glg), ModelFactory.gli), False, VehicleFlags.gsa)
                            ' Zero-length DelayHelper.gtw calls separate the setup calls from the
                            ' native calls and the native calls from the notification that
                            ' follows.
                            DelayHelper.gtw(0, DelayHelper.gtn)
                            NativeCaller.gru(CType(13330284274827555877UL, GTA.Native.Hash), New GTA.Native.InputArgument() {EntityRef.gvz(ModelFactory.glj(ModelHashes.glh(ModelHashes.glg), ModelFactory.gli), EntityRef.gvy)}, NativeCaller.grt)
                            ScreenFade.icw(ScreenFade.ict)
                            AnimationPlayer.hjp(ModelFactory.glj(ModelHashes.glh(ModelHashes.glg), ModelFactory.gli), Localizer.gdo(96408, Localizer.TextTableKey), Localizer.gdo(96438, Localizer.TextTableKey), 8.0, ConfigHost.AnimationTasks.animFlags.normal, False, 1.0, 0.0, True, "", -8.0, -1, AnimationPlayer.hjo)
                            ' The three native calls below take the same two arguments, the 96474
                            ' text and integer 0, and their Boolean results are discarded.
                            GTA.Native.Function.Call(Of Boolean)(CType(3423943577717663365UL, GTA.Native.Hash), New GTA.Native.InputArgument() {InputArgs.hef(Localizer.gdo(96474, Localizer.TextTableKey), InputArgs.hee), IntArgs.grs(0, IntArgs.grr)})
                            GTA.Native.Function.Call(Of Boolean)(CType(18303473030733143449UL, GTA.Native.Hash), New GTA.Native.InputArgument() {InputArgs.hef(Localizer.gdo(96474, Localizer.TextTableKey), InputArgs.hee), IntArgs.grs(0, IntArgs.grr)})
                            GTA.Native.Function.Call(Of Boolean)(CType(8306253829043839218UL, GTA.Native.Hash), New GTA.Native.InputArgument() {InputArgs.hef(Localizer.gdo(96474, Localizer.TextTableKey), InputArgs.hee), IntArgs.grs(0, IntArgs.grr)})
                            DelayHelper.gtw(0, DelayHelper.gtn)
                            ' The notification reuses the 96474 text passed to the native calls
                            ' above.
                            Notifier.igr(-1, Localizer.gdo(96508, Localizer.TextTableKey), ModelFactory.glj(ModelHashes.glh(ModelHashes.glg), ModelFactory.gli), Localizer.gdo(96474, Localizer.TextTableKey), Notifier.igq)
                            MarkerSpawner.htd(ModelFactory.glj(ModelHashes.glh(ModelHashes.glg), ModelFactory.gli), Localizer.gdo(96530, Localizer.TextTableKey), Localizer.gdo(48014, Localizer.TextTableKey), New GTA.Math.Vector3(0.1F, -0.1F, -0.1F), New GTA.Math.Vector3(90.0F, 0.0F, 0.0F), 1.0, 1.0, MarkerSpawner.htc)
                        End If
                    End If
                End If

                ' This block runs on every call that reaches it while locked, not only on firing
                ' seconds, so the panel and its keys stay live between firings.
                If _isLocked Then
                    ' elapsed stays 0 when no countdown is running; it is read again only in the
                    ' countdown line, which also requires _isConfigured.
                    Dim elapsed As Integer = 0
                    If _isConfigured Then
                        clock = TimeConverter2.iow(TimeHelper.iyl(TimeHelper.iyk), TimeConverter2.iov)
                        ' Fix truncates toward zero before CInt. Example: a SpanCalculator.gno
                        ' value of 12345.7 with _healthPoints 12300 gives 45.7, so elapsed is 45
                        ' and the countdown line shows 50 - 45 = 5.
                        elapsed = CInt(Fix(NumberConverter.ggu(SpanCalculator.gno(clock, SpanCalculator.gnm) - _healthPoints, NumberConverter.ggo)))
                        ' Expiry needs elapsed above 50, so an elapsed of exactly 50 still shows 0
                        ' for one more tick before the reset.
                        If elapsed > 50 Then
                            _healthPoints = 0
                            _isConfigured = False
                            _isLocked = False
                            ' _isFinished is consumed by the next firing second at the finished
                            ' check, which returns False instead of re-locking at once.
                            _isFinished = True
                        End If
                    End If

                    ' After expiry _isLocked is already False, but the panel still renders on this
                    ' tick, now through the non-countdown branches since _isConfigured was
                    ' cleared.
                    If (IsArmed OrElse IsPaused) AndAlso IsPlayer Then
                        HudRectangle.hpj(0.5, 0.5, 0.8, 0.8, ColorFactory.ghe(180, 0, 0, 0, ColorFactory.ghd), HudRectangle.hpi)
                        TextRenderer.hpl(CStr(Attacker), 0.5, 0.3, ColorFactory2.guq(ColorFactory2.guk), True, True, 0.3, 0, True, 80, TextRenderer.hpk)
                        If KeyState.gzf(HelpKey, KeyState.gze) Then
                            AmbientEffects.ixz(Me, AmbientEffects.ixm)
                        End If
                        If KeyState.gzf(System.Windows.Forms.Keys.X, KeyState.gze) Then
                            ' Unlike the burning overlay, a confirmed prompt here only waits 1000
                            ' and changes no flag.
                            If PromptState.gfr(Me, Accessor.jdw(Me, Accessor.jdf), PromptState.gfq) Then
                                DelayHelper.gtw(1000, DelayHelper.gtn)
                            End If
                        End If

                        If _isConfigured Then
                            ' The remaining count, 50 - elapsed, is passed through Localizer.gdo
                            ' with gdj before being joined to the 96554 text.
                            TextRenderer.hpl(StringJoiner.gec(Localizer.gdo(96554, Localizer.TextTableKey), Localizer.gdo(50 - elapsed, Localizer.gdj), StringJoiner.geb), 0.5, 0.5, ColorFactory2.guq(ColorFactory2.guk), True, True, 0.3, 0, True, 80, TextRenderer.hpk)
                        ElseIf _isBloodied Then
                            TextRenderer.hpl(Localizer.gdo(96580, Localizer.TextTableKey), 0.5, 0.5, ColorFactory2.guq(ColorFactory2.guk), True, True, 0.3, 0, True, 80, TextRenderer.hpk)
                            ' The F key is handled only in the bloodied layout and only while no
                            ' countdown runs.
                            If KeyState.gzf(System.Windows.Forms.Keys.F, KeyState.gze) Then
                                PedStyle.izg(Me, PedStyle.izc)
                            End If
                        Else
                            ' Reaching the main panel cancels burning mode, so the overlay and the
                            ' panel are not both drawn on a later tick.
                            _isBurning = False
                            TextRenderer.hpl(Localizer.gdo(96014, Localizer.TextTableKey), 0.75, 0.15, Nothing, False, True, 0.3, 0, True, 80, TextRenderer.hpk)
                            If Not _isStunned Then
                                ' The layouts split on _isEnabled and _intervalSeconds: the first
                                ' needs both not enabled and a positive interval, and the other
                                ' branch takes every remaining case, including a disabled host
                                ' with zero interval.
                                If Not _isEnabled AndAlso _intervalSeconds > 0 Then
                                    TextRenderer.hpl(Composer.gug(Localizer.gdo(96666, Localizer.TextTableKey), Accessor.jdw(Me, Accessor.jdi), Localizer.gdo(96728, Localizer.TextTableKey), Composer.guf), 0.5, 0.375, ColorFactory2.guq(ColorFactory2.guk), True, True, 0.3, 0, True, 80, TextRenderer.hpk)
                                    TextRenderer.hpl(Composer.gug(Localizer.gdo(96764, Localizer.TextTableKey), Accessor.jdw(Me, Accessor.jdg), Localizer.gdo(96802, Localizer.TextTableKey), Composer.guf), 0.5, 0.425, ColorFactory2.guq(ColorFactory2.guk), True, True, 0.3, 0, True, 80, TextRenderer.hpk)
                                    TextRenderer.hpl(Composer.gug(Localizer.gdo(96882, Localizer.TextTableKey), Accessor.jdw(Me, Accessor.jdj), Localizer.gdo(96918, Localizer.TextTableKey), Composer.guf), 0.5, 0.47, ColorFactory2.guq(ColorFactory2.guk), True, True, 0.3, 0, True, 80, TextRenderer.hpk)
                                    TextRenderer.hpl(Localizer.gdo(97050, Localizer.TextTableKey), 0.5, 0.5, ColorFactory2.guq(ColorFactory2.guk), True, True, 0.3, 0, True, 80, TextRenderer.hpk)
                                    TextRenderer.hpl(Localizer.gdo(97148, Localizer.TextTableKey), 0.5, 0.525, ColorFactory2.guq(ColorFactory2.guk), True, True, 0.3, 0, True, 80, TextRenderer.hpk)
                                    ' The dirty line includes _retryCount, converted through
                                    ' Localizer.gdo with gdj like the countdown number.
                                    If _isDirty Then
                                        TextRenderer.hpl(StringJoiner2.gge(New String() {Localizer.gdo(97318, Localizer.TextTableKey), Accessor.jdw(Me, Accessor.jdk), Localizer.gdo(97354, Localizer.TextTableKey), Localizer.gdo(_retryCount, Localizer.gdj), Localizer.gdo(97440, Localizer.TextTableKey)}, StringJoiner2.ggd), 0.5, 0.57, ColorFactory2.guq(ColorFactory2.guk), True, True, 0.3, 0, True, 80, TextRenderer.hpk)
                                    End If
                                    ' These branches test the field _isPaused, not the IsPaused
                                    ' property this method sets and clears.
                                    If IsSelected Then
                                        TextRenderer.hpl(Composer.gug(Localizer.gdo(97454, Localizer.TextTableKey), Accessor.jdw(Me, Accessor.jdl), Localizer.gdo(97508, Localizer.TextTableKey), Composer.guf), 0.5, 0.625, ColorFactory2.guq(ColorFactory2.guk), True, True, 0.3, 0, True, 80, TextRenderer.hpk)
                                    ElseIf Not _isPaused Then
                                        TextRenderer.hpl(StringJoiner.gec(Localizer.gdo(97576, Localizer.TextTableKey), CStr(Parent), StringJoiner.geb), 0.5, 0.625, ColorFactory2.guq(ColorFactory2.guk), True, True, 0.3, 0, True, 80, TextRenderer.hpk)
                                    End If
                                Else
                                    TextRenderer.hpl(StringJoiner2.gge(New String() {Localizer.gdo(97618, Localizer.TextTableKey), CStr(Target), Localizer.gdo(97658, Localizer.TextTableKey), Accessor.jdw(Me, Accessor.jdi), Localizer.gdo(97692, Localizer.TextTableKey)}, StringJoiner2.ggd), 0.5, 0.45, ColorFactory2.guq(ColorFactory2.guk), True, True, 0.3, 0, True, 80, TextRenderer.hpk)
                                    ' Reaching this test with _isEnabled False implies
                                    ' _intervalSeconds is zero or negative, since the other case
                                    ' went to the first layout.
                                    If Not _isEnabled Then
                                        TextRenderer.hpl(Composer.gug(Localizer.gdo(106564, Localizer.TextTableKey), Accessor.jdw(Me, Accessor.jdg), Localizer.gdo(96150, Localizer.TextTableKey), Composer.guf), 0.5, 0.55, ColorFactory2.guq(ColorFactory2.guk), True, True, 0.3, 0, True, 80, TextRenderer.hpk)
                                        ' row counts the lines already stacked below 0.55, so
                                        ' optional lines move down by 0.045 each. Example: dirty
                                        ' and paused give row 3, putting the last line at 0.6 + 3
                                        ' * 0.045 = 0.735.
                                        Dim row As Short = 1
                                        ' The dirty line sits at a fixed 0.595 and does not use
                                        ' row; it still raises row so the lines after it move
                                        ' down.
                                        If _isDirty Then
                                            TextRenderer.hpl(StringJoiner2.gge(New String() {Localizer.gdo(106602, Localizer.TextTableKey), Accessor.jdw(Me, Accessor.jdk), Localizer.gdo(97354, Localizer.TextTableKey), Localizer.gdo(_retryCount, Localizer.gdj), Localizer.gdo(97440, Localizer.TextTableKey)}, StringJoiner2.ggd), 0.5, 0.595, ColorFactory2.guq(ColorFactory2.guk), True, True, 0.3, 0, True, 80, TextRenderer.hpk)
                                            row = CShort(row + 1)
                                        End If
                                        If _isPaused Then
                                            ' With row 1, meaning not dirty, this line lands at
                                            ' 0.595, the slot the dirty line would have used; with
                                            ' row 2 it lands at 0.64.
                                            TextRenderer.hpl(Composer.gug(Localizer.gdo(106638, Localizer.TextTableKey), EntityFieldIds.jer(Me, EntityFieldIds.jdy), Localizer.gdo(97758, Localizer.TextTableKey), Composer.guf), 0.5, 0.55 + row * 0.045, ColorFactory2.guq(ColorFactory2.guk), True, True, 0.3, 0, True, 80, TextRenderer.hpk)
                                            row = CShort(row + 1)
                                        End If
                                        If IsSelected Then
                                            ' With no optional lines row is 1, so this line sits
                                            ' at 0.645.
                                            TextRenderer.hpl(Composer.gug(Localizer.gdo(97454, Localizer.TextTableKey), Accessor.jdw(Me, Accessor.jdl), Localizer.gdo(97508, Localizer.TextTableKey), Composer.guf), 0.5, 0.6 + row * 0.045, ColorFactory2.guq(ColorFactory2.guk), True, True, 0.3, 0, True, 80, TextRenderer.hpk)
                                        ElseIf Not _isPaused Then
                                            TextRenderer.hpl(StringJoiner.gec(Localizer.gdo(97576, Localizer.TextTableKey), CStr(Parent), StringJoiner.geb), 0.5, 0.6 + row * 0.045, ColorFactory2.guq(ColorFactory2.guk), True, True, 0.3, 0, True, 80, TextRenderer.hpk)
                                        End If
                                    Else
                                        TextRenderer.hpl(Composer.gug(Localizer.gdo(97810, Localizer.TextTableKey), Accessor.jdw(Me, Accessor.jdg), Localizer.gdo(96150, Localizer.TextTableKey), Composer.guf), 0.5, 0.55, ColorFactory2.guq(ColorFactory2.guk), True, True, 0.3, 0, True, 80, TextRenderer.hpk)
                                        ' When paused, the enabled layout shows only the 97810
                                        ' line.
                                        If Not _isPaused Then
                                            TextRenderer.hpl(Localizer.gdo(97826, Localizer.TextTableKey), 0.5, 0.6, ColorFactory2.guq(ColorFactory2.guk), True, True, 0.3, 0, True, 80, TextRenderer.hpk)
                                            TextRenderer.hpl(Localizer.gdo(97878, Localizer.TextTableKey), 0.5, 0.625, ColorFactory2.guq(ColorFactory2.guk), True, True, 0.3, 0, True, 80, TextRenderer.hpk)
                                        End If
                                    End If
                                End If
                            Else
                                ' A stunned character gets only the Accessor jdh line, then the
                                ' shared 96224 line at 0.75.
                                TextRenderer.hpl(Accessor.jdw(Me, Accessor.jdh), 0.5, 0.5, ColorFactory2.guq(ColorFactory2.guk), True, True, 0.3, 0, True, 80, TextRenderer.hpk)
                            End If
                        End If

                        ' Every panel variant ends with this line, placed lower than its 0.52
                        ' position in the burning overlay.
                        TextRenderer.hpl(Localizer.gdo(96224, Localizer.TextTableKey), 0.5, 0.75, ColorFactory2.guq(ColorFactory2.guk), True, True, 0.3, 0, True, 80, TextRenderer.hpk)

                        ' Only the first matching key in this chain is handled per tick. Priority
                        ' is Next, then Previous, then Menu, then Exit, then Back. Every branch
                        ' also clears IsPaused.
                        If Not _isStunned AndAlso _intervalSeconds > 0 AndAlso KeyState.gzf(NextKey, KeyState.gze) Then
                            IsPaused = False
                            PedStyle.izg(Me, PedStyle.izd)
                        ElseIf _isDirty AndAlso KeyState.gzf(PreviousKey, KeyState.gze) Then
                            IsPaused = False
                            ' The Boolean from AmbientEffects.ixz is used here and for ExitKey; on
                            ' HelpKey its result is ignored.
                            If AmbientEffects.ixz(Me, AmbientEffects.ixo) Then
                                DelayHelper.gtw(1000, DelayHelper.gtn)
                                DialogInvoker.guv(Localizer.gdo(106694, Localizer.TextTableKey), CStr(Attacker), False, Localizer.gdo(18758, Localizer.TextTableKey), True, 0.3, 0, 80, Localizer.gdo(17452, Localizer.TextTableKey), 0, DialogInvoker.guu)
                            End If
                        ElseIf _isPaused AndAlso KeyState.gzf(MenuKey, KeyState.gze) Then
                            IsPaused = False
                            ' The heading is read before the prompt so it can be joined into the
                            ' six-part prompt text.
                            Dim heading As String = Accessor.jdw(Me, Accessor.jdm)
                            If PromptState.gfr(Me, StringJoiner2.gge(New String() {Localizer.gdo(97986, Localizer.TextTableKey), NameResolver.ghm(Me, CStr(TargetLabel), NameResolver.ghk), Localizer.gdo(98142, Localizer.TextTableKey), heading, Localizer.gdo(98160, Localizer.TextTableKey), CStr(Subtitle)}, StringJoiner2.ggd), PromptState.gfq) Then
                                DialogInvoker.guv(Localizer.gdo(106830, Localizer.TextTableKey), CStr(Attacker), False, Localizer.gdo(18758, Localizer.TextTableKey), True, 0.3, 0, 80, Localizer.gdo(17452, Localizer.TextTableKey), 0, DialogInvoker.guu)
                            End If
                        ElseIf IsSelected AndAlso KeyState.gzf(ExitKey, KeyState.gze) Then
                            IsPaused = False
                            ' The dialog follows only when AmbientEffects.ixz returns True, after
                            ' a 1000 wait, the same order as the PreviousKey branch.
                            If AmbientEffects.ixz(Me, AmbientEffects.ixn) Then
                                DelayHelper.gtw(1000, DelayHelper.gtn)
                                DialogInvoker.guv(Localizer.gdo(106966, Localizer.TextTableKey), CStr(Attacker), False, Localizer.gdo(18758, Localizer.TextTableKey), True, 0.3, 0, 80, Localizer.gdo(17452, Localizer.TextTableKey), 0, DialogInvoker.guu)
                            End If
                        ElseIf KeyState.gzf(System.Windows.Forms.Keys.Back, KeyState.gze) Then
                            ' Setting _isRagdoll makes later firing seconds return True at the
                            ' ragdoll check without re-entering the lock. _isLocked itself stays
                            ' True, so only a countdown expiry clears it within this method.
                            _isRagdoll = True
                            IsPaused = False
                            ' During a countdown IsArmed is kept, so the panel stays up until
                            ' expiry; otherwise clearing both IsArmed and IsPaused hides the panel
                            ' while the lock remains.
                            If Not _isConfigured Then
                                IsArmed = False
                            End If
                        End If
                    End If
                End If

                ' The result reflects state after the countdown check, so the call on which the
                ' countdown expires returns False even though it entered this block locked.
                Return _isLocked
            End Function

        End Class
    End Class
End Namespace
