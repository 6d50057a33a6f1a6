' Draws one frame of the document's menu and keeps the state that goes with it. While HasNext is
' true it runs one-time setup steps guarded by flags, then draws. The drawing covers the current
' block's rows, a description panel for the selected row, the ItemNames list, a highlight over the
' selected row and a title bar. While it is false it undoes what the open path set: IsReadOnly and
' the control list switched off under the ema flag. The whole body sits in a Try with an empty
' Catch, so any exception ends the frame without drawing the rest.
Namespace Scripts
    Partial Public Class Document
        ''' <summary>
        ''' Row geometry flows through locals: y starts at the top, grows by lineHeight per row, and
        ''' the selected row's y is saved so its highlight can be drawn last, over its neighbours.
        ''' </summary>
        Public Sub DrawItemDescription()
            Dim currentTime As Date
            Dim elapsed As TimeSpan

            ' emo is refreshed in the im.gpa(im.gov) branch below, followed by the same iir call.
            ' So for the first frames after that refresh, this check repeats the call while the
            ' measure stays under 500.
            currentTime = GameClock.glq(GameClock.glp)
            elapsed = ElapsedCalculator.gnk(currentTime, emo, ElapsedCalculator.gnj)
            If SpanCalculator.gno(elapsed, SpanCalculator.gnl) < 500 Then Notifier2.ijl(Me, Notifier2.iir)

            Try
                ' Throttles the writes: they run only when IsDirty is set and the measure since
                ' LastUpdateTime exceeds 200. LastUpdateTime is not changed here.
                If IsDirty Then
                    currentTime = GameClock.glq(GameClock.glp)
                    elapsed = ElapsedCalculator.gnk(currentTime, LastUpdateTime, ElapsedCalculator.gnj)
                    If SpanCalculator.gno(elapsed, SpanCalculator.gnl) > 200 Then
                        ' Cleared before the writes, so a write that throws is swallowed by the
                        ' inner Catch and not retried on later frames.
                        IsDirty = False
                        Try
                            Notifier2.ijl(Me, Notifier2.iis)
                            ' Writes two values under Caption with a section built from
                            ' CurrentTag: the position of ems within Blocks here, and
                            ' CurrentItemIndex on the next call.
                            Logger.gfj(Caption, Localizer.gdo(78114, Localizer.TextTableKey), StringJoiner.gec(Localizer.gdo(78148, Localizer.TextTableKey), CurrentTag, StringJoiner.geb), Localizer.gdo(Blocks.IndexOf(ems), Localizer.gdj), Logger.gfi)
                            Logger.gfj(Caption, Localizer.gdo(78162, Localizer.TextTableKey), StringJoiner.gec(Localizer.gdo(78148, Localizer.TextTableKey), CurrentTag, StringJoiner.geb), Localizer.gdo(CurrentItemIndex, Localizer.gdj), Logger.gfi)
                        Catch ex As Exception
                        End Try
                    End If
                End If

                ' HasNext selects between the open path (draw and set state) and the closed path
                ' in the Else branch (restore state).
                If HasNext Then
                    IsLocked = False
                    Notifier2.ijl(Me, Notifier2.iit)
                    Dim topOffset As Double = 0
                    ' topOffset is added to the y of nearly every drawn rectangle and text below
                    ' (custom-position descriptions and the ol.hjv call excepted). It pushes them
                    ' down by a fixed amount when LastSavedText is non-empty and im.gpa(im.goz)
                    ' holds. The same condition guards the later ol.hjv call that takes
                    ' LastSavedText.
                    If TextComparer.gfa(LastSavedText, "", False, TextComparer.gez) <> 0 AndAlso im.gpa(im.goz) Then topOffset = 0.038360000000000005

                    ' One-shot pass: the flag is cleared first, so even if the loop throws, the
                    ' pass does not run again.
                    If IsPageItemsPending Then
                        IsPageItemsPending = False
                        If Blocks.Count > 0 Then
                            For Each section As Block In Blocks
                                ' Looks up an element by the 77840 text before inserting. A block
                                ' that already has one is left alone, so a repeated pass adds no
                                ' duplicate.
                                If ElementLookup.gpl(section, Localizer.gdo(77840, Localizer.TextTableKey), ElementLookup.gpj) Is Nothing Then
                                    Dim firstElement As New DescriptionElement(Me, Localizer.gdo(77840, Localizer.TextTableKey), Localizer.gdo(78204, Localizer.TextTableKey), False)
                                    firstElement.TextColor = AccentColor
                                    firstElement.IsFocused = True
                                    ' Inserted at position 0, so this element becomes the block's
                                    ' first row, coloured with AccentColor and marked IsFocused.
                                    section.Items.Insert(0, firstElement)
                                End If
                                If ElementLookup.gpl(section, Localizer.gdo(77806, Localizer.TextTableKey), ElementLookup.gpj) Is Nothing Then
                                    Dim lastElement As New DescriptionElement(Me, Localizer.gdo(77806, Localizer.TextTableKey), Localizer.gdo(78214, Localizer.TextTableKey), False)
                                    lastElement.TextColor = AccentColor
                                    lastElement.IsFocused = True
                                    ' Inserting at the current item count appends the element as
                                    ' the block's last row, again only if the 77806 lookup finds
                                    ' none.
                                    section.Items.Insert(GetItemCount(section.Items), lastElement)
                                End If
                            Next
                        End If
                        ' These two calls run even when Blocks is empty, because they sit outside
                        ' the Count check.
                        Notifier2.ijl(Me, Notifier2.iiu)
                        Notifier2.ijl(Me, Notifier2.iiv)
                    End If

                    If IsEnabledState Then
                        ' One-shot restore of the stored block and item positions, only while
                        ' IsEnabledState is set; the flag is cleared before reading.
                        If IsIndexRestorePending Then
                            IsIndexRestorePending = False
                            Try
                                Notifier2.ijl(Me, Notifier2.iis)
                                ' Both integers are read under Caption with a section built from
                                ' the 78260 text plus CurrentTag, passing 0 and True along with
                                ' the key.
                                Dim blockIndex As Integer = StringWriter.goa(Caption, Localizer.gdo(78224, Localizer.TextTableKey), StringJoiner.gec(Localizer.gdo(78260, Localizer.TextTableKey), CurrentTag, StringJoiner.geb), 0, True, StringWriter.gnz)
                                Dim itemIndex As Integer = StringWriter.goa(Caption, Localizer.gdo(78276, Localizer.TextTableKey), StringJoiner.gec(Localizer.gdo(78260, Localizer.TextTableKey), CurrentTag, StringJoiner.geb), 0, True, StringWriter.gnz)
                                ' Blocks(blockIndex) is used unchecked. A stored value outside
                                ' Blocks throws into the empty Catch, which leaves CurrentItem and
                                ' both selected indexes as they were.
                                CurrentItem = Blocks(blockIndex)
                                ' SelectedIndex is fed itemIndex - 1 and CurrentItem.SelectedIndex
                                ' is fed itemIndex. Each goes through nested ij.goo calls together
                                ' with 0 and the last item position (item count - 1). For a stored
                                ' itemIndex of 3 the inputs are 2 and 3.
                                SelectedIndex = ij.goo(0, ij.goo(GetItemCount(CurrentItem.Items) - 1, itemIndex - 1, ij.gon), ij.gom)
                                CurrentItem.SelectedIndex = ij.goo(0, ij.goo(GetItemCount(CurrentItem.Items) - 1, itemIndex, ij.gon), ij.gom)
                            Catch ex As Exception
                            End Try
                        End If
                    End If

                    If im.gpa(im.gov) Then
                        Notifier2.ijl(Me, Notifier2.iiw)
                        ' Refreshing emo here is what keeps the iir call at the top of the method
                        ' repeating on the following frames.
                        emo = GameClock.glq(GameClock.glp)
                        Notifier2.ijl(Me, Notifier2.iir)
                        ' Maps the phone navigation controls and the vehicle cinematic camera
                        ' control to Down, Up, Right, Left and NumPad0 for ll.haj. Because this is
                        ' an ElseIf chain, at most one key is passed per frame, with Down checked
                        ' first.
                        If nz.hiq(ConfigHost.AnimationTasks.controls.INPUT_CELLPHONE_DOWN, False, nz.hip) Then
                            ll.haj(Me, System.Windows.Forms.Keys.Down, ll.hai)
                        ElseIf nz.hiq(ConfigHost.AnimationTasks.controls.INPUT_CELLPHONE_UP, False, nz.hip) Then
                            ll.haj(Me, System.Windows.Forms.Keys.Up, ll.hai)
                        ElseIf nz.hiq(ConfigHost.AnimationTasks.controls.INPUT_CELLPHONE_RIGHT, False, nz.hip) Then
                            ll.haj(Me, System.Windows.Forms.Keys.Right, ll.hai)
                        ElseIf nz.hiq(ConfigHost.AnimationTasks.controls.INPUT_CELLPHONE_LEFT, False, nz.hip) Then
                            ll.haj(Me, System.Windows.Forms.Keys.Left, ll.hai)
                        ElseIf nz.hiq(ConfigHost.AnimationTasks.controls.INPUT_VEH_CIN_CAM, False, nz.hip) Then
                            ll.haj(Me, System.Windows.Forms.Keys.NumPad0, ll.hai)
                        End If
                    Else
                        ' Outside that branch Fade is held at 1 on every open frame.
                        Fade = 1
                    End If

                    If IsExpanded Then
                        ' ema records that the controls below were switched off, so the closed
                        ' path knows to pass True for them once and then clear the flag.
                        ema = True
                        ' Passes False for 25 controls on every expanded frame. The closed path
                        ' passes True for the same list in the same order, so a control added here
                        ' must be added there too or it stays off.
                        InputEnabler.hkj(ConfigHost.AnimationTasks.controls.INPUT_COVER, False, InputEnabler.hki)
                        InputEnabler.hkj(ConfigHost.AnimationTasks.controls.INPUT_TALK, False, InputEnabler.hki)
                        InputEnabler.hkj(ConfigHost.AnimationTasks.controls.INPUT_PICKUP, False, InputEnabler.hki)
                        InputEnabler.hkj(ConfigHost.AnimationTasks.controls.INPUT_RELOAD, False, InputEnabler.hki)
                        InputEnabler.hkj(ConfigHost.AnimationTasks.controls.INPUT_MELEE_ATTACK_LIGHT, False, InputEnabler.hki)
                        InputEnabler.hkj(ConfigHost.AnimationTasks.controls.INPUT_ENTER, False, InputEnabler.hki)
                        InputEnabler.hkj(ConfigHost.AnimationTasks.controls.INPUT_VEH_EXIT, False, InputEnabler.hki)
                        InputEnabler.hkj(ConfigHost.AnimationTasks.controls.INPUT_PARACHUTE_DEPLOY, False, InputEnabler.hki)
                        InputEnabler.hkj(ConfigHost.AnimationTasks.controls.INPUT_PARACHUTE_DETACH, False, InputEnabler.hki)
                        InputEnabler.hkj(ConfigHost.AnimationTasks.controls.INPUT_FRONTEND_PAUSE, False, InputEnabler.hki)
                        InputEnabler.hkj(ConfigHost.AnimationTasks.controls.INPUT_INTERACTION_MENU, False, InputEnabler.hki)
                        InputEnabler.hkj(ConfigHost.AnimationTasks.controls.INPUT_VEH_PREV_RADIO, False, InputEnabler.hki)
                        InputEnabler.hkj(ConfigHost.AnimationTasks.controls.INPUT_VEH_NEXT_RADIO, False, InputEnabler.hki)
                        InputEnabler.hkj(ConfigHost.AnimationTasks.controls.INPUT_VEH_RADIO_WHEEL, False, InputEnabler.hki)
                        InputEnabler.hkj(ConfigHost.AnimationTasks.controls.INPUT_CONTEXT, False, InputEnabler.hki)
                        InputEnabler.hkj(ConfigHost.AnimationTasks.controls.INPUT_SELECT_WEAPON, False, InputEnabler.hki)
                        InputEnabler.hkj(ConfigHost.AnimationTasks.controls.INPUT_SELECT_WEAPON_AUTO_RIFLE, False, InputEnabler.hki)
                        InputEnabler.hkj(ConfigHost.AnimationTasks.controls.INPUT_SELECT_WEAPON_HANDGUN, False, InputEnabler.hki)
                        InputEnabler.hkj(ConfigHost.AnimationTasks.controls.INPUT_SELECT_WEAPON_HEAVY, False, InputEnabler.hki)
                        InputEnabler.hkj(ConfigHost.AnimationTasks.controls.INPUT_SELECT_WEAPON_MELEE, False, InputEnabler.hki)
                        InputEnabler.hkj(ConfigHost.AnimationTasks.controls.INPUT_SELECT_WEAPON_SHOTGUN, False, InputEnabler.hki)
                        InputEnabler.hkj(ConfigHost.AnimationTasks.controls.INPUT_SELECT_WEAPON_SMG, False, InputEnabler.hki)
                        InputEnabler.hkj(ConfigHost.AnimationTasks.controls.INPUT_SELECT_WEAPON_SNIPER, False, InputEnabler.hki)
                        InputEnabler.hkj(ConfigHost.AnimationTasks.controls.INPUT_SELECT_WEAPON_SPECIAL, False, InputEnabler.hki)
                        InputEnabler.hkj(ConfigHost.AnimationTasks.controls.INPUT_SELECT_WEAPON_UNARMED, False, InputEnabler.hki)
                    End If

                    'Attention text
                    If (IsExpanded OrElse IsSelectable) AndAlso TextComparer.gfa(_pendingText, "", False, TextComparer.gez) <> 0 Then
                        ' While expanded or selectable, _pendingText is passed to DelayRunner.gtm
                        ' with 100 on every frame. It is blanked once the measure since ely
                        ' exceeds 1000, which ends the calls. ely is not set in this method.
                        DelayRunner.gtm(_pendingText, 100, DelayRunner.gtl)
                        currentTime = GameClock.glq(GameClock.glp)
                        elapsed = ElapsedCalculator.gnk(currentTime, ely, ElapsedCalculator.gnj)
                        If SpanCalculator.gno(elapsed, SpanCalculator.gnl) > 1000 Then _pendingText = ""
                    End If
                    pz.hoa(Not IsHidden, pz.hny)
                    ' IsReadOnly marks that pz.hoa has been called with Not IsHidden. The closed
                    ' path uses it to call pz.hoa(True) once.
                    IsReadOnly = True

                    currentTime = GameClock.glq(GameClock.glp)
                    elapsed = ElapsedCalculator.gnk(currentTime, CurrentItem.CreatedAt, ElapsedCalculator.gnj)
                    ' CurrentItem.CreatedAt is moved to the current time whenever more than 100
                    ' has passed since it was last set.
                    If SpanCalculator.gno(elapsed, SpanCalculator.gnl) > 100 Then CurrentItem.CreatedAt = GameClock.glq(GameClock.glp)

                    Dim longestText As Integer = 0
                    For Each entry As DescriptionElement In CurrentItem.Items
                        ' longestText ends as the largest ControlOps.gqs result over the block's
                        ' entries, or 0 for an empty block.
                        If ControlOps.gqs(ExceptionText.gey(entry, ExceptionText.geq), ControlOps.gpy) > longestText Then longestText = ControlOps.gqs(ExceptionText.gey(entry, ExceptionText.geq), ControlOps.gpy)
                    Next
                    ' In VB, / on two Integers yields a Double, so a longestText of 60 gives 1.25
                    ' rather than 1. With ScaleX = ScaleY = 1, the second factor is 1.1.
                    Dim widthScale As Double = mi.hdc(1.0, longestText / 48, mi.hcy) * (ScaleX * ScaleY + 0.1)

                    ' Layout constants are in the same units as the rectangle and text positions
                    ' passed to HudRectangle.hpj and TextRenderer.hpl. With ScaleX = 1, lineHeight
                    ' is 0.028.
                    Dim leftX As Double = 0.015 + MinimumWidth
                    Dim lineHeight As Double = 0.028 * ScaleX
                    Dim y As Double = 0.025 + [end]
                    Dim width As Double = OffsetX * widthScale
                    Dim height As Double = 0.027
                    ' With height 0.027, halfHeight is 0.0115. Both halves sit slightly under half
                    ' the size, and they are added to leftX and y to get the rectangle positions.
                    Dim halfWidth As Double = width * 0.5 - 0.003
                    Dim halfHeight As Double = height * 0.5 - 0.002
                    Dim selectedY As Double = y
                    Dim titleY As Double = y
                    Dim titleX As Double = leftX
                    ' The computed row width is stored back into OffsetY for later reads.
                    OffsetY = width
                    ' titleY and titleX keep the starting position for the title bar. A non-empty
                    ' Title then pushes the rows down by lineHeight * 1.5 * ScaleX. ScaleX appears
                    ' twice: at ScaleX = 1 the gap is 0.042, at 2 it is 0.168.
                    If TextComparer.gfa(CurrentItem.Title, "", False, TextComparer.gez) <> 0 Then y += lineHeight * 1.5 * ScaleX

                    Dim selected As DescriptionElement = Nothing
                    ' CShort limits the row count to the Short range. For an empty Items list
                    ' lastIndex is -1 and the loop body never runs.
                    Dim lastIndex As Short = CShort(GetItemCount(CurrentItem.Items) - 1)
                    For index As Short = 0 To lastIndex
                        Dim element As DescriptionElement = CurrentItem.Items(index)
                        ' Rows whose text matches any of three localized strings and whose colour
                        ' equals ColorFactory2.guq(guk) are recoloured with AccentColor. A row
                        ' already in another colour keeps it.
                        If (TextComparer.gfa(element.Text, Localizer.gdo(5096, Localizer.TextTableKey), False, TextComparer.gez) = 0 OrElse
                            TextComparer.gfa(element.Text, Localizer.gdo(21478, Localizer.TextTableKey), False, TextComparer.gez) = 0 OrElse
                            TextComparer.gfa(element.Text, Localizer.gdo(21538, Localizer.TextTableKey), False, TextComparer.gez) = 0) AndAlso
                            ColorEquality.hvz(element.TextColor, ColorFactory2.guq(ColorFactory2.guk), ColorEquality.hvy) Then
                            element.TextColor = AccentColor
                        End If

                        ' Non-selected rows are drawn immediately. The selected row is only
                        ' remembered here, so its highlight is drawn later on top.
                        If CurrentItem.SelectedIndex <> index Then
                            ' The background colour combines the element's Alpha with the three
                            ' channels of its BackColor.
                            HudRectangle.hpj(leftX + halfWidth, y + halfHeight + topOffset, width, height, ColorFactory.ghe(element.Alpha, ColorChannels.gki(element.BackColor, ColorChannels.gkf), ColorChannels.gki(element.BackColor, ColorChannels.gkg), ColorChannels.gki(element.BackColor, ColorChannels.gkh), ColorFactory.ghd), HudRectangle.hpi)
                            ' RowSize and TextPosition are written back on each drawn row so other
                            ' code can read where the row landed this frame.
                            element.RowSize.X = CSng(width)
                            element.RowSize.Y = CSng(height)
                            element.TextPosition.X = CSng(leftX + 0.0025)
                            element.TextPosition.Y = CSng(y + topOffset)
                            ' Rows with IsEnabled False are drawn at 0.3 * ScaleX, shifted 0.0025
                            ' right. Enabled rows use 0.25 * ScaleX, shifted 0.0005 left.
                            If Not element.IsEnabled Then
                                TextRenderer.hpl(Identity.hfg(element, Identity.hev), leftX + 0.0025, y + topOffset, element.TextColor, False, True, 0.3 * ScaleX, 0, True, 80, TextRenderer.hpk)
                            Else
                                TextRenderer.hpl(Identity.hfg(element, Identity.hev), leftX - 0.0005, y + topOffset, element.TextColor, False, True, 0.25 * ScaleX, 0, True, 80, TextRenderer.hpk)
                            End If
                        Else
                            selected = CurrentItem.Items(index)
                            selectedY = y
                        End If
                        ' y advances for the selected row too, leaving its slot empty for the
                        ' highlight drawn afterwards.
                        y += lineHeight
                    Next

                    If selected IsNot Nothing AndAlso GetStringCount(selected.Lines) > 0 Then
                        ' The bottom mode stacks the description lines under the list and advances
                        ' y, so ItemNames continue below them.
                        If selected.DescriptionPos = DescriptionElement.TDescriptionPosMode.bottom Then
                            Dim descScale As Double = 0.21 * selected.Multiplier
                            For Each line As String In selected.Lines
                                ' The band colour uses the same argument order as the row
                                ' background, with 150 in the Alpha slot and 0 in the channel
                                ' slots.
                                HudRectangle.hpj(leftX + halfWidth, y + halfHeight + topOffset, width, height * 0.7, ColorFactory.ghe(150, 0, 0, 0, ColorFactory.ghd), HudRectangle.hpi)
                                TextRenderer.hpl(line, leftX, y + topOffset, ColorFactory2.guq(ColorFactory2.guk), False, True, descScale, 0, True, 80, TextRenderer.hpk)
                                y += lineHeight
                            Next
                        ElseIf selected.DescriptionPos = DescriptionElement.TDescriptionPosMode.side OrElse
                               selected.DescriptionPos = DescriptionElement.TDescriptionPosMode.sideAutosize OrElse
                               selected.DescriptionPos = DescriptionElement.TDescriptionPosMode.sideAutosizeYFix Then
                            ' Side modes place the panel to the right of the rows, starting at
                            ' leftX + halfWidth * 2 + spacing. They do not advance y.
                            Dim descWidth As Double = width
                            Dim descScale As Double = 0.21 * selected.Multiplier
                            If selected.DescriptionPos = DescriptionElement.TDescriptionPosMode.sideAutosize OrElse
                               selected.DescriptionPos = DescriptionElement.TDescriptionPosMode.sideAutosizeYFix Then
                                ' The autosize modes take their width from wz.ijn over the lines
                                ' and scale instead of the row width.
                                descWidth = wz.ijn(selected.Lines, descScale, wz.ijm)
                            End If
                            Dim lineFactor As Double = 0.5
                            ' lineFactor shifts the panel's box down relative to the selected row.
                            If selected.DescriptionPos = DescriptionElement.TDescriptionPosMode.sideAutosizeYFix Then lineFactor = 1.6
                            Dim descY As Double = selectedY
                            Dim spacing As Double = selected.Spacing
                            Dim boxWidth As Double = descWidth + selected.Gap
                            Dim boxHeight As Double = height * 0.7 * selected.Multiplier * GetStringCount(selected.Lines)
                            ' With Multiplier 1, ScaleX 1 and 3 lines, the step per line is 0.0196
                            ' and boxHeight is 0.0567. boxY is selectedY + 0.0294 + Offset for
                            ' factor 0.5, or selectedY + 0.09408 + Offset for 1.6.
                            Dim boxY As Double = descY + lineHeight * 0.7 * selected.Multiplier * GetStringCount(selected.Lines) * lineFactor + selected.Offset
                            HudRectangle.hpj(leftX + halfWidth * 2 + spacing + boxWidth * 0.5, boxY, boxWidth, boxHeight, ColorFactory.ghe(150, 0, 0, 0, ColorFactory.ghd), HudRectangle.hpi)
                            For Each line As String In selected.Lines
                                TextRenderer.hpl(line, leftX + halfWidth * 2 + spacing, descY + topOffset, ColorFactory2.guq(ColorFactory2.guk), False, True, descScale, 0, True, 80, TextRenderer.hpk)
                                descY += lineHeight * 0.7 * selected.Multiplier
                            Next
                        ElseIf selected.DescriptionPos = DescriptionElement.TDescriptionPosMode.custom Then
                            ' Custom mode uses the element's own Position instead of the list
                            ' layout, so topOffset is not applied; the box keeps the row width.
                            Dim customY As Double = selected.Position.Y
                            Dim descScale As Double = 0.21 * selected.Multiplier
                            For Each line As String In selected.Lines
                                HudRectangle.hpj(selected.Position.X, customY + halfHeight, width, height * 0.7 * selected.Multiplier, ColorFactory.ghe(150, 0, 0, 0, ColorFactory.ghd), HudRectangle.hpi)
                                TextRenderer.hpl(line, selected.Position.X, customY, ColorFactory2.guq(ColorFactory2.guk), False, True, descScale, 0, True, 80, TextRenderer.hpk)
                                customY += lineHeight * 0.7 * selected.Multiplier
                            Next
                        End If
                    End If

                    If ItemNames.Count > 0 Then
                        For Each itemName As String In ItemNames
                            HudRectangle.hpj(leftX + halfWidth, y + halfHeight + topOffset, width, height * 0.7, ColorFactory.ghe(150, 0, 0, 0, ColorFactory.ghd), HudRectangle.hpi)
                            ' ItemNames text uses a fixed 0.21 scale that ignores ScaleX, while
                            ' the rows scale with it.
                            TextRenderer.hpl(itemName, leftX, y + topOffset, ColorFactory2.guq(ColorFactory2.guk), False, True, 0.21, 0, True, 80, TextRenderer.hpk)
                            y += lineHeight
                        Next
                    End If

                    If selected IsNot Nothing Then
                        ' Rewinds y to the saved selected row.
                        y = selectedY
                        ' Four rectangles are stacked from largest to smallest: FocusColor,
                        ' HoverColor, PressedColor, then a fill with 200 in the Alpha slot and 255
                        ' in the channel slots. Each later one covers the middle of the earlier,
                        ' leaving rings of colour.
                        HudRectangle.hpj(leftX + halfWidth, y + halfHeight + topOffset, width + 0.0085, height + 0.017, FocusColor, HudRectangle.hpi)
                        HudRectangle.hpj(leftX + halfWidth, y + halfHeight + topOffset, width + 0.005, height + 0.01, HoverColor, HudRectangle.hpi)
                        HudRectangle.hpj(leftX + halfWidth, y + halfHeight + topOffset, width + 0.0025, height + 0.005, PressedColor, HudRectangle.hpi)
                        HudRectangle.hpj(leftX + halfWidth, y + halfHeight + topOffset, width, height, ColorFactory.ghe(200, 255, 255, 255, ColorFactory.ghd), HudRectangle.hpi)
                        ' The text and the TextPosition/RowSize updates go to the object returned
                        ' by lm.ham(Me, lm.hal), not to the selected local.
                        TextRenderer.hpl(Identity.hfg(lm.ham(Me, lm.hal), Identity.hev), leftX, y + topOffset, lm.ham(Me, lm.hal).HighlightColor, False, True, 0.3 * ScaleX, 0, True, 80, TextRenderer.hpk)
                        lm.ham(Me, lm.hal).TextPosition.X = CSng(leftX)
                        lm.ham(Me, lm.hal).TextPosition.Y = CSng(y + topOffset)
                        lm.ham(Me, lm.hal).RowSize.X = CSng(width)
                        lm.ham(Me, lm.hal).RowSize.Y = CSng(height)
                    End If

                    If TextComparer.gfa(LastSavedText, "", False, TextComparer.gez) <> 0 AndAlso im.gpa(im.goz) Then
                        ' Runs under the same condition that set topOffset, so the rows were
                        ' already moved down by it.
                        ol.hjv(LastSavedText, New GTA.Math.Vector2(-0.004F, 0.0005F), New GTA.Math.Vector2(0.303F, 0.137F), 0.0, ColorFactory2.guq(ColorFactory2.guk), 100, 0, 0, 1.0, Nothing, ol.hju)
                    End If

                    If IsVisible Then
                        ' titleScale widens the bar for long titles. The title length is divided
                        ' by 38 as a Double, so 57 characters give 1.5 as the second argument to
                        ' mi.hdc.
                        Dim titleScale As Double = mi.hdc(1.0, ControlOps.gqs(CurrentItem.Title, ControlOps.gpy) / 38, mi.hcy)
                        ' With width 0.2 and titleScale 1, the outer bar is 0.209 wide with
                        ' outerHalf 0.0985, and the inner bar is 0.203 wide with innerHalf 0.0985.
                        ' Outer height is 0.04185 and inner height 0.03105.
                        Dim outerHalf As Double = width * 1.045 * titleScale * 0.5 - 0.006
                        Dim innerHalf As Double = width * 1.015 * titleScale * 0.5 - 0.003
                        HudRectangle.hpj(leftX + outerHalf, titleY + halfHeight + topOffset, width * 1.045 * titleScale, height * 1.55, BorderColor, HudRectangle.hpi)
                        HudRectangle.hpj(leftX + innerHalf, titleY + halfHeight + topOffset, width * 1.015 * titleScale, height * 1.15, HighlightColor, HudRectangle.hpi)
                        ' The title text joins Title and Description, nudged slightly left and up
                        ' from the stored title position.
                        TextRenderer.hpl(StringJoiner.gec(CurrentItem.Title, Description, StringJoiner.geb), titleX - halfWidth * 0.02, titleY - halfHeight * 0.3 + topOffset, ShadowColor, False, True, 0.4 * ScaleX, 0, True, 80, TextRenderer.hpk)
                    End If
                    uy.idr(Me, uy.ido)
                Else
                    ' Closed path: each restore step is guarded by the flag the open path set, so
                    ' it runs once per close rather than on every frame.
                    Fade = 1
                    If IsReadOnly Then
                        IsReadOnly = False
                        pz.hoa(True, pz.hny)
                    End If
                    If ema Then
                        ' Passes True for the same 25 controls the expanded path set to False, in
                        ' the same order.
                        InputEnabler.hkj(ConfigHost.AnimationTasks.controls.INPUT_COVER, True, InputEnabler.hki)
                        InputEnabler.hkj(ConfigHost.AnimationTasks.controls.INPUT_TALK, True, InputEnabler.hki)
                        InputEnabler.hkj(ConfigHost.AnimationTasks.controls.INPUT_PICKUP, True, InputEnabler.hki)
                        InputEnabler.hkj(ConfigHost.AnimationTasks.controls.INPUT_RELOAD, True, InputEnabler.hki)
                        InputEnabler.hkj(ConfigHost.AnimationTasks.controls.INPUT_MELEE_ATTACK_LIGHT, True, InputEnabler.hki)
                        InputEnabler.hkj(ConfigHost.AnimationTasks.controls.INPUT_ENTER, True, InputEnabler.hki)
                        InputEnabler.hkj(ConfigHost.AnimationTasks.controls.INPUT_VEH_EXIT, True, InputEnabler.hki)
                        InputEnabler.hkj(ConfigHost.AnimationTasks.controls.INPUT_PARACHUTE_DEPLOY, True, InputEnabler.hki)
                        InputEnabler.hkj(ConfigHost.AnimationTasks.controls.INPUT_PARACHUTE_DETACH, True, InputEnabler.hki)
                        InputEnabler.hkj(ConfigHost.AnimationTasks.controls.INPUT_FRONTEND_PAUSE, True, InputEnabler.hki)
                        InputEnabler.hkj(ConfigHost.AnimationTasks.controls.INPUT_INTERACTION_MENU, True, InputEnabler.hki)
                        InputEnabler.hkj(ConfigHost.AnimationTasks.controls.INPUT_VEH_PREV_RADIO, True, InputEnabler.hki)
                        InputEnabler.hkj(ConfigHost.AnimationTasks.controls.INPUT_VEH_NEXT_RADIO, True, InputEnabler.hki)
                        InputEnabler.hkj(ConfigHost.AnimationTasks.controls.INPUT_VEH_RADIO_WHEEL, True, InputEnabler.hki)
                        InputEnabler.hkj(ConfigHost.AnimationTasks.controls.INPUT_CONTEXT, True, InputEnabler.hki)
                        InputEnabler.hkj(ConfigHost.AnimationTasks.controls.INPUT_SELECT_WEAPON, True, InputEnabler.hki)
                        InputEnabler.hkj(ConfigHost.AnimationTasks.controls.INPUT_SELECT_WEAPON_AUTO_RIFLE, True, InputEnabler.hki)
                        InputEnabler.hkj(ConfigHost.AnimationTasks.controls.INPUT_SELECT_WEAPON_HANDGUN, True, InputEnabler.hki)
                        InputEnabler.hkj(ConfigHost.AnimationTasks.controls.INPUT_SELECT_WEAPON_HEAVY, True, InputEnabler.hki)
                        InputEnabler.hkj(ConfigHost.AnimationTasks.controls.INPUT_SELECT_WEAPON_MELEE, True, InputEnabler.hki)
                        InputEnabler.hkj(ConfigHost.AnimationTasks.controls.INPUT_SELECT_WEAPON_SHOTGUN, True, InputEnabler.hki)
                        InputEnabler.hkj(ConfigHost.AnimationTasks.controls.INPUT_SELECT_WEAPON_SMG, True, InputEnabler.hki)
                        InputEnabler.hkj(ConfigHost.AnimationTasks.controls.INPUT_SELECT_WEAPON_SNIPER, True, InputEnabler.hki)
                        InputEnabler.hkj(ConfigHost.AnimationTasks.controls.INPUT_SELECT_WEAPON_SPECIAL, True, InputEnabler.hki)
                        InputEnabler.hkj(ConfigHost.AnimationTasks.controls.INPUT_SELECT_WEAPON_UNARMED, True, InputEnabler.hki)
                        ' Clearing ema stops these calls from repeating until the menu is expanded
                        ' again.
                        ema = False
                    End If
                End If
            Catch ex As Exception
            End Try
        End Sub

    End Class
End Namespace
