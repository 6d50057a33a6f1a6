' Holds the state of a paged, selectable list of Blocks: shared colour settings, per-instance
' flags, the list of Blocks and the currently shown one (CurrentItem). Three prompt helpers stamp
' LastInputTime, optionally show a prompt, read text through Game.GetUserInput and fall back to
' the caller's value when the input is unusable. UpdateSelectionState compares CurrentItem and its
' SelectedIndex against the last seen values, and sets IsDirty and LastUpdateTime when either
' changes. NavigatePrevious and NavigateNext move between Blocks or repair an out-of-range
' SelectedIndex, wrapping or clamping by IsWrapEnabled, and rebuild the page Description. Every
' method that touches CurrentItem casts it to Block, so it must hold a Block before any of them
' runs.
Imports System.Drawing
Imports System.Windows.Forms
Imports GTA

Namespace Scripts
    Partial Public Class Document
        Public Shared BorderColor As Color = Color.FromArgb(200, 0, 0, 0)
        Public Shared HighlightColor As Color = Color.FromArgb(200, 255, 255, 255)
        Public Shared ShadowColor As Color = ColorFactory2.BaseColor
        Public Shared LastSavedText As Object = ""
        Public Shared EmptyText As Object = ""
        ''' <summary>
        ''' Cached result of the file check; it is only meaningful after CheckSavedFileExists has
        ''' run at least once.
        ''' </summary>
        Private Shared SavedFileExists As Boolean = False
        ''' <summary>
        ''' Starts True so the first CheckSavedFileExists call goes to disk; setting it True again
        ''' forces a fresh check.
        ''' </summary>
        Private Shared IsRefreshPending As Boolean = True
        Public IsVisible As Boolean
        Public IsEnabledState As Boolean
        Public LastUpdateTime As DateTime
        Public IsDirty As Boolean
        ''' <summary>
        ''' Stored as Object behind the filter property; the getter uses DirectCast, so a non-String
        ''' value would throw InvalidCastException, while Nothing comes back as Nothing.
        ''' </summary>
        Private _filter As Object
        Public IsLocked As Boolean
        Public Shared FocusColor As Color = Color.FromArgb(200, 0, 0, 0)
        Public Shared HoverColor As Color = Color.FromArgb(200, 25, 200, 255)
        Public Shared PressedColor As Color = Color.FromArgb(200, 0, 0, 0)
        Public OffsetX As Double
        Public OffsetY As Double
        Public CurrentTag As Object
        Private IsTracked As Boolean
        Public LastInputTime As DateTime
        Public IsExpanded As Boolean
        Public IsSelectable As Boolean
        Private _pendingText As Object
        Private _pendingTime As DateTime
        Public IsHidden As Boolean
        Private _isSuspended As Boolean
        Public DefaultValue As Object
        Private Description As Object
        Public HasPrevious As Boolean
        Public HasNext As Boolean
        Private SelectedIndex As Integer
        Public IsAnimating As Boolean
        Public AnimationStartTime As DateTime
        Public Depth As Integer
        Public Blocks As List(Of Block)
        Public ScaleX As Double
        Public ScaleY As Double
        Private IsPageItemsPending As Boolean
        Private Fade As Double
        Private _fadeStartTime As DateTime
        Public Shared AccentColor As Color = Color.FromArgb(255, 154, 232, 255)
        Public Shared SecondaryAccentColor As Color = ColorFactory2.AltColor
        Public Shared TertiaryAccentColor As Color = ColorFactory2.BaseColor
        Private PreviousItem As Object
        Private CurrentItemIndex As Integer
        Private Caption As Object
        Private _subCaption As Object
        Private _savedBlocks As List(Of Block)
        ''' <summary>
        ''' Declared as Object, but every method here casts it to Block, so any other type makes
        ''' those casts throw.
        ''' </summary>
        Public CurrentItem As Object
        Public CurrentBlock As Object
        Public ChildItems As List(Of DescriptionElement)
        Private IsIndexRestorePending As Boolean
        Public IsReadOnly As Boolean
        Public MinimumWidth As Double
        Public MaximumWidth As Double
        Public IsWrapEnabled As Boolean
        Public ItemNames As List(Of String)
        Private Shared CurrentDocument As Object

        Public Property filter As String
            Get
                Return DirectCast(_filter, String)
            End Get
            Set(ByVal value As String)
                _filter = value
            End Set
        End Property

        ''' <summary>
        ''' Treats LastSavedText as a file path and touches the disk at most once per pending
        ''' refresh; later calls return the cached flag until IsRefreshPending is set True again.
        ''' File.Exists returns False for an empty or Nothing path rather than throwing.
        ''' </summary>
        Private Shared Function CheckSavedFileExists() As Boolean
            If IsRefreshPending Then
                IsRefreshPending = False
                SavedFileExists = IO.File.Exists(DirectCast(LastSavedText, String))
            End If
            Return SavedFileExists
        End Function

        Public Function IsRecentlyUpdated() As Boolean
            ' Example: with the last input stamped at 10:00:00.000, a call at 10:00:00.150 gives
            ' 150 < 200 and returns True, and a call at 10:00:00.250 returns False.
            Return DateTime.Now.Subtract(LastInputTime).TotalMilliseconds < 200.0
        End Function

        Public Function HasMatchingItem() As Boolean
            ' An empty Items list returns False; each item's Text must be a String or Nothing, or
            ' the cast throws.
            For Each item As DescriptionElement In DirectCast(CurrentItem, Block).Items
                If DirectCast(item.Text, String) = Localizer.GetText(77746, Localizer.TextTableKey) Then Return True
            Next
            Return False
        End Function

        ''' <summary>
        ''' Reads a whole number from the user despite the method's name. Example: input "42"
        ''' returns 42, while "abc", an empty entry or a cancelled entry returns value unchanged.
        ''' </summary>
        Public Function FindWindowIndex(ByVal value As Integer, Optional ByVal prompt As String = "", Optional ByVal title As String = "", Optional ByVal maxLength As Integer = 10) As Integer
            LastInputTime = DateTime.Now
            If prompt <> "" Then
                DirectoryHelper.ShowText(prompt)
            End If
            ' The title is passed as the default text.
            Dim input As String = Game.GetUserInput(title, maxLength)
            Dim parsed As Integer
            If Integer.TryParse(input, parsed) Then Return parsed
            Return value
        End Function

        ''' <summary>
        ''' Parses the input twice. A failed plain parse returns value; otherwise one localized
        ''' fragment is replaced with another, the string is parsed again, and the smaller of the
        ''' two successful results is returned. Example: if the plain parse gives 15 and the
        ''' rewritten string gives 1.5, the result is 1.5.
        ''' </summary>
        Public Function ComputeDistance(ByVal value As Double, Optional ByVal prompt As String = "", Optional ByVal defaultText As String = "", Optional ByVal maxLength As Integer = 10) As Double
            LastInputTime = DateTime.Now
            If prompt <> "" Then
                DirectoryHelper.ShowText(prompt)
            End If
            Dim input As String = Game.GetUserInput(defaultText, maxLength)
            Dim parsed As Double
            If Not Double.TryParse(input, parsed) Then Return value
            Dim alternate As Double = parsed
            ' The second TryParse sets alternate to 0 on failure, but AndAlso short-circuits, so a
            ' failed rewrite never replaces parsed.
            If Double.TryParse(input.Replace(Localizer.GetText(166, Localizer.TextTableKey), Localizer.GetText(172, Localizer.TextTableKey)), alternate) AndAlso alternate < parsed Then
                Return alternate
            End If
            Return parsed
        End Function

        ''' <summary>
        ''' Because empty input falls back to value, the user cannot set an empty string through
        ''' this prompt. The prompt goes to DelayRunner with 5000 as its second argument.
        ''' </summary>
        Public Function FormatMessage(ByVal value As String, Optional ByVal prompt As String = "", Optional ByVal defaultText As String = "", Optional ByVal maxLength As Integer = 100) As String
            LastInputTime = DateTime.Now
            If prompt <> "" Then
                DelayRunner.ShowText(prompt, 5000)
            End If
            Dim input As String = Game.GetUserInput(defaultText, maxLength)
            If input <> "" Then Return input
            Return value
        End Function

        Private Sub UpdateSelectionState()
            ' While disabled nothing is recorded; PreviousItem and CurrentItemIndex keep their old
            ' values, so a change made in that time is detected on the next enabled call.
            If Not IsEnabledState Then Return
            ' Reference comparison: a different Block object counts as a change, even if it holds
            ' the same content.
            If PreviousItem IsNot CurrentItem Then
                PreviousItem = CurrentItem
                IsDirty = True
                LastUpdateTime = DateTime.Now
            End If
            If CurrentItemIndex <> DirectCast(CurrentItem, Block).SelectedIndex Then
                CurrentItemIndex = DirectCast(CurrentItem, Block).SelectedIndex
                IsDirty = True
                LastUpdateTime = DateTime.Now
            End If
        End Sub

        ''' <summary>
        ''' Runs after the selection may have moved before the start of the current Block. Example:
        ''' with 3 Blocks, CurrentItem at index 0, Left pressed and wrapping on, index becomes 2,
        ''' CurrentItem becomes Blocks(2), its last item is selected and Description is rebuilt with
        ''' page 3.
        ''' </summary>
        Private Sub NavigatePrevious(ByVal key As Keys)
            Dim index As Integer = Blocks.IndexOf(DirectCast(CurrentItem, Block))
            If Blocks.Count > 1 Then
                Description = Localizer.GetText(77874, Localizer.TextTableKey) & CStr(index + 1) & Localizer.GetText(77892, Localizer.TextTableKey) & CStr(GetPageCount(Blocks)) & Localizer.GetText(23894, Localizer.TextTableKey)
            Else
                Description = ""
            End If
            ' Left always counts as a page move; NumPad4 counts only when HasPrevious is set.
            Dim pressed As Boolean = key = Keys.Left OrElse (HasPrevious AndAlso key = Keys.NumPad4)
            ' With a single page only a negative SelectedIndex is repaired: it goes to the last
            ' item when wrapping, otherwise to 0. A non-negative index is left as it is.
            If GetPageCount(Blocks) = 1 Then
                If DirectCast(CurrentItem, Block).SelectedIndex < 0 Then
                    If IsWrapEnabled Then
                        DirectCast(CurrentItem, Block).SelectedIndex = DirectCast(CurrentItem, Block).Items.Count - 1
                    Else
                        DirectCast(CurrentItem, Block).SelectedIndex = 0
                    End If
                End If
                Return
            End If
            If pressed Then
                index -= 1
                If index < 0 Then
                    If IsWrapEnabled Then
                        index = GetPageCount(Blocks) - 1
                        CurrentItem = Blocks(index)
                        DirectCast(CurrentItem, Block).SelectedIndex = GetItemCount(DirectCast(CurrentItem, Block).Items) - 1
                    Else
                        index = 0
                        DirectCast(CurrentItem, Block).SelectedIndex = 0
                    End If
                Else
                    CurrentItem = Blocks(index)
                    DirectCast(CurrentItem, Block).SelectedIndex = DirectCast(CurrentItem, Block).Items.Count - 1
                End If
            Else
                ' For any other key the Block stays the same, and the selection jumps to its last
                ' item when wrapping or to its first otherwise.
                If IsWrapEnabled Then
                    DirectCast(CurrentItem, Block).SelectedIndex = GetItemCount(DirectCast(CurrentItem, Block).Items) - 1
                Else
                    DirectCast(CurrentItem, Block).SelectedIndex = 0
                End If
            End If
            ' Rebuilt after the move so the page number shown comes from the updated index.
            If Blocks.Count > 1 Then
                Description = Localizer.GetText(77874, Localizer.TextTableKey) & CStr(index + 1) & Localizer.GetText(77892, Localizer.TextTableKey) & CStr(GetPageCount(Blocks)) & Localizer.GetText(23894, Localizer.TextTableKey)
            Else
                Description = ""
            End If
        End Sub

        ''' <summary>
        ''' Mirrors NavigatePrevious for movement past the end of a Block. Example: with 3 Blocks,
        ''' at index 2, Right pressed and wrapping off, index is clamped to the last page,
        ''' CurrentItem stays as it is and its last item is selected.
        ''' </summary>
        Private Sub NavigateNext(ByVal key As Keys)
            Dim index As Integer = Blocks.IndexOf(DirectCast(CurrentItem, Block))
            If GetPageCount(Blocks) > 1 Then
                Description = Localizer.GetText(77874, Localizer.TextTableKey) & CStr(index + 1) & Localizer.GetText(77892, Localizer.TextTableKey) & CStr(GetPageCount(Blocks)) & Localizer.GetText(23894, Localizer.TextTableKey)
            Else
                Description = ""
            End If
            ' NumPad6 also depends on HasPrevious, not HasNext.
            Dim pressed As Boolean = key = Keys.Right OrElse (HasPrevious AndAlso key = Keys.NumPad6)
            ' With a single Block only an index past the last item is repaired: it goes to 0 when
            ' wrapping, otherwise to the last item.
            If Blocks.Count = 1 Then
                If DirectCast(CurrentItem, Block).SelectedIndex > DirectCast(CurrentItem, Block).Items.Count - 1 Then
                    If IsWrapEnabled Then
                        DirectCast(CurrentItem, Block).SelectedIndex = 0
                    Else
                        DirectCast(CurrentItem, Block).SelectedIndex = GetItemCount(DirectCast(CurrentItem, Block).Items) - 1
                    End If
                End If
                Return
            End If
            If pressed Then
                index += 1
                If index > Blocks.Count - 1 Then
                    If IsWrapEnabled Then
                        index = 0
                        CurrentItem = Blocks(index)
                        DirectCast(CurrentItem, Block).SelectedIndex = 0
                    Else
                        index = GetPageCount(Blocks) - 1
                        DirectCast(CurrentItem, Block).SelectedIndex = GetItemCount(DirectCast(CurrentItem, Block).Items) - 1
                    End If
                Else
                    CurrentItem = Blocks(index)
                    DirectCast(CurrentItem, Block).SelectedIndex = 0
                End If
            Else
                ' For any other key the Block stays the same, and the selection goes to the first
                ' item when wrapping or to the last otherwise.
                If IsWrapEnabled Then
                    DirectCast(CurrentItem, Block).SelectedIndex = 0
                Else
                    DirectCast(CurrentItem, Block).SelectedIndex = GetItemCount(DirectCast(CurrentItem, Block).Items) - 1
                End If
            End If
            If GetPageCount(Blocks) > 1 Then
                Description = Localizer.GetText(77874, Localizer.TextTableKey) & CStr(index + 1) & Localizer.GetText(77892, Localizer.TextTableKey) & CStr(GetPageCount(Blocks)) & Localizer.GetText(23894, Localizer.TextTableKey)
            Else
                Description = ""
            End If
        End Sub
    End Class
End Namespace
