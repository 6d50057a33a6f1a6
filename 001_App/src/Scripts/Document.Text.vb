' Draws text on screen through the game's native text functions and manages a few pieces of the
' document's display state. DrawWrappedText splits a string into lines at single-character tokens
' taken from Localizer, then draws each line lower than the last, with a gap set by the scale.
' BuildLines resets Blocks and makes a new Block, built from CurrentTag, the current item and
' block. AnimateFade lowers Fade on each call and draws a panel whose opacity rises as Fade falls;
' DisableInputs and InitializeCaption are small helpers for input and caption state.
Imports System.Drawing
Imports GTA.Native

Namespace Scripts
    Partial Public Class Document

        Public Shared Sub DrawWrappedText(ByVal text As Object, ByVal x As Double, ByVal y As Double, Optional ByVal textColor As Color = Nothing, Optional ByVal centre As Boolean = False, Optional ByVal flag As Boolean = True, Optional ByVal scale As Double = 0.3, Optional ByVal font As Short = 0, Optional ByVal keepBreaks As Boolean = True, Optional ByVal maxLength As Short = 80)
            Dim lines As List(Of String)
            Dim wrapPending As Boolean
            Dim source As String
            Dim index As Integer
            Dim character As String
            Dim line As String
            Dim offset As Double
            Dim current As String

            ' An omitted colour arrives as the default Color value, so matching it here means the
            ' caller gave no colour and ColorFactory2 supplies one.
            If ColorEquality.AreEqual(textColor, New Color(), ColorEquality.AreEqualHandle) Then
                textColor = ColorFactory2.GetColor(ColorFactory2.GetColorHandle)
            End If
            lines = New List(Of String)()
            current = ""
            ' With keepBreaks the 75206 entry becomes the 45370 token, which ends a line only
            ' after maxLength is passed; without it, it becomes the 42712 token, which always ends
            ' a line.
            If keepBreaks Then
                text = StringReplacer.Replace(text, Localizer.GetText(75206, Localizer.TextTableKey), Localizer.GetText(45370, Localizer.TextTableKey), StringReplacer.ReplaceHandle)
            Else
                text = StringReplacer.Replace(text, Localizer.GetText(75206, Localizer.TextTableKey), Localizer.GetText(42712, Localizer.TextTableKey), StringReplacer.ReplaceHandle)
            End If
            wrapPending = False
            ' The cast needs StringReplacer to have returned a String.
            source = DirectCast(text, String)
            index = 0
            While index < ControlOps.Length(source, ControlOps.LengthHandle)
                character = Hasher.ToText(Substringer.CharAt(source, index, Substringer.CharAtHandle), Hasher.ToTextHandle)
                ' The 42712 token is never copied into a line; it only marks a break.
                If TextComparer.Compare(character, Localizer.GetText(42712, Localizer.TextTableKey), False, TextComparer.CompareHandle) <> 0 Then
                    current = StringJoiner.Join(current, character, StringJoiner.JoinHandle)
                End If
                ' Going past maxLength does not split a word: unless the current character is
                ' itself a break token, it only sets wrapPending, and the line is cut at the next
                ' 45370 or 42712 token.
                If ControlOps.Length(current, ControlOps.LengthHandle) > maxLength OrElse TextComparer.Compare(character, Localizer.GetText(42712, Localizer.TextTableKey), False, TextComparer.CompareHandle) = 0 Then
                    ' A 45370 token that pushes the line past maxLength ends it at once and stays
                    ' at the end of that line.
                    If TextComparer.Compare(character, Localizer.GetText(42712, Localizer.TextTableKey), False, TextComparer.CompareHandle) = 0 OrElse TextComparer.Compare(character, Localizer.GetText(45370, Localizer.TextTableKey), False, TextComparer.CompareHandle) = 0 Then
                        wrapPending = False
                        lines.Add(current)
                        current = ""
                    ElseIf Not wrapPending Then
                        wrapPending = True
                    End If
                End If
                ' Example with maxLength 80: the 81st character sets wrapPending, the following
                ' characters are still appended, and the line is pushed when the next 45370 token
                ' arrives, with that token included.
                If wrapPending AndAlso (TextComparer.Compare(character, Localizer.GetText(45370, Localizer.TextTableKey), False, TextComparer.CompareHandle) = 0 OrElse TextComparer.Compare(character, Localizer.GetText(42712, Localizer.TextTableKey), False, TextComparer.CompareHandle) = 0) Then
                    wrapPending = False
                    lines.Add(current)
                    current = ""
                End If
                index += 1
            End While
            ' Text left after the last break becomes the final line; an empty remainder adds
            ' nothing.
            If TextComparer.Compare(current, "", False, TextComparer.CompareHandle) <> 0 Then
                ' When the remainder matches the 77942 entry, the 75302 text is added as its own
                ' line first, and 77942 is replaced by 77962 in the remainder.
                If PromptState.Matches(current, Localizer.GetText(77942, Localizer.TextTableKey), PromptState.MatchesHandle) Then
                    lines.Add(Localizer.GetText(75302, Localizer.TextTableKey))
                    current = StringReplacer.Replace(current, Localizer.GetText(77942, Localizer.TextTableKey), Localizer.GetText(77962, Localizer.TextTableKey), StringReplacer.ReplaceHandle)
                End If
                lines.Add(current)
                current = ""
            End If
            offset = 0.0
            ' The font, scale, colour and other text-style natives are issued again for every line
            ' before it is drawn.
            For Each line In lines
                NativeCaller.CallNative(Hash.SET_TEXT_FONT, New InputArgument() {IntArgFactory.FromShort(font, IntArgFactory.FromShortHandle)}, NativeCaller.CallNativeHandle)
                ' This unnamed native gets 0.0 and the scale argument.
                NativeCaller.CallNative(CType(560759698880214217UL, Hash), New InputArgument() {FloatArgs.FromDouble(0.0, FloatArgs.FromDoubleHandle), FloatArgs.FromDouble(scale, FloatArgs.FromDoubleHandle)}, NativeCaller.CallNativeHandle)
                NativeCaller.CallNative(Hash.SET_TEXT_COLOUR, New InputArgument() {NativeArgFactory.FromByte(ColorChannels.GetChannel(textColor, ColorChannels.Red), NativeArgFactory.FromByteHandle), NativeArgFactory.FromByte(ColorChannels.GetChannel(textColor, ColorChannels.Green), NativeArgFactory.FromByteHandle), NativeArgFactory.FromByte(ColorChannels.GetChannel(textColor, ColorChannels.Blue), NativeArgFactory.FromByteHandle), NativeArgFactory.FromByte(ColorChannels.GetChannel(textColor, ColorChannels.Alpha), NativeArgFactory.FromByteHandle)}, NativeCaller.CallNativeHandle)
                ' This unnamed native gets the centre flag.
                NativeCaller.CallNative(CType(13848372864960272523UL, Hash), New InputArgument() {BoolArgs.FromBoolean(centre, BoolArgs.FromBooleanHandle)}, NativeCaller.CallNativeHandle)
                NativeCaller.CallNative(CType(5070073224473199441UL, Hash), New InputArgument() {IntArgs.FromInteger(0, IntArgs.FromIntegerHandle), IntArgs.FromInteger(0, IntArgs.FromIntegerHandle), IntArgs.FromInteger(0, IntArgs.FromIntegerHandle), IntArgs.FromInteger(0, IntArgs.FromIntegerHandle), IntArgs.FromInteger(0, IntArgs.FromIntegerHandle)}, NativeCaller.CallNativeHandle)
                NativeCaller.CallNative(CType(4906112297440653222UL, Hash), New InputArgument() {IntArgs.FromInteger(0, IntArgs.FromIntegerHandle), IntArgs.FromInteger(0, IntArgs.FromIntegerHandle), IntArgs.FromInteger(0, IntArgs.FromIntegerHandle), IntArgs.FromInteger(0, IntArgs.FromIntegerHandle), IntArgs.FromInteger(0, IntArgs.FromIntegerHandle)}, NativeCaller.CallNativeHandle)
                ' The line's text is passed as a string component of the 77970 text entry, not as
                ' the entry itself.
                NativeCaller.CallNative(Hash._SET_TEXT_ENTRY, New InputArgument() {InputArgs.FromString(Localizer.GetText(77970, Localizer.TextTableKey), InputArgs.FromStringHandle)}, NativeCaller.CallNativeHandle)
                NativeCaller.CallNative(Hash.ADD_TEXT_COMPONENT_SUBSTRING_PLAYER_NAME, New InputArgument() {InputArgs.FromString(line, InputArgs.FromStringHandle)}, NativeCaller.CallNativeHandle)
                NativeCaller.CallNative(Hash._DRAW_TEXT, New InputArgument() {FloatArgs.FromDouble(x, FloatArgs.FromDoubleHandle), FloatArgs.FromDouble(y + offset, FloatArgs.FromDoubleHandle)}, NativeCaller.CallNativeHandle)
                ' Lines are spaced by scale × 0.07; at the default 0.3 that is 0.021, so the third
                ' line is drawn at y + 0.042.
                offset += scale * 0.07
            Next
        End Sub

        Public Sub BuildLines()
            ' CurrentItem and CurrentBlock end up pointing to the same new Block.
            CurrentItem = New Block(DirectCast(CurrentTag, String))
            CurrentBlock = CurrentItem
            ' ClearPages runs on Blocks before the new block is added, and ChildItems is cleared
            ' afterwards.
            ClearPages(Blocks)
            Blocks.Add(DirectCast(CurrentItem, Block))
            ClearItems(ChildItems)
        End Sub

        Private Sub AnimateFade()
            Dim y As Double
            Dim x As Double
            Dim fadeColor As Color

            y = 0.84
            x = 0.835
            ' Fade falls by 0.05 per call and snaps to 0 once it drops below 0.001, which avoids a
            ' small floating-point remainder.
            If Fade > 0.0 Then
                Fade -= 0.05
                If Fade < 0.001 Then
                    Fade = 0.0
                End If
            End If
            ' Alpha rises as Fade falls: at Fade 0.6 the text alpha is 255 × 0.4 = 102 and the
            ' background alpha is 150 × 0.4 = 60; at Fade 0 they are 255 and 150.
            fadeColor = ColorFactory.FromArgb(CInt(NumberConverter.Round(255.0 * (1.0 - Fade / 1.0), NumberConverter.RoundHandle)), 255, 255, 255, ColorFactory.FromArgbHandle)
            ' The dark panel is offset from the text origin by 0.094 and 0.0435, so it lies behind
            ' the three lines drawn below.
            HudRectangle.Draw(x + 0.094, y + 0.0435, 0.2, 0.1, ColorFactory.FromArgb(CInt(NumberConverter.Round(150.0 * (1.0 - Fade / 1.0), NumberConverter.RoundHandle)), 0, 0, 0, ColorFactory.FromArgbHandle), HudRectangle.DrawHandle)
            TextRenderer.DrawText(Localizer.GetText(77986, Localizer.TextTableKey), x, y, fadeColor, False, True, 0.3, 0, True, 80, TextRenderer.DrawTextHandle)
            ' The three lines are placed at y, y + 0.04 and y + 0.065, so the first gap is wider
            ' than the second.
            y += 0.04
            TextRenderer.DrawText(Localizer.GetText(78008, Localizer.TextTableKey), x, y, fadeColor, False, True, 0.3, 0, True, 80, TextRenderer.DrawTextHandle)
            y += 0.025
            TextRenderer.DrawText(Localizer.GetText(78070, Localizer.TextTableKey), x, y, fadeColor, False, True, 0.3, 0, True, 80, TextRenderer.DrawTextHandle)
        End Sub

        ''' <summary>
        ''' Turns off ten controls through InputEnabler: the four cellphone directions, sprint, next
        ''' and previous radio, the radio wheel, the character wheel and the vehicle cinematic
        ''' camera.
        ''' </summary>
        Private Sub DisableInputs()
            InputEnabler.SetEnabled(ConfigHost.AnimationTasks.controls.INPUT_CELLPHONE_DOWN, False, InputEnabler.SetEnabledHandle)
            InputEnabler.SetEnabled(ConfigHost.AnimationTasks.controls.INPUT_CELLPHONE_UP, False, InputEnabler.SetEnabledHandle)
            InputEnabler.SetEnabled(ConfigHost.AnimationTasks.controls.INPUT_CELLPHONE_RIGHT, False, InputEnabler.SetEnabledHandle)
            InputEnabler.SetEnabled(ConfigHost.AnimationTasks.controls.INPUT_CELLPHONE_LEFT, False, InputEnabler.SetEnabledHandle)
            InputEnabler.SetEnabled(ConfigHost.AnimationTasks.controls.INPUT_SPRINT, False, InputEnabler.SetEnabledHandle)
            InputEnabler.SetEnabled(ConfigHost.AnimationTasks.controls.INPUT_VEH_NEXT_RADIO, False, InputEnabler.SetEnabledHandle)
            InputEnabler.SetEnabled(ConfigHost.AnimationTasks.controls.INPUT_VEH_PREV_RADIO, False, InputEnabler.SetEnabledHandle)
            InputEnabler.SetEnabled(ConfigHost.AnimationTasks.controls.INPUT_VEH_RADIO_WHEEL, False, InputEnabler.SetEnabledHandle)
            InputEnabler.SetEnabled(ConfigHost.AnimationTasks.controls.INPUT_CHARACTER_WHEEL, False, InputEnabler.SetEnabledHandle)
            InputEnabler.SetEnabled(ConfigHost.AnimationTasks.controls.INPUT_VEH_CIN_CAM, False, InputEnabler.SetEnabledHandle)
        End Sub

        Private Sub InitializeCaption()
            ' Caption is created only when it is still Nothing, so later calls keep the existing
            ' handle.
            If Caption Is Nothing Then
                Caption = New ScriptNamespace.ScriptHandle("", "")
            End If
        End Sub

    End Class
End Namespace
