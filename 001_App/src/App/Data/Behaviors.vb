' Holds media object references and a shared instance for a script host, plus a nested class of
' per-entity state that calls two native entry points and builds localized text. Run shows the
' host through Notifier2 and, only if that throws, logs the error, invokes the stored callback and
' clears the error reporter. Reset clears references in a fixed order and ends with a screen fade.
' Every helper call passes a matching Target argument from the same helper class. Behaviors
' methods share state through fields: TryApplyState sets _pathTemplate, which BuildKeyName then
' reads.
Imports System.Runtime.InteropServices
Imports Scripts

Namespace App.Data
	Partial Public Class ScriptHost
		Private _filterGraph As Object
		Public MediaControl As Object
		Public BasicAudio As Object
		Private _mediaSeeking As Object
		Public MediaPosition As Object
		<DebuggerBrowsable(DebuggerBrowsableState.Never)>
		Private _callback As Callback
		''' <summary>
		''' Stored as Object, so GetInstance must cast it back to ScriptHost.
		''' </summary>
		Private Shared _instance As Object

		Public Sub Run()
			Try
				Notifier2.Show(Me, Notifier2.ShowTarget)
			Catch ex As Exception
				ExceptionLogger.Log(ex, ExceptionLogger.LogTarget)
				' Reads the field into a local first, so the value tested for Nothing is the same
				' one invoked even if the field changes in between.
				Dim handlerCopy As Callback = _callback
				If handlerCopy IsNot Nothing Then
					InvokeCallback(handlerCopy)
				End If
				' Runs after logging and after the callback, so the callback still sees the error
				' state before it is cleared.
				ErrorReporter.Clear(ErrorReporter.ClearTarget)
			End Try
		End Sub

		Private Sub Reset()
			Try
				' Seeking, position, control and audio references are dropped before the graph is
				' released.
				_mediaSeeking = Nothing
				MediaPosition = Nothing
				MediaControl = Nothing
				BasicAudio = Nothing
				' The graph is passed to KeyConverter.Release while the field still holds it, and
				' the field is set to Nothing only afterwards.
				KeyConverter.Release(_filterGraph, KeyConverter.ReleaseTarget)
				_filterGraph = Nothing
				' The fade starts only if every earlier step succeeded, because an exception jumps
				' straight to logging and clearing.
				ScreenFade.Start(ScreenFade.StartTarget)
			Catch ex As Exception
				ExceptionLogger.Log(ex, ExceptionLogger.LogTarget)
				ErrorReporter.Clear(ErrorReporter.ClearTarget)
			End Try
		End Sub

		Friend Shared Function HasNoInstance() As Boolean
			Return _instance Is Nothing
		End Function

		''' <summary>
		''' Returns Nothing when no instance is set, and throws InvalidCastException if _instance
		''' holds another type.
		''' </summary>
		Friend Shared Function GetInstance() As ScriptHost
			Return DirectCast(_instance, ScriptHost)
		End Function

		''' <summary>
		''' Throws if the object is not a Callback, and throws NullReferenceException if it is
		''' Nothing.
		''' </summary>
		Friend Shared Sub InvokeCallback(o As Object)
			DirectCast(o, Callback).Invoke()
		End Sub

		'BONEMOD AND BONEMOVE
		Partial Public Class Behaviors
			Private _isActive As Boolean
			Private TargetLabel As Object
			Private OffsetValue As Double
			Private _lastHandledSecond As Double
			Private _isLocked As Boolean
			Private _healthPoints As Integer
			Private IsArmed As Boolean
			Private _isConfigured As Boolean
			Private _isBloodied As Boolean
			Private _lastHitTime As Date
			Private _isFrozen As Boolean
			Private _isBurning As Boolean
			Private _isStunned As Boolean
			Private _intervalSeconds As Integer
			Private _isRagdoll As Boolean
			Private _isFinished As Boolean
			Public IsPlayer As Boolean
			Private _pathTemplate As Object
			Public IsDone As Boolean
			Public Target As Object
			Private IsPaused As Boolean
			Private _wasDone As Boolean
			Private _isCrouching As Boolean
			Private _isSprinting As Boolean
			Private _lastSpawnTime As Date
			Private _weaponName As Object
			Private _address As Object
			Private _hasArmor As Boolean
			Private Text As Object
			Private _proxyAddress As Object
			Private _kills As Integer
			Private _flagged As Boolean
			Private _boneCount As Integer
			Private _damageTaken As Integer
			Public IsActive As Boolean
			Public Severity As Short
			Public IsDebugMode As Boolean
			Public Active As Boolean
			Private _nameTemplate As Object
			Private _isRecorded As Boolean
			Private _isSynced As Boolean
			Private _startTime As Date
			Private _endTime As Date
			Private _frameIndex As Integer
			Private _layerMask As Short
			Private _isQueued As Boolean
			Public IsLocal As Boolean
			Public BoneList As List(Of Document)
			Public Attacker As Object
			Public Subtitle As Object
			Private HelpKey As Keys
			Private NextKey As Keys
			Private PreviousKey As Keys
			Private MenuKey As Keys
			Private ExitKey As Keys
			Public IsSelected As Boolean
			Public Parent As Object
			Private _maxHealth As Integer
			Private _isDirty As Boolean
			Private _retryCount As Integer
			Private _isEnabled As Boolean
			Private _isPaused As Boolean
			Private Shared Instance As Object

			''' <summary>
			''' The body stays empty because DllImport binds this method to the export of the same
			''' name.
			''' </summary>
			<DllImport("DismembermentASI.asi", EntryPoint:="AddBoneDraw", SetLastError:=True, CharSet:=CharSet.Auto)>
			Public Shared Sub AddBoneDraw(pedHandle As Integer, boneIndex As Integer, mode As Integer)
			End Sub
			''' <summary>
			''' Takes only the ped handle, unlike AddBoneDraw, which also takes a bone index and
			''' mode.
			''' </summary>
			<DllImport("DismembermentASI.asi", EntryPoint:="RemoveBoneDraw", SetLastError:=True, CharSet:=CharSet.Auto)>
			Public Shared Sub RemoveBoneDraw(pedHandle As Integer)
			End Sub

			''' <summary>
			''' Returns True only when PromptState.Wait returns False.
			''' </summary>
			Private Function TryApplyState() As Boolean
				Dim flagComplete As Boolean
				Dim showNotFound As Boolean
				Dim needsToWaitForLoad As Boolean
				ScriptRunner.Start(Me, False, False, ScriptRunner.StartTarget)
				' In debug mode the first text is shown only while Active is False, and outside
				' debug mode it is always shown.
				If IsDebugMode Then
					showNotFound = Not Active
				Else
					showNotFound = True
				End If
				If showNotFound Then
					ClientInvoker.Notify(Me, Composer.Compose(Accessor.Invoke(Me, Accessor.LabelTarget), Localizer.GetText(95834, Localizer.TextTableKey), NameResolver.Resolve(Me, DirectCast(TargetLabel, String), NameResolver.ResolveTarget), Composer.ComposeTarget), Nothing, False, ClientInvoker.NotifyTarget)
				Else
					ClientInvoker.Notify(Me, Composer.Compose(Accessor.Invoke(Me, Accessor.LabelTarget), Localizer.GetText(95862, Localizer.TextTableKey), NameResolver.Resolve(Me, DirectCast(TargetLabel, String), NameResolver.ResolveTarget), Composer.ComposeTarget), Nothing, False, ClientInvoker.NotifyTarget)
				End If
				Accessor.Invoke(Me, Accessor.PrepareTarget)
				' Saves Text before the wait so that BuildKeyName later joins against this same
				' value.
				_pathTemplate = Text
				needsToWaitForLoad = PromptState.Wait(ExceptionText.Convert(Text, ExceptionText.TextTarget), Localizer.GetText(95880, Localizer.TextTableKey), PromptState.WaitTarget)
				If Not needsToWaitForLoad Then
					flagComplete = True
				Else
					flagComplete = False
				End If
				Return flagComplete
			End Function

			''' <summary>
			''' Gives a result based on the last TryApplyState call, because _pathTemplate is set
			''' only there.
			''' </summary>
			Private Function BuildKeyName() As String
				Return ExceptionText.Convert(ValueParser.Parse(StringJoiner.Join(DirectCast(_pathTemplate, String), Localizer.GetText(95952, Localizer.TextTableKey), StringJoiner.JoinTarget), ValueParser.ParseTarget), ExceptionText.ValueTarget)
			End Function

			''' <summary>
			''' If the first join throws, it logs the error and retries with a different localized
			''' suffix, and an exception from the retry is not caught.
			''' </summary>
			Public Function ReadName() As String
				Dim name As String = Nothing
				Try
					name = StringJoiner.Join(DirectCast(_nameTemplate, String), Localizer.GetText(95978, Localizer.TextTableKey), StringJoiner.JoinTarget)
				Catch ex As Exception
					ExceptionLogger.Log(ex, ExceptionLogger.LogTarget)
					name = StringJoiner.Join(DirectCast(_nameTemplate, String), Localizer.GetText(95994, Localizer.TextTableKey), StringJoiner.JoinTarget)
					ErrorReporter.Clear(ErrorReporter.ClearTarget)
				End Try
				Return name
			End Function

			''' <summary>
			''' Differs from HasPendingBones only in swapping the first two flags passed to
			''' PedQuery.Check, and both apply PedStyle only on a True result.
			''' </summary>
			Public Function CheckBoneState() As Boolean
				Dim complete As Boolean = BoolConverter.ToBoolean(PedQuery.Check(Me, False, True, True, PedQuery.CheckTarget), BoolConverter.ToBooleanTarget)
				If complete Then
					PedStyle.Apply(Me, PedStyle.ApplyTarget)
				End If
				Return complete
			End Function

			Public Function HasPendingBones() As Boolean
				Dim complete As Boolean = BoolConverter.ToBoolean(PedQuery.Check(Me, True, False, True, PedQuery.CheckTarget), BoolConverter.ToBooleanTarget)
				If complete Then
					PedStyle.Apply(Me, PedStyle.ApplyTarget)
				End If
				Return complete
			End Function

			''' <summary>
			''' A positive _maxHealth wins over Severity, and if neither is positive the result is
			''' the empty string.
			''' </summary>
			Private Function FormatHealthText() As String
				Dim timer As Integer = 0
				If _maxHealth > 0 Then
					timer = _maxHealth
				ElseIf Severity > 0 Then
					timer = Severity
				End If
				If timer > 0 Then
					' Values from 1 to 200 are raised to 500. For example, Severity 150 becomes
					' 500 and formats as 5, while _maxHealth 350 stays 350 and formats as 3.5.
					If timer <= 200 Then
						timer = 500
					End If
					Return StringJoiner.Join(NumberFormatter.Format(timer / 100.0, NumberFormatter.FormatTarget), Localizer.GetText(86790, Localizer.TextTableKey), StringJoiner.JoinTarget)
				End If
				Return ""
			End Function

		End Class

	End Class

End Namespace
