' Provides text and mode switching for a behavior. ReadPendingText waits out a timeout before
' returning Text, and FlipToggled inverts IsDebugMode and dispatches ToggleHandler. The other
' functions build strings from localized text looked up by numeric key. IsDebugMode is the shared
' state: it sets which timeout ReadPendingText uses and which suffix FormatSource and BuildMessage
' append, and Initialize can force it on. The lookup functions log any exception, reset the error
' reporter and return an empty string rather than throw.
Namespace App.Data
Partial Public Class ScriptHost

    Partial Public Class Behaviors


        ''' <summary>
        ''' Polls every 5 ms until _hasArmor is set or the elapsed time reaches a limit. The limit
        ''' is _damageTaken ms in debug mode and _boneCount ms otherwise. For example, with debug
        ''' mode off and _boneCount 200, the loop exits at the first poll where at least 200 ms have
        ''' passed.
        ''' </summary>
        Private Function ReadPendingText() As String
            Dim result As String = Nothing
            Dim startTime As DateTime = Nothing
            Dim stillWaiting As Boolean = False
            Dim endTime As DateTime = Nothing
            Dim shouldToggle As Boolean = False
            Dim elapsed As TimeSpan = Nothing
            startTime = GameClock.GetNow(GameClock.NowSource)
            Do
                ' _hasArmor is tested before either limit, so a set flag ends the wait on the next
                ' pass whatever the elapsed time.
                If _hasArmor Then
                    stillWaiting = False
                ElseIf IsDebugMode Then
                    ' Both the clock and IsDebugMode are re-read on every pass, so a mode change
                    ' during the wait switches which limit applies.
                    endTime = GameClock.GetNow(GameClock.NowSource)
                    elapsed = ElapsedCalculator.Subtract(endTime, startTime, ElapsedCalculator.SubtractTarget)
                    stillWaiting = SpanCalculator.ToMilliseconds(elapsed, SpanCalculator.MillisecondsTarget) < _damageTaken
                Else
                    endTime = GameClock.GetNow(GameClock.NowSource)
                    elapsed = ElapsedCalculator.Subtract(endTime, startTime, ElapsedCalculator.SubtractTarget)
                    stillWaiting = SpanCalculator.ToMilliseconds(elapsed, SpanCalculator.MillisecondsTarget) < _boneCount
                End If
                If Not stillWaiting Then
                    Exit Do
                End If
                DelayHelper.Wait(5, DelayHelper.WaitTarget)
            Loop
            ' The toggle is possible only when the wait timed out (flag still clear) and _flagged
            ' is true. It is the same invert-and-dispatch that FlipToggled performs.
            If _hasArmor Then
                shouldToggle = False
            Else
                shouldToggle = _flagged
            End If
            If shouldToggle Then
                IsDebugMode = Not IsDebugMode
                Dispatcher.Invoke(Me, Dispatcher.ToggleHandler)
            End If
            ' Clearing the flag here lets the next call wait again; a flag left set would end
            ' every later wait at once.
            _hasArmor = False
            ' This function has no Try, so a failed cast of Text reaches the caller instead of
            ' becoming an empty string.
            result = DirectCast(Text, String)
            Return result
        End Function


        ''' <summary>
        ''' Returns the mode as it stands after the flip and dispatch, so two calls in a row restore
        ''' the original mode.
        ''' </summary>
        Public Function FlipToggled() As Boolean
            Dim result As Boolean = False
            IsDebugMode = Not IsDebugMode
            Dispatcher.Invoke(Me, Dispatcher.ToggleHandler)
            result = IsDebugMode
            Return result
        End Function

        ''' <summary>
        ''' Returns the localized text for its key, or "" after logging if the lookup throws.
        ''' TryLoadText and LoadBlob follow the same pattern with different keys.
        ''' </summary>
        Private Function LoadResource() As Object
            Dim result As Object = Nothing
            Try
                result = Localizer.GetText(101200, Localizer.TextTableKey)
            Catch ex As Exception
                ExceptionLogger.Log(ex, ExceptionLogger.LogTarget)
                result = ""
                ErrorReporter.Reset(ErrorReporter.ResetTarget)
            End Try
            Return result
        End Function

        Private Function TryLoadText() As Object
            Dim result As Object = Nothing
            Try
                result = Localizer.GetText(101222, Localizer.TextTableKey)
            Catch ex As Exception
                ExceptionLogger.Log(ex, ExceptionLogger.LogTarget)
                result = ""
                ErrorReporter.Reset(ErrorReporter.ResetTarget)
            End Try
            Return result
        End Function

        Private Function LoadBlob() As Object
            Dim result As Object = Nothing
            Try
                result = Localizer.GetText(101232, Localizer.TextTableKey)
            Catch ex As Exception
                ExceptionLogger.Log(ex, ExceptionLogger.LogTarget)
                result = ""
                ErrorReporter.Reset(ErrorReporter.ResetTarget)
            End Try
            Return result
        End Function

        ''' <summary>
        ''' Appends one of two localized suffixes to the cast value, choosing by IsDebugMode. A
        ''' failed cast or lookup gives "".
        ''' </summary>
        Private Function FormatSource() As String
            Dim result As String = Nothing
            Try
                If Not IsDebugMode Then
                    result = StringJoiner.Join(DirectCast(Attacker, String), Localizer.GetText(99694, Localizer.TextTableKey), StringJoiner.JoinTarget)
                Else
                    result = StringJoiner.Join(DirectCast(Attacker, String), Localizer.GetText(101260, Localizer.TextTableKey), StringJoiner.JoinTarget)
                End If
            Catch ex As Exception
                ExceptionLogger.Log(ex, ExceptionLogger.LogTarget)
                result = ""
                ErrorReporter.Reset(ErrorReporter.ResetTarget)
            End Try
            Return result
        End Function

        ''' <summary>
        ''' Later steps overwrite earlier ones. The composed text survives only when debug mode is
        ''' off and ambient effects are inactive. Debug mode replaces it with another localized
        ''' string, and active effects replace that with the configured value, which therefore wins.
        ''' </summary>
        Private Function ReadConfigValue() As String
            Dim result As String = Nothing
            Dim debugMode As Boolean = False
            Dim effectsActive As Boolean = False
            Try
                Dim message As String = Localizer.GetText(101364, Localizer.TextTableKey)
                message = Localizer.GetText(101416, Localizer.TextTableKey)
                message = Composer.Compose(Localizer.GetText(101442, Localizer.TextTableKey), message, Localizer.GetText(101462, Localizer.TextTableKey), Composer.ComposeTarget)
                debugMode = IsDebugMode
                If debugMode Then
                    message = Localizer.GetText(101494, Localizer.TextTableKey)
                End If
                effectsActive = AmbientEffects.IsActive(Me, AmbientEffects.ActiveCheck)
                If effectsActive Then
                    message = DirectCast(ConfigHost.AnimationTasks.ConfigValue, String)
                End If
                ' An exception in any earlier step skips this dispatch, so RefreshHandler runs
                ' only when a message was built.
                Dispatcher.Invoke(Me, Dispatcher.RefreshHandler)
                result = message
            Catch ex As Exception
                ExceptionLogger.Log(ex, ExceptionLogger.LogTarget)
                result = ""
                ErrorReporter.Reset(ErrorReporter.ResetTarget)
            End Try
            Return result
        End Function

        ''' <summary>
        ''' Forces debug mode on and copies Active from the configured Enabled value, but only while
        ''' ambient effects are active. Otherwise both are left unchanged.
        ''' </summary>
        Private Sub Initialize()
            Dim effectsActive As Boolean = False
            effectsActive = AmbientEffects.IsActive(Me, AmbientEffects.ActiveCheck)
            If effectsActive Then
                IsDebugMode = True
                Active = ConfigHost.AnimationTasks.Enabled
            End If
        End Sub

        Private Function HasConfigValue() As Boolean
            Dim result As Boolean = False
            Dim hasValue As Boolean
            ' The empty-string test comes first, so the localized comparison runs only for a
            ' non-empty value. The result is true only if the value also differs from the text for
            ' 53148.
            If TextComparer.Compare(DirectCast(ConfigHost.AnimationTasks.ConfigValue, String), "", False, TextComparer.CompareTarget) <> 0 Then
                hasValue = TextComparer.Compare(DirectCast(ConfigHost.AnimationTasks.ConfigValue, String), Localizer.GetText(53148, Localizer.TextTableKey), False, TextComparer.CompareTarget) <> 0
            Else
                hasValue = False
            End If
            result = hasValue
            Return result
        End Function

        Private Function BuildMessage() As String
            Dim result As String = Nothing
            Dim useFirst As Boolean = False
            Try
                ' The text for 101578 is chosen only when debug mode is on and Active is set. For
                ' example, debug mode on with Active clear still gives 101548.
                If Not IsDebugMode Then
                    useFirst = True
                Else
                    useFirst = Not Active
                End If
                If useFirst Then
                    result = StringJoiner.Join(Accessor.GetName(Me, Accessor.NameGetter), Localizer.GetText(101548, Localizer.TextTableKey), StringJoiner.JoinTarget)
                Else
                    result = StringJoiner.Join(Accessor.GetName(Me, Accessor.NameGetter), Localizer.GetText(101578, Localizer.TextTableKey), StringJoiner.JoinTarget)
                End If
            Catch ex As Exception
                ExceptionLogger.Log(ex, ExceptionLogger.LogTarget)
                result = ""
                ErrorReporter.Reset(ErrorReporter.ResetTarget)
            End Try
            Return result
        End Function

    End Class

End Class
End Namespace
