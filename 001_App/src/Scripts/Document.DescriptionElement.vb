' Defines menu data types nested inside Document and part of the DismembermentTracker class.
' DescriptionElement is one menu row: layout, colour and state fields, plus a text value that
' editable rows resolve once on first read. Block groups those rows under a title and finds them
' by text. The tracker half holds many state fields, binds two functions from a native library,
' and builds localized status messages through helper calls. It also turns bleeding values into a
' display string.
Imports System.Drawing
Imports System.Windows.Forms
Imports GTA
Imports GTA.Math
Imports GTA.Native


Namespace Scripts
Partial Public Class Document
    Public Class DescriptionElement
        ''' <summary>
        ''' Chooses where a row's description is drawn; the numbering starts at 1, so an unset value
        ''' of 0 matches no member, and new elements default to bottom.
        ''' </summary>
        Enum TDescriptionPosMode
            side = 1
            bottom = 2
            custom = 3
            sideAutosize = 4
            sideAutosizeYFix = 5
        End Enum

        Public Text As Object
        Public Name As Object
        ''' <summary>
        ''' Typed as Object but only ever given a Document by the constructor, which GetCurrentText
        ''' relies on when it casts it back.
        ''' </summary>
        Private _parentMenu As Object = Nothing
        Public Lines As New List(Of String)
        Public Spacing As Double = 0.015
        Public Offset As Double = 0
        Public Gap As Double = 0.015
        Public DescriptionPos As TDescriptionPosMode = TDescriptionPosMode.bottom
        Public Position As New Vector2(0, 0)
        Public Description As Object = ""
        Public Scale As New Vector2(1, 1)
        Public Multiplier As Double = 1.0
        Public Result As menuResult = menuResult.selectItem
        Public Icon As Object
        Public Callback As Object
        Public Owner As Object
        Public Tag As Object
        Public Data As Object
        ''' <summary>
        ''' Byte keeps the transparency within 0 to 255; rows start partly transparent at 150.
        ''' </summary>
        Public Alpha As Byte = 150

        Public BackColor As Color = ColorFactory2.GetColor(ColorFactory2.PanelTarget)

        Public TextColor As Color = Document.SecondaryAccentColor
        Public HighlightColor As Color = Document.TertiaryAccentColor
        Public IsEnabled As Boolean = False
        Public IsHovered As Boolean = False
        Public Tooltip As Object = Nothing
        Public IsFocused As Boolean = False
        ''' <summary>
        ''' Vector2 is a structure, so assigning Nothing yields its default value rather than a null
        ''' reference.
        ''' </summary>
        Public TextPosition As Vector2 = Nothing
        Public RowSize As Vector2 = Nothing
        'Runtime
        Private _currentText As Object
        Private _isEditable As Boolean = False
        ''' <summary>
        ''' One-shot flag: once set, GetCurrentText stops resolving and returns the stored text
        ''' unchanged.
        ''' </summary>
        Private _isDone As Boolean = False

        '--------- SERVICE --------
        Public Sub New(parentMenu As Document, itemText As String, value As String, Optional isEditable As Boolean = False)
            _parentMenu = parentMenu
            Text = itemText
            _isEditable = isEditable
            Writer.Write(Me, value, Writer.WriteTarget)
        End Sub

        Public Function GetCurrentText() As String
            ' Resolution happens only for editable rows, only once, and only when there is no
            ' parent menu or the parent reports HasNext. For example, an editable row with no
            ' parent resolves on the first call and returns the stored result on the second. A
            ' non-editable row returns _currentText as is, which may be Nothing.
            If Not _isDone AndAlso _isEditable AndAlso (_parentMenu Is Nothing OrElse DirectCast(_parentMenu, Document).HasNext) Then
                _isDone = True
                _currentText = NameResolver.Resolve(ConfigHost.AnimationTasks.Instance, DirectCast(_currentText, String), NameResolver.ResolveTarget)
            End If
            Return DirectCast(_currentText, String)
        End Function

        ''' <summary>
        ''' This does not clear _isDone, so text set after the first resolution is returned without
        ''' being resolved.
        ''' </summary>
        Public Sub SetCurrentText(value As String)
            _currentText = value
        End Sub

        ''' <summary>
        ''' Returns whatever Cloner.Clone produces for this element.
        ''' </summary>
        Function Resolve() As Object
            Return Cloner.Clone(Me, Cloner.CloneTarget)
        End Function

        Function FormatText() As String
            ' Name is an Object; if it holds something other than a String this cast throws. A
            ' Name of Nothing compares equal to "" in Visual Basic, so it falls through to the
            ' plain text.
            If DirectCast(Name, String) <> "" Then
                Return InstanceCaller.Invoke(Me, InstanceCaller.TextTarget) & DirectCast(Name, String)
            End If
            Return InstanceCaller.Invoke(Me, InstanceCaller.TextTarget)
        End Function
    End Class

    Public Class Block
        Public Owner As Object
        Public Items As New List(Of DescriptionElement)
        ''' <summary>
        ''' Kept apart from Items; FindItem searches Items only.
        ''' </summary>
        Public VisibleItems As New List(Of DescriptionElement)
        Public Title As Object
        Public SelectedIndex As Integer = 0
        Public Cache As Object = Nothing
        ''' <summary>
        ''' Evaluated separately for each new Block, so every instance records its own creation
        ''' time.
        ''' </summary>
        Public CreatedAt As Date = GameClock.GetTime(GameClock.NowTarget)

        '--------- SERVICE --------
        Public Sub New(blockTitle As String)
            Title = blockTitle
        End Sub

        ''' <summary>
        ''' This is a linear scan that compares each item's Text with the given name. When several
        ''' items share the text, the first one in list order wins. It returns Nothing if none
        ''' match.
        ''' </summary>
        Public Function FindItem(name As String) As DescriptionElement
            For Each item As DescriptionElement In Items
                If DirectCast(item.Text, String) = name Then
                    Return item
                End If
            Next

            Return Nothing
        End Function
    End Class


    Partial Public Class DismembermentTracker
        Private _isInitialized As Boolean
        Private _boneName As Object
        Private _elapsedTime As Double
        Private _lastUpdateTime As Double
        Private _isDismembered As Boolean
        Private _boneCount As Integer
        Private _isBleeding As Boolean
        Private _isLimbSevered As Boolean
        Private _isHeadless As Boolean
        Private _lastHitTime As Date
        Private _isStunned As Boolean
        Private _isFrozen As Boolean
        Private _isFleeing As Boolean
        Private _hitCount As Integer
        Private _isRagdoll As Boolean
        Private _isFalling As Boolean
        Public IsLocked As Boolean
        Private _displayText As Object
        Public IsVisible As Boolean
        Public Target As Object
        Private _isSwimming As Boolean
        Private _isClimbing As Boolean
        Private _isCrouching As Boolean
        Private _isSpawned As Boolean
        Private _lastDeathTime As Date
        Private _boneTable As Object
        Private _pendingEvent As Object
        Private _isPaused As Boolean
        Private _currentValue As Object
        Private _lastName As Object
        Private _damageTaken As Integer
        Private _isBurning As Boolean
        Private _bloodLevel As Integer
        Private _painLevel As Integer
        Public IsAlive As Boolean
        Private _bleedRate As Short
        Public CanDismember As Boolean
        Public IsClosed As Boolean
        Private _weaponName As Object
        Private _isExploded As Boolean
        Private _isEnabled As Boolean
        Private _lastSpawnTime As Date
        Private _lastAttackTime As Date
        Private _kills As Integer
        Private _armorValue As Short
        Private _isCompleted As Boolean
        Public IsInvincible As Boolean
        Public Menus As List(Of Document)
        Private _playerName As Object
        Private _pedModel As Object
        Private _weaponModel As Object
        Private _lastReloadTime As Date
        Public Stance As Byte
        Private _nextUpdateTime As Date
        Private _frameCounter As Integer
        Private _isReady As Boolean
        Public Status As TStatus
        Private _toggleKey As Keys
        Private _dismemberKey As Keys
        Private _resetKey As Keys
        Private _helpKey As Keys
        Private _menuKey As Keys
        Public IsMenuOpen As Boolean
        Public Context As Object
        Private _bloodAmount As Integer
        Private _isBlooded As Boolean
        Private _stumbleCount As Integer
        Private _isTracked As Boolean
        Private _isHeld As Boolean

        ''' <summary>
        ''' Declare Auto binds to the library's exported functions on first call; each argument is
        ''' passed by value as a 32-bit integer.
        ''' </summary>
        Public Declare Auto Sub AddBoneDraw Lib "DismembermentASI.asi" Alias "AddBoneDraw" (ByVal p0 As Integer, ByVal p1 As Integer, ByVal p2 As Integer)
        Public Declare Auto Sub RemoveBoneDraw Lib "DismembermentASI.asi" Alias "RemoveBoneDraw" (ByVal p0 As Integer)

        ''' <summary>
        ''' Runs ScriptRunner first, then posts one of two localized messages built from the header,
        ''' a text entry and the resolved bone name. After a refresh it copies _currentValue into
        ''' _displayText. It returns False when PromptState.Check succeeds and True otherwise.
        ''' </summary>
        Private Function CheckDismemberment() As Boolean
            ScriptRunner.Run(Me, False, False, ScriptRunner.RunTarget)
            ' The second message is used only when both flags are True. For example, CanDismember
            ' True with IsClosed False still takes this first branch.
            If Not CanDismember OrElse Not IsClosed Then
                ClientInvoker.Invoke(Me, Composer.Compose(InstanceCaller.Invoke(Me, InstanceCaller.HeaderTarget), Localizer.GetText(95834, Localizer.TextTableKey), NameResolver.Resolve(Me, DirectCast(_boneName, String), NameResolver.NameTarget), Composer.ComposeTarget), Nothing, False, ClientInvoker.InvokeTarget)
            Else
                ClientInvoker.Invoke(Me, Composer.Compose(InstanceCaller.Invoke(Me, InstanceCaller.HeaderTarget), Localizer.GetText(95862, Localizer.TextTableKey), NameResolver.Resolve(Me, DirectCast(_boneName, String), NameResolver.NameTarget), Composer.ComposeTarget), Nothing, False, ClientInvoker.InvokeTarget)
            End If
            InstanceCaller.Invoke(Me, InstanceCaller.RefreshTarget)
            ' FormatDisplayText reads _displayText, so it reflects this value only after this
            ' method has run.
            _displayText = _currentValue
            If PromptState.Check(ExceptionText.GetText(_currentValue, ExceptionText.ValueTarget), Localizer.GetText(95880, Localizer.TextTableKey), PromptState.CheckTarget) Then
                Return False
            End If
            Return True
        End Function

        Private Function FormatDisplayText() As String
            ' The localized suffix is appended before formatting; a non-String _displayText makes
            ' the cast throw.
            Return ExceptionText.GetText(TextFormatter.Format(DirectCast(_displayText, String) & Localizer.GetText(95952, Localizer.TextTableKey), TextFormatter.FormatTarget), ExceptionText.FormatTarget)
        End Function

        Public Function GetWeaponName() As String
            Dim result As String
            ' If building the first string throws, the catch appends a different localized entry
            ' instead. An exception inside the catch itself propagates to the caller.
            Try
                result = DirectCast(_weaponName, String) & Localizer.GetText(95978, Localizer.TextTableKey)
            Catch ex As Exception
                result = DirectCast(_weaponName, String) & Localizer.GetText(95994, Localizer.TextTableKey)
            End Try
            Return result
        End Function

        Public Function CheckTarget() As Boolean
            ' Same pattern as ShouldRecover, which differs only in the first two flags passed to
            ' StateQuery; ActionRunner runs only when the answer converts to True.
            Dim found As Boolean = BoolConverter.ToBool(StateQuery.Query(Me, False, True, True, StateQuery.QueryTarget), BoolConverter.BoolTarget)
            If found Then
                ActionRunner.Run(Me, ActionRunner.RunTarget)
            End If
            Return found
        End Function

        Public Function ShouldRecover() As Boolean
            Dim recover As Boolean = BoolConverter.ToBool(StateQuery.Query(Me, True, False, True, StateQuery.QueryTarget), BoolConverter.BoolTarget)
            If recover Then
                ActionRunner.Run(Me, ActionRunner.RunTarget)
            End If
            Return recover
        End Function

        ''' <summary>
        ''' Prefers _bloodAmount and falls back to _bleedRate, which widens from Short.
        ''' </summary>
        Private Function GetBleedText() As String
            Dim amount As Integer = 0
            If _bloodAmount > 0 Then
                amount = _bloodAmount
            ElseIf _bleedRate > 0 Then
                amount = _bleedRate
            End If

            ' Any positive amount up to 200 is raised to 500. With floating division by 100, an
            ' amount of 150 shows as 5 and 350 as 3.5. Zero or negative amounts give an empty
            ' string.
            If amount > 0 Then
                If amount <= 200 Then
                    amount = 500
                End If
                Return NumberFormatter.Format(amount / 100, NumberFormatter.FormatTarget) & Localizer.GetText(86790, Localizer.TextTableKey)
            End If

            Return ""
        End Function
    End Class
End Class
End Namespace
