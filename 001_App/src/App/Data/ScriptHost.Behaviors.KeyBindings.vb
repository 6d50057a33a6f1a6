' Runs a settings-driven one-shot sequence, reports a composed status message, and loads and
' formats five configurable keys for the Behaviors part of ScriptHost. RunMainSequence compares a
' pending settings entry with a cast string field. On a match it clears the entry, then either
' shows a dialog and resets state flags, or plays an animation and draws an on-screen panel.
' ReportStatusMessages sends a built message through ClientInvoker and picks a dialog by comparing
' Text with localized strings. The Get...KeyText helpers only format the current key fields, so
' they reflect saved settings only after LoadKeyBindings has run.
Imports GTA.Native

Namespace App.Data
Partial Class ScriptHost

    Partial Class Behaviors

        ''' <summary>
        ''' Both loops below pause 5 ms per pass, so the caller waits until the sequence finishes.
        ''' The whole sequence runs only when the pending settings entry equals the cast string
        ''' field; otherwise only the Else branch's flag cleanup runs.
        ''' </summary>
        Public Sub RunMainSequence()
            ' One settings handle is opened from the stored path and reused for every read and
            ' write in this method.
            Dim settings As New ScriptNamespace.ScriptHandle(Accessor.Read(Me, Accessor.SettingsPathId), "")
            If ArgumentBuilder.GetValue(settings, EntityFieldIds.GetName(Me, EntityFieldIds.PendingKeyId), Accessor.Read(Me, Accessor.SectionId), "", True, ArgumentBuilder.Token) = DirectCast(Attacker, String) Then
                ' Called with the same key and section as the read and an empty value before any
                ' other step, so an early Return below does not skip it.
                Logger.Write(settings, EntityFieldIds.GetName(Me, EntityFieldIds.PendingKeyId), Accessor.Read(Me, Accessor.SectionId), "", Logger.Token)
                InteriorControl.Apply(Me, False, InteriorControl.Token)
                ' A nonzero OffsetValue takes the short path: show a dialog, set the state fields,
                ' and skip the animation and panel. For example, with OffsetValue 5 it becomes -2,
                ' IsActive becomes True, and the other three flags become False.
                If OffsetValue <> 0 Then
                    DialogInvoker.Show(Localizer.GetText(103506, Localizer.TextTableKey), DirectCast(Attacker, String), False, Localizer.GetText(18758, Localizer.TextTableKey), True, 0.3, 0, 80, Localizer.GetText(17452, Localizer.TextTableKey), 0, DialogInvoker.Token)
                    OffsetValue = -2
                    IsActive = True
                    IsDone = False
                    IsArmed = False
                    IsPaused = False
                    Return
                End If

                ' First phase, bounded to one second: keep asking the model to play the clip until
                ' it is seen playing.
                Dim startTime As DateTime = GameClock.Now(GameClock.Token)
                Dim playing As Boolean = True
                Dim currentTime As DateTime
                Dim elapsed As TimeSpan
                NativeCaller.Invoke(CType(7856627101237848957L, Hash), New InputArgument() {FloatArgs.Create(0.0, FloatArgs.Token), FloatArgs.Create(1.0, FloatArgs.Token)}, NativeCaller.Token)
                CameraControl.SetHeading(180.0F, CameraControl.Token)
                HudTextRenderer.Prepare(Localizer.GetText(103540, Localizer.TextTableKey), True, False, HudTextRenderer.Token)

                Do
                    currentTime = GameClock.Now(GameClock.Token)
                    elapsed = ElapsedCalculator.Subtract(currentTime, startTime, ElapsedCalculator.Token)
                    ' The exit test is on total milliseconds. At 999 ms the loop continues, and at
                    ' 1000 ms it stops even if the clip never started.
                    If Not (SpanCalculator.Total(elapsed, SpanCalculator.MillisecondsUnit) < 1000) Then Exit Do
                    If playing Then
                        ' Play is reissued on every 5 ms pass while the check fails. Once the clip
                        ' is seen playing, playing becomes False, which also stops the retry in
                        ' the second loop.
                        If Not ConditionChecker.IsPlaying(ModelFactory.Create(ModelHashes.Get(ModelHashes.Token), ModelFactory.Token), Localizer.GetText(103540, Localizer.TextTableKey), Localizer.GetText(103582, Localizer.TextTableKey), 1.0, ConditionChecker.Token) Then
                            AnimationPlayer.Play(ModelFactory.Create(ModelHashes.Get(ModelHashes.Token), ModelFactory.Token), Localizer.GetText(103540, Localizer.TextTableKey), Localizer.GetText(103582, Localizer.TextTableKey), 8.0, ConfigHost.AnimationTasks.animFlags.normal, False, 1.0, 0.0, True, "", -8.0, -1, AnimationPlayer.Token)
                        Else
                            playing = False
                            Exit Do
                        End If
                    End If
                    DelayHelper.Pause(5, DelayHelper.Token)
                Loop

                ' The 1700 ms pause comes before startTime is reset, so the ten-second panel
                ' window starts counting after the pause.
                Notifier.Notify(-1, Localizer.GetText(103626, Localizer.TextTableKey), ModelFactory.Create(ModelHashes.Get(ModelHashes.Token), ModelFactory.Token), "", Notifier.Token)
                DelayHelper.Pause(1700, DelayHelper.Token)
                startTime = GameClock.Now(GameClock.Token)

                Dim showing As Boolean
                Do
                    ' Pressing Back ends the panel at once. Otherwise it stays while total seconds
                    ' are below 10: at 9.9 s it keeps drawing, and at 10.0 s it stops.
                    If KeyState.IsPressed(Keys.Back, KeyState.Token) Then
                        showing = False
                    Else
                        currentTime = GameClock.Now(GameClock.Token)
                        elapsed = ElapsedCalculator.Subtract(currentTime, startTime, ElapsedCalculator.Token)
                        showing = SpanCalculator.Total(elapsed, SpanCalculator.SecondsUnit) < 10
                    End If
                    ' Returning here ends the whole method, because no code follows this loop in
                    ' its branch.
                    If Not showing Then Return

                    ' Redrawn on every pass: a black rectangle with alpha 100, centred and
                    ' covering 0.8 of the screen in each direction.
                    HudRectangle.Draw(0.5, 0.5, 0.8, 0.8, ColorFactory.FromArgb(100, 0, 0, 0, ColorFactory.Token), HudRectangle.Token)
                    TextRenderer.Draw(DirectCast(Attacker, String), 0.5, 0.3, ColorFactory2.Get(ColorFactory2.Token), True, True, 0.3, 0, True, 80, TextRenderer.Token)
                    TextRenderer.Draw(Localizer.GetText(96014, Localizer.TextTableKey), 0.75, 0.15, Nothing, False, True, 0.3, 0, True, 80, TextRenderer.Token)
                    ' The middle line joins a localized prefix, a settings value, and a localized
                    ' suffix. The value is read under a key found through EntityLookup2, with
                    ' another localized text passed as the fallback argument.
                    TextRenderer.Draw(Composer.Compose(Localizer.GetText(103714, Localizer.TextTableKey), ArgumentBuilder.GetValue(settings, EntityLookup2.Find(MemberAccessor.Read(Me, MemberAccessor.ValueId), EntityLookup2.Token), Accessor.Read(Me, Accessor.SectionId), Localizer.GetText(103768, Localizer.TextTableKey), True, ArgumentBuilder.Token), Localizer.GetText(103790, Localizer.TextTableKey), Composer.Token), 0.5, 0.5, ColorFactory2.Get(ColorFactory2.Token), True, True, 0.3, 0, True, 80, TextRenderer.Token)

                    ' If the clip had not started during the first second, the same retry
                    ' continues while the panel is shown.
                    If playing Then
                        If Not ConditionChecker.IsPlaying(ModelFactory.Create(ModelHashes.Get(ModelHashes.Token), ModelFactory.Token), Localizer.GetText(103540, Localizer.TextTableKey), Localizer.GetText(103582, Localizer.TextTableKey), 1.0, ConditionChecker.Token) Then
                            AnimationPlayer.Play(ModelFactory.Create(ModelHashes.Get(ModelHashes.Token), ModelFactory.Token), Localizer.GetText(103540, Localizer.TextTableKey), Localizer.GetText(103582, Localizer.TextTableKey), 8.0, ConfigHost.AnimationTasks.animFlags.normal, False, 1.0, 0.0, True, "", -8.0, -1, AnimationPlayer.Token)
                        Else
                            playing = False
                        End If
                    End If
                    DelayHelper.Pause(5, DelayHelper.Token)
                Loop
            Else
                ' When the pending entry does not match, the flag key is written as False only if
                ' the check on it returns True.
                If EntityChecker.Check(settings, EntityFieldIds.GetName(Me, EntityFieldIds.FlagKeyId), Accessor.Read(Me, Accessor.SectionId), True, True, EntityChecker.Token) Then
                    FileWriter.Write(settings, EntityFieldIds.GetName(Me, EntityFieldIds.FlagKeyId), Accessor.Read(Me, Accessor.SectionId), False, FileWriter.Token)
                End If
            End If
        End Sub

        ''' <summary>
        ''' Returns the text folder path joined with one of two localized names. The second name is
        ''' used only when IsDebugMode and Active are both True. Any exception yields an empty
        ''' string.
        ''' </summary>
        Private Function LoadDisplayText() As String
            Try
                If Not IsDebugMode OrElse Not Active Then
                    Return Accessor.Read(Me, Accessor.TextFolderId) & Localizer.GetText(103826, Localizer.TextTableKey)
                Else
                    Return Accessor.Read(Me, Accessor.TextFolderId) & Localizer.GetText(103858, Localizer.TextTableKey)
                End If
            Catch ex As Exception
                Return ""
            End Try
        End Function

        ''' <summary>
        ''' The message comes from entry 100 of the secondary table. Only when its measured size is
        ''' positive does the method run the script step, send the composed report and choose a
        ''' dialog from Text. A non-positive size goes straight to the single dialog in the final
        ''' Else.
        ''' </summary>
        Public Sub ReportStatusMessages()
            DelayRunner.Run(Localizer.GetText(103890, Localizer.TextTableKey), 50000, DelayRunner.Token)
            Dim message As String = Localizer.GetText(100, Localizer.SecondaryTableKey)
            DirectoryHelper.Prepare("", DirectoryHelper.Token)
            If ControlOps.Measure(message, ControlOps.Token) > 0 Then
                ScriptRunner.Run(Me, False, False, ScriptRunner.Token)
                AmbientEffects.Apply(Me, AmbientEffects.Token)
                Dim status As String = Accessor.Read(Me, Accessor.StatusId)
                ' Sent text order: message prefix name, resolved target label, separator,
                ' Subtitle, separator, status, separator, then the message.
                ClientInvoker.Invoke(Me, EntityFieldIds.GetName(Me, EntityFieldIds.MessagePrefixId) & NameResolver.Resolve(Me, DirectCast(TargetLabel, String), NameResolver.Token) & Localizer.GetText(101910, Localizer.TextTableKey) & DirectCast(Subtitle, String) & Localizer.GetText(98142, Localizer.TextTableKey) & status & Localizer.GetText(103950, Localizer.TextTableKey) & message, Nothing, True, ClientInvoker.Token)
                Accessor.Read(Me, Accessor.RefreshId)

                ' Text is checked against six localized values in turn, and the first match picks
                ' the dialog. Only the first match also writes the reset key as False in settings.
                ' Any unmatched Text is shown after a generic localized prefix.
                If DirectCast(Text, String) = Localizer.GetText(100454, Localizer.TextTableKey) Then
                    DialogInvoker.Show(Localizer.GetText(103968, Localizer.TextTableKey), Localizer.GetText(18044, Localizer.TextTableKey), False, Localizer.GetText(18758, Localizer.TextTableKey), True, 0.3, 0, 80, Localizer.GetText(17452, Localizer.TextTableKey), 0, DialogInvoker.Token)
                    Dim settings As New ScriptNamespace.ScriptHandle(Accessor.Read(Me, Accessor.SettingsPathId), "")
                    FileWriter.Write(settings, EntityFieldIds.GetName(Me, EntityFieldIds.ResetKeyId), Accessor.Read(Me, Accessor.SectionId), False, FileWriter.Token)
                ElseIf DirectCast(Text, String) = Localizer.GetText(78774, Localizer.TextTableKey) Then
                    DialogInvoker.Show(Localizer.GetText(104090, Localizer.TextTableKey), Localizer.GetText(18044, Localizer.TextTableKey), False, Localizer.GetText(18758, Localizer.TextTableKey), True, 0.3, 0, 80, Localizer.GetText(17452, Localizer.TextTableKey), 0, DialogInvoker.Token)
                ElseIf DirectCast(Text, String) = Localizer.GetText(104124, Localizer.TextTableKey) Then
                    DialogInvoker.Show(Localizer.GetText(104132, Localizer.TextTableKey), Localizer.GetText(18044, Localizer.TextTableKey), False, Localizer.GetText(18758, Localizer.TextTableKey), True, 0.3, 0, 80, Localizer.GetText(17452, Localizer.TextTableKey), 0, DialogInvoker.Token)
                ElseIf DirectCast(Text, String) = Localizer.GetText(104224, Localizer.TextTableKey) Then
                    DialogInvoker.Show(Localizer.GetText(104242, Localizer.TextTableKey), Localizer.GetText(18044, Localizer.TextTableKey), False, Localizer.GetText(18758, Localizer.TextTableKey), True, 0.3, 0, 80, Localizer.GetText(17452, Localizer.TextTableKey), 0, DialogInvoker.Token)
                ElseIf DirectCast(Text, String) = Localizer.GetText(104374, Localizer.TextTableKey) Then
                    DialogInvoker.Show(Localizer.GetText(104388, Localizer.TextTableKey), Localizer.GetText(18044, Localizer.TextTableKey), False, Localizer.GetText(18758, Localizer.TextTableKey), True, 0.3, 0, 80, Localizer.GetText(17452, Localizer.TextTableKey), 0, DialogInvoker.Token)
                ElseIf DirectCast(Text, String) = Localizer.GetText(101610, Localizer.TextTableKey) Then
                    DialogInvoker.Show(Localizer.GetText(104442, Localizer.TextTableKey), Localizer.GetText(18044, Localizer.TextTableKey), False, Localizer.GetText(18758, Localizer.TextTableKey), True, 0.3, 0, 80, Localizer.GetText(17452, Localizer.TextTableKey), 0, DialogInvoker.Token)
                Else
                    DialogInvoker.Show(Localizer.GetText(36444, Localizer.TextTableKey) & DirectCast(Text, String), Localizer.GetText(18044, Localizer.TextTableKey), False, Localizer.GetText(18758, Localizer.TextTableKey), True, 0.3, 0, 80, Localizer.GetText(17452, Localizer.TextTableKey), 0, DialogInvoker.Token)
                End If
            Else
                DialogInvoker.Show(Localizer.GetText(104460, Localizer.TextTableKey), Localizer.GetText(18044, Localizer.TextTableKey), False, Localizer.GetText(18758, Localizer.TextTableKey), True, 0.3, 0, 80, Localizer.GetText(17452, Localizer.TextTableKey), 0, DialogInvoker.Token)
            End If
        End Sub

        ''' <summary>
        ''' Each of the five keys is read from the same section. The field's current value is passed
        ''' as the fallback argument, so the existing bindings act as defaults for missing entries.
        ''' </summary>
        Private Sub LoadKeyBindings()
            Dim settings As New ScriptNamespace.ScriptHandle(Accessor.Read(Me, Accessor.SettingsPathId), "")
            HelpKey = KeyBinder.Read(settings, Localizer.GetText(104500, Localizer.TextTableKey), Accessor.Read(Me, Accessor.SectionId), HelpKey, True, KeyBinder.Token)
            NextKey = KeyBinder.Read(settings, Localizer.GetText(104534, Localizer.TextTableKey), Accessor.Read(Me, Accessor.SectionId), NextKey, True, KeyBinder.Token)
            PreviousKey = KeyBinder.Read(settings, Localizer.GetText(104556, Localizer.TextTableKey), Accessor.Read(Me, Accessor.SectionId), PreviousKey, True, KeyBinder.Token)
            MenuKey = KeyBinder.Read(settings, Localizer.GetText(104586, Localizer.TextTableKey), Accessor.Read(Me, Accessor.SectionId), MenuKey, True, KeyBinder.Token)
            ExitKey = KeyBinder.Read(settings, Localizer.GetText(104602, Localizer.TextTableKey), Accessor.Read(Me, Accessor.SectionId), ExitKey, True, KeyBinder.Token)
        End Sub

        ''' <summary>
        ''' Starts from the key's enum name. If the name matches the localized token but is not
        ''' exactly equal to it, the token is removed. The equality test keeps a name that is only
        ''' the token from being reduced to an empty string.
        ''' </summary>
        Private Function GetHelpKeyText() As String
            Dim keyText As String = Identity.Convert(HelpKey.ToString(), Identity.Token)
            If keyText <> Localizer.GetText(104626, Localizer.TextTableKey) AndAlso PromptState.Matches(keyText, Localizer.GetText(104626, Localizer.TextTableKey), PromptState.Token) Then
                keyText = StringReplacer.Replace(keyText, Localizer.GetText(104626, Localizer.TextTableKey), "", StringReplacer.Token)
            End If
            Return keyText
        End Function

        ''' <summary>
        ''' Same formatting as GetHelpKeyText, applied to NextKey.
        ''' </summary>
        Private Function GetNextKeyText() As String
            Dim keyText As String = Identity.Convert(NextKey.ToString(), Identity.Token)
            If keyText <> Localizer.GetText(104626, Localizer.TextTableKey) AndAlso PromptState.Matches(keyText, Localizer.GetText(104626, Localizer.TextTableKey), PromptState.Token) Then
                keyText = StringReplacer.Replace(keyText, Localizer.GetText(104626, Localizer.TextTableKey), "", StringReplacer.Token)
            End If
            Return keyText
        End Function

        ''' <summary>
        ''' Same formatting as GetHelpKeyText, applied to PreviousKey.
        ''' </summary>
        Private Function GetPreviousKeyText() As String
            Dim keyText As String = Identity.Convert(PreviousKey.ToString(), Identity.Token)
            If keyText <> Localizer.GetText(104626, Localizer.TextTableKey) AndAlso PromptState.Matches(keyText, Localizer.GetText(104626, Localizer.TextTableKey), PromptState.Token) Then
                keyText = StringReplacer.Replace(keyText, Localizer.GetText(104626, Localizer.TextTableKey), "", StringReplacer.Token)
            End If
            Return keyText
        End Function

        ''' <summary>
        ''' Same formatting as GetHelpKeyText, applied to MenuKey.
        ''' </summary>
        Private Function GetMenuKeyText() As String
            Dim keyText As String = Identity.Convert(MenuKey.ToString(), Identity.Token)
            If keyText <> Localizer.GetText(104626, Localizer.TextTableKey) AndAlso PromptState.Matches(keyText, Localizer.GetText(104626, Localizer.TextTableKey), PromptState.Token) Then
                keyText = StringReplacer.Replace(keyText, Localizer.GetText(104626, Localizer.TextTableKey), "", StringReplacer.Token)
            End If
            Return keyText
        End Function

        ''' <summary>
        ''' Same formatting as GetHelpKeyText, applied to ExitKey.
        ''' </summary>
        Private Function GetExitKeyText() As String
            Dim keyText As String = Identity.Convert(ExitKey.ToString(), Identity.Token)
            If keyText <> Localizer.GetText(104626, Localizer.TextTableKey) AndAlso PromptState.Matches(keyText, Localizer.GetText(104626, Localizer.TextTableKey), PromptState.Token) Then
                keyText = StringReplacer.Replace(keyText, Localizer.GetText(104626, Localizer.TextTableKey), "", StringReplacer.Token)
            End If
            Return keyText
        End Function

        ''' <summary>
        ''' Returns one localized text, or an empty string if the lookup throws, so callers never
        ''' receive an exception from it.
        ''' </summary>
        Private Function GetFallbackText() As String
            Try
                Return Localizer.GetText(104632, Localizer.TextTableKey)
            Catch ex As Exception
                Return ""
            End Try
        End Function

    End Class

End Class
End Namespace
