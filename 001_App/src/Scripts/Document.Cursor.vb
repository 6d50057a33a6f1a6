' Moves and remembers the selection cursor inside the document's current block of items, and finds
' items by their icon. Every method casts CurrentItem to Block on each access, so CurrentItem must
' hold a Block whenever they run. SaveCursor and RestoreCursor share the document-level
' SelectedIndex and HasNext flag: SaveCursor records the index only while HasNext is True, and
' RestoreCursor sets HasNext back to True when it finishes. Two shared helpers draw a filled
' rectangle through a native call and split text into lines of roughly 80 characters, returning
' how many lines result.
Imports System.Drawing

Namespace Scripts
    Partial Public Class Document

        ''' <summary>
        ''' Steps the block's SelectedIndex one item at a time in the chosen direction, wrapping at
        ''' either end, for as long as the item under the cursor has IsEnabled set. It stops on the
        ''' first item whose IsEnabled is False, or after a full lap back to the start. Example:
        ''' with 4 items, a start of 3 and forward True, the index goes 3 to 0 by wrapping, then 1,
        ''' and so on.
        ''' </summary>
        Private Sub MoveCursorBack(forward As Boolean)
            ' The start index is captured before any move so the loop can detect a full lap and
            ' return instead of cycling forever when every item is enabled.
            Dim startIndex As Short = CShort(CType(CurrentItem, Block).SelectedIndex)

            Try
                Do While CType(CurrentItem, Block).Items(CType(CurrentItem, Block).SelectedIndex).IsEnabled
                    If forward Then
                        CType(CurrentItem, Block).SelectedIndex += 1
                        If CType(CurrentItem, Block).SelectedIndex > CType(CurrentItem, Block).Items.Count - 1 Then
                            CType(CurrentItem, Block).SelectedIndex = 0
                        End If
                    Else
                        CType(CurrentItem, Block).SelectedIndex -= 1
                        If CType(CurrentItem, Block).SelectedIndex < 0 Then
                            ' Wrapping below zero lands on the last index as counted by
                            ' GetItemCount.
                            CType(CurrentItem, Block).SelectedIndex = GetItemCount(CType(CurrentItem, Block).Items) - 1
                        End If
                    End If

                    If CType(CurrentItem, Block).SelectedIndex = startIndex Then
                        Return
                    End If
                Loop
            Catch ex As Exception
                ' Any exception is logged and reported, and the index stays wherever the loop left
                ' it.
                ExceptionLogger.Log(ex, ExceptionLogger.LogHandler)
                ErrorReporter.Report(ErrorReporter.ReportHandler)
            End Try
        End Sub

        ''' <summary>
        ''' Returns Nothing after showing a message when the block has no items. Otherwise an
        ''' out-of-range index is clamped to 0 before indexing. Example: with 3 items and
        ''' SelectedIndex 5, the index becomes 0 and the first item is returned.
        ''' </summary>
        Public Function GetCurrentItem() As DescriptionElement

            If GetItemCount(CType(CurrentItem, Block).Items) = 0 Then
                DirectoryHelper.ShowMessage(Localizer.GetText(77904, Localizer.TextTableKey), DirectoryHelper.ShowMessageHandler)
                Return Nothing
            End If

            If CType(CurrentItem, Block).SelectedIndex < 0 OrElse CType(CurrentItem, Block).SelectedIndex > CType(CurrentItem, Block).Items.Count - 1 Then
                CType(CurrentItem, Block).SelectedIndex = 0
            End If

            Return CType(CurrentItem, Block).Items(CType(CurrentItem, Block).SelectedIndex)
        End Function

        Public Sub SaveCursor()
            ' Because HasNext is cleared here, repeated calls before RestoreCursor keep the first
            ' saved index rather than overwriting it.
            If HasNext Then
                HasNext = False
                SelectedIndex = CType(CurrentItem, Block).SelectedIndex
            End If
        End Sub

        Public Sub RestoreCursor()
            ' The saved index is written back first; if the item at that index has one particular
            ' localized text, the cursor moves one item further when a next item exists.
            CType(CurrentItem, Block).SelectedIndex = SelectedIndex

            Try

                If TextComparer.Compare(DirectCast(CType(CurrentItem, Block).Items(SelectedIndex).Text, String), Localizer.GetText(12314, Localizer.TextTableKey), False, TextComparer.CompareHandler) = 0 Then
                    If SelectedIndex + 1 < GetItemCount(CType(CurrentItem, Block).Items) Then
                        SelectedIndex += 1
                        CType(CurrentItem, Block).SelectedIndex = SelectedIndex
                    End If
                End If
            Catch ex As Exception
                ExceptionLogger.Log(ex, ExceptionLogger.LogHandler)
                ErrorReporter.Report(ErrorReporter.ReportHandler)
            End Try

            Try

                ' When GetPageCount reports more than one page, a cursor resting on the first or
                ' last item is replaced by the result of IntegerOps.Combine on 1 or 0 and the item
                ' count less one or two.
                If GetPageCount(Blocks) > 1 Then
                    If CType(CurrentItem, Block).SelectedIndex = 0 Then
                        CType(CurrentItem, Block).SelectedIndex = IntegerOps.Combine(1, GetItemCount(CType(CurrentItem, Block).Items) - 1, IntegerOps.SecondHandler)
                    ElseIf CType(CurrentItem, Block).SelectedIndex = CType(CurrentItem, Block).Items.Count - 1 Then
                        CType(CurrentItem, Block).SelectedIndex = IntegerOps.Combine(0, GetItemCount(CType(CurrentItem, Block).Items) - 2, IntegerOps.FirstHandler)
                    End If
                End If
            Catch ex As Exception
                ExceptionLogger.Log(ex, ExceptionLogger.LogHandler)
                ' On failure both the saved and the live index fall back to 0.
                SelectedIndex = 0
                CType(CurrentItem, Block).SelectedIndex = 0
                ErrorReporter.Report(ErrorReporter.ReportHandler)
            End Try

            ' Clears the pending text and refreshes the control. Setting HasNext last lets the
            ' next SaveCursor record again.
            _pendingText = ""
            InteriorControl.Refresh(Me, True, InteriorControl.RefreshHandler)
            HasNext = True
        End Sub

        ''' <summary>
        ''' Matches each item's Icon against value by reference. There is no early exit, so the last
        ''' match across all blocks decides both CurrentItem and its SelectedIndex. If nothing
        ''' matches, the selection stays unchanged.
        ''' </summary>
        Public Sub SelectItemByValue(value As Object)
            For Each currentBlock As Block In Blocks
                For Each item As DescriptionElement In currentBlock.Items
                    If item.Icon Is value Then
                        CurrentItem = currentBlock
                        CType(CurrentItem, Block).SelectedIndex = currentBlock.Items.IndexOf(item)
                    End If
                Next
            Next
        End Sub

        Public Shared Sub DrawRectangle(x As Double, y As Double, width As Double, height As Double, fillColor As Color)
            ' A default Color value is treated as unset and replaced with the color that
            ' ColorFactory2 creates.
            If ColorEquality.AreEqual(fillColor, New Color(), ColorEquality.EqualHandler) Then
                fillColor = ColorFactory2.Create(ColorFactory2.CreateHandler)
            End If

            ' Arguments are positional: x, y, width and height as floats, then the red, green,
            ' blue and alpha channels as integers, in that order.
            NativeCaller.Invoke(GTA.Native.Hash.DRAW_RECT, New GTA.Native.InputArgument() {
                FloatArgs.FromDouble(x, FloatArgs.FromDoubleHandler),
                FloatArgs.FromDouble(y, FloatArgs.FromDoubleHandler),
                FloatArgs.FromDouble(width, FloatArgs.FromDoubleHandler),
                FloatArgs.FromDouble(height, FloatArgs.FromDoubleHandler),
                NativeArgFactory.FromInteger(ColorChannels.GetChannel(fillColor, ColorChannels.RedHandler), NativeArgFactory.FromIntegerHandler),
                NativeArgFactory.FromInteger(ColorChannels.GetChannel(fillColor, ColorChannels.GreenHandler), NativeArgFactory.FromIntegerHandler),
                NativeArgFactory.FromInteger(ColorChannels.GetChannel(fillColor, ColorChannels.BlueHandler), NativeArgFactory.FromIntegerHandler),
                NativeArgFactory.FromInteger(ColorChannels.GetChannel(fillColor, ColorChannels.AlphaHandler), NativeArgFactory.FromIntegerHandler)
            }, NativeCaller.InvokeHandler)
        End Sub

        ''' <summary>
        ''' Substitutes one localized text, with the replacement chosen by alternate, then walks the
        ''' result one character at a time, building lines.
        ''' </summary>
        Public Shared Function BuildDisplayLines(value As Object, Optional alternate As Boolean = True) As Object
            Dim lines As New List(Of String)
            Dim current As String = ""

            If alternate Then
                value = StringReplacer.Replace(value, Localizer.GetText(75206, Localizer.TextTableKey), Localizer.GetText(45370, Localizer.TextTableKey), StringReplacer.ReplaceHandler)
            Else
                value = StringReplacer.Replace(value, Localizer.GetText(75206, Localizer.TextTableKey), Localizer.GetText(42712, Localizer.TextTableKey), StringReplacer.ReplaceHandler)
            End If

            ' Set once the current line passes 80 characters, so the line ends at the next break
            ' character rather than at once.
            Dim waitingForBreak As Boolean = False
            Dim source As String = DirectCast(value, String)
            Dim position As Integer = 0

            Do While position < ControlOps.Length(source, ControlOps.LengthHandler)
                Dim ch As String = Hasher.ToText(Substringer.CharAt(source, position, Substringer.CharAtHandler), Hasher.ToTextHandler)

                ' The character matching text 42712 is never appended and always ends the line.
                ' Every other character, including one matching 45370, is added first.
                If TextComparer.Compare(ch, Localizer.GetText(42712, Localizer.TextTableKey), False, TextComparer.CompareHandler) <> 0 Then
                    current = StringJoiner.Join(current, ch, StringJoiner.JoinHandler)
                End If

                ' Example: after 81 ordinary characters, waitingForBreak is set. A following
                ' character that matches 45370 is appended and ends the line at 82 characters.
                If ControlOps.Length(current, ControlOps.LengthHandler) > 80 OrElse TextComparer.Compare(ch, Localizer.GetText(42712, Localizer.TextTableKey), False, TextComparer.CompareHandler) = 0 Then
                    If TextComparer.Compare(ch, Localizer.GetText(42712, Localizer.TextTableKey), False, TextComparer.CompareHandler) = 0 OrElse TextComparer.Compare(ch, Localizer.GetText(45370, Localizer.TextTableKey), False, TextComparer.CompareHandler) = 0 Then
                        waitingForBreak = False
                        lines.Add(current)
                        current = ""
                    Else
                        If Not waitingForBreak Then
                            waitingForBreak = True
                        End If
                    End If
                End If

                If waitingForBreak Then
                    If TextComparer.Compare(ch, Localizer.GetText(45370, Localizer.TextTableKey), False, TextComparer.CompareHandler) = 0 OrElse TextComparer.Compare(ch, Localizer.GetText(42712, Localizer.TextTableKey), False, TextComparer.CompareHandler) = 0 Then
                        waitingForBreak = False
                        lines.Add(current)
                        current = ""
                    End If
                End If

                position += 1
            Loop

            ' Leftover text becomes the final line. If PromptState matches it, an extra localized
            ' line is added before it, and one localized text inside it is replaced with another.
            If TextComparer.Compare(current, "", False, TextComparer.CompareHandler) <> 0 Then
                If PromptState.Matches(current, Localizer.GetText(77942, Localizer.TextTableKey), PromptState.MatchesHandler) Then
                    lines.Add(Localizer.GetText(75302, Localizer.TextTableKey))
                    current = StringReplacer.Replace(current, Localizer.GetText(77942, Localizer.TextTableKey), Localizer.GetText(77962, Localizer.TextTableKey), StringReplacer.ReplaceHandler)
                End If

                lines.Add(current)
                current = ""
            End If

            ' Callers receive only the number of lines, boxed as Object.
            Return lines.Count
        End Function

    End Class
End Namespace
