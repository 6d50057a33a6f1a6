' Builds, pages and draws a list menu for a script on the GTA scripting library, and turns
' keyboard or controller input into menu results. Callers fill pages through addItem and
' addFixedItem. Both append to lastMenuOnScreenCreated, and once the page limit is reached addItem
' opens a new TMenuOnScreen page and copies the fixed items onto it. keyDown moves the selection
' of menuOnScreen, flips pages and returns a menuResult that tells the caller what happened.
' menuTick must run every frame: while bMenuOn is set it draws the shown page, feeds controller
' buttons into keyDown and blocks game controls, and after the menu closes it gives those controls
' back once. showMenu and closeMenu switch bMenuOn and keep the selection across a close.
Imports GTA
Imports GTA.Native
Imports GTA.Math
Imports System.Drawing
Imports System.Windows.Forms

''' <summary>
''' One instance owns every page of one menu; a child menu can point topMenu at its parent so that
''' closing the child reopens the parent.
''' </summary>
Public Class TMenu

    ''' <summary>
    ''' Width of every row rectangle as a screen fraction; menuTick copies it into a local of the
    ''' same name each frame.
    ''' </summary>
    Public width As Double = 0.2
    Public sMenuTitle As String = ""
    ''' <summary>
    ''' Stamped at the start of each getUserInp_* call; keyDown ignores all keys until 200 ms have
    ''' passed since this time.
    ''' </summary>
    Public userInputTimer As Date = Now
    ''' <summary>
    ''' When set, letter and digit keys jump the selection to a matching caption, and menuTick
    ''' blocks a wider set of game controls.
    ''' </summary>
    Public bSearchOnKeypress As Boolean = False
    ''' <summary>
    ''' Holds the typed characters in lowercase; menuTick clears it once searchTimer is more than
    ''' 1000 ms old.
    ''' </summary>
    Private searchText As String = ""
    Private searchTimer As Date = Now
    ''' <summary>
    ''' Lets the Up and Down arrows navigate in addition to PageUp, PageDown, NumPad8 and NumPad2;
    ''' menuTick also passes its inverse to THelper.toggleMenuControl each frame.
    ''' </summary>
    Public bUpDownSupport As Boolean = True
    ''' <summary>
    ''' Starts True, so the first tick with the menu off runs the re-enable block once; after that
    ''' it only turns True again while search mode is on.
    ''' </summary>
    Private bControlsDisabled As Boolean = True 'at start
    ''' <summary>
    ''' Menu that gets showMenu when this one closes through a close item, NumPad0 or Back.
    ''' </summary>
    Public topMenu As TMenu = Nothing
    ''' <summary>
    ''' Suffix such as " (Page 2 of 3)" appended to the title; it is empty when there is a single
    ''' page.
    ''' </summary>
    Private pageText As String = ""
    Public bMenuOn As Boolean = False
    ''' <summary>
    ''' Selection saved by closeMenu and restored by showMenu.
    ''' </summary>
    Private lastIndex As Integer = 0
    ''' <summary>
    ''' Page size limit used by addItem, which counts the fixed items that each page carries.
    ''' </summary>
    Public maxItensOnScreen As Integer = 35

    ''' <summary>
    ''' Pages in order; flipping and the page label use a page's position in this list.
    ''' </summary>
    Public menus As List(Of TMenuOnScreen) = New List(Of TMenuOnScreen)  'multiples pages

    ''' <summary>
    ''' Shrinks row spacing, the title gap and text size; the title gap is multiplied by it twice.
    ''' </summary>
    Private scaleCoef As Double = 0.9
    ''' <summary>
    ''' Set by addItem when a second or later page opens; menuTick then adds the page-flip items to
    ''' every page once, on its next tick with the menu on.
    ''' </summary>
    Private bAddPageItems As Boolean = False
    ''' <summary>
    ''' Goes from 1 down to 0 while the controller hint is drawn, fading it in; it is reset to 1
    ''' whenever no controller is in use or the menu is off.
    ''' </summary>
    Private hintFade As Double = 1
    ''' <summary>
    ''' The page being shown and navigated, which can differ from lastMenuOnScreenCreated, the page
    ''' that receives new items.
    ''' </summary>
    Public menuOnScreen As TMenuOnScreen = Nothing

    Public lastMenuOnScreenCreated As TMenuOnScreen = Nothing
    ''' <summary>
    ''' Items added through addFixedItem; addItem copies their name, caption and value onto each new
    ''' page.
    ''' </summary>
    Public fixedMenuItens As List(Of TMenuItem) = New List(Of TMenuItem)
    ''' <summary>
    ''' Set on every frame the menu is on, so that after it closes menuTick calls
    ''' toggleMenuControl(True) only once.
    ''' </summary>
    Public bRestorePhone As Boolean = False
    ''' <summary>
    ''' Added to the menu's start point 0.015, 0.025 in screen fractions to move the whole menu.
    ''' </summary>
    Public drawOffset_X As Double = 0.0F
    Public drawOffset_Y As Double = 0.0F
    ''' <summary>
    ''' When set, moving past either end wraps around; otherwise the selection stops at the first or
    ''' last item or page.
    ''' </summary>
    Public bLoopList As Boolean = True

    ''' <summary>
    ''' Extra lines drawn on every page, under the rows and under the selected item's own
    ''' description.
    ''' </summary>
    Public menuDescription As List(Of String) = New List(Of String)

    ''' <summary>
    ''' What keyDown reports: navigate for moves and for closing with NumPad0 or Back, none when a
    ''' key was ignored, the item's answerMode on Enter, and valuesInc or valuesDec for Right or
    ''' Left on value items.
    ''' </summary>
    Enum menuResult
        navigate
        selectItem
        none
        valuesInc
        valuesDec
    End Enum

    Public Sub New(ByVal sTitle As String)
        sMenuTitle = sTitle
        ' Clear must run here so that menus, menuOnScreen and lastMenuOnScreenCreated hold a first
        ' page before any item is added or the menu is drawn.
        Clear()
    End Sub

    ''' <summary>
    ''' True within 200 ms after the last getUserInp_* call began.
    ''' </summary>
    Public Function userInputInProgress() As Boolean
        Return Now.Subtract(userInputTimer).TotalMilliseconds < 200
    End Function

    ''' <summary>
    ''' Shows an optional subtitle, opens the game's text input and parses the result; an empty or
    ''' non-numeric entry such as "12a" returns iDefaultRes.
    ''' </summary>
    Public Function getUserInp_Integer(ByVal iDefaultRes As Integer, Optional ByVal sTitle As String = "", Optional ByVal sDefault As String = "", Optional ByVal iMaxchar As Integer = 10) As Integer
        userInputTimer = Now
        If sTitle <> "" Then UI.ShowSubtitle(sTitle)
        Dim sResult As String = Game.GetUserInput(sDefault, iMaxchar)
        Dim iTemp As Integer = 0
        If Integer.TryParse(sResult, iTemp) Then
            Return iTemp
        End If
        Return iDefaultRes
    End Function
    ''' <summary>
    ''' Works like getUserInp_Integer but for decimals; Double.TryParse follows the current culture,
    ''' so the decimal separator it accepts depends on the machine's settings.
    ''' </summary>
    Public Function getUserInp_Float(ByVal fDefaultRes As Double, Optional ByVal sTitle As String = "", Optional ByVal sDefault As String = "", Optional ByVal iMaxchar As Integer = 10) As Double
        userInputTimer = Now
        If sTitle <> "" Then UI.ShowSubtitle(sTitle)
        Dim sResult As String = Game.GetUserInput(sDefault, iMaxchar)
        Dim fTemp As Double = 0.0F
        If Double.TryParse(sResult, fTemp) Then
            Return fTemp
        End If
        Return fDefaultRes
    End Function
    ''' <summary>
    ''' Returns the entered text, or sDefaultRes when the result is empty or Nothing, since VB
    ''' compares Nothing equal to an empty string; the subtitle stays up for 5000 ms.
    ''' </summary>
    Public Function getUserInp_Str(ByVal sDefaultRes As String, Optional ByVal sTitle As String = "", Optional ByVal sDefaultOpt As String = "", Optional ByVal iMaxchar As Integer = 10) As String
        userInputTimer = Now
        If sTitle <> "" Then UI.ShowSubtitle(sTitle, 5000)
        Dim sResult As String = Game.GetUserInput(sDefaultOpt, iMaxchar)
        If sResult <> "" Then
            Return sResult
        End If
        Return sDefaultRes
    End Function

    ''' <summary>
    ''' Turns one key into a menuResult and updates the selection of menuOnScreen. It does nothing
    ''' and returns none while the menu is off or within 200 ms of text input. Up and Down keys wrap
    ''' inside the page, Left and Right change page unless the selected item is a value item, and
    ''' Enter returns the selected item's answerMode.
    ''' </summary>
    Public Function keyDown(ByVal e As Windows.Forms.Keys) As menuResult
        If userInputInProgress() = True Then Return menuResult.none
        If bMenuOn = True Then
            If bSearchOnKeypress Then
                ' ChrW maps the key code straight to a character. Letter keys give uppercase A-Z
                ' and top-row digit keys give 0-9, and the text is lowered before matching. The
                ' codes from NumPad0 up also read as letters, so they do not type.
                Dim c As Char = ChrW(e)
                If e < Keys.NumPad0 AndAlso (Char.IsLetter(c) = True OrElse Char.IsNumber(c)) Then
                    searchText &= c
                    Dim found As Boolean = False
                    searchText = searchText.ToLower()
                    For Each menuItem As TMenuItem In menuOnScreen.itens
                        ' A prefix match wins: typing "ca" picks the first caption that starts
                        ' with "ca" before any caption that only contains it further in.
                        If menuItem.caption.ToLower().IndexOf(searchText) = 0 Then menuOnScreen.index = menuOnScreen.itens.IndexOf(menuItem) : found = True : Exit For
                    Next
                    If found = False Then
                        'if not found the exact startswith, find if item contains some part of the text
                        For Each menuItem As TMenuItem In menuOnScreen.itens
                            If menuItem.caption.ToLower().Contains(searchText) Then menuOnScreen.index = menuOnScreen.itens.IndexOf(menuItem) : Exit For
                        Next
                    End If
                    ' Each accepted key restarts the 1000 ms window after which menuTick clears
                    ' the search.
                    searchTimer = Now
                ElseIf e = Keys.Back Then
                    If searchText.Length > 0 Then
                        searchText = searchText.Substring(0, searchText.Length - 1)
                    End If
                    searchTimer = Now
                End If
            End If
            ' NumPad8 and PageUp always move up; the Up arrow does so only when bUpDownSupport is
            ' set.
            If e = Keys.PageUp OrElse e = Keys.NumPad8 OrElse (e = Keys.Up AndAlso bUpDownSupport) Then
                menuOnScreen.index -= 1
                If menuOnScreen.index < 0 Then 'verificar se ta no fim da pag atual (cima/baixo)
                    ' flipPageLeft gets this key rather than Left, so it takes its same-page
                    ' branch: the selection wraps to the last item or sticks at 0, and the page
                    ' never changes.
                    flipPageLeft(e)
                End If
                Return menuResult.navigate
            Else
                If e = Keys.PageDown OrElse e = Keys.NumPad2 OrElse (e = Keys.Down AndAlso bUpDownSupport) Then
                    menuOnScreen.index += 1
                    If menuOnScreen.index > menuOnScreen.itens.Count - 1 Then  'verificar se ta no fim da pag atual (cima/baixo)
                        ' As with moving up, the same-page branch runs: the selection wraps to 0
                        ' or stays on the last item.
                        flipPageRight(e) 'multiples pages
                    End If
                    Return menuResult.navigate
                Else
                    If e = Keys.Enter OrElse e = Keys.NumPad5 Then
                        ' An empty page has no item to select.
                        If selectedItem() Is Nothing Then Return menuResult.none
                        ' A close item hands control to topMenu, then still returns the item's
                        ' answerMode, which is selectItem unless changed.
                        If selectedItem().name = "close" Then
                            closeMenu()
                            If (Not topMenu Is Nothing) Then topMenu.showMenu()
                        Else
                            ' The page-flip items pass Left or Right so that flipping takes the
                            ' page-changing branch.
                            If selectedItem().name = "4f65sd4prevMenu" Then
                                flipPageLeft(Keys.Left)
                                Return menuResult.navigate
                            ElseIf selectedItem().name = "4f65sd4nextMenu" Then
                                flipPageRight(Keys.Right)
                                Return menuResult.navigate
                            End If
                        End If
                        Return menuOnScreen.itens(menuOnScreen.index).answerMode
                    Else
                        If e = Keys.Left OrElse e = Keys.NumPad4 Then
                            ' On items whose answerMode is valuesInc or valuesDec, Left and Right
                            ' do not move the selection; the caller gets valuesDec or valuesInc
                            ' and changes the value itself.
                            If menuOnScreen.itens(menuOnScreen.index).answerMode = menuResult.valuesInc OrElse menuOnScreen.itens(menuOnScreen.index).answerMode = menuResult.valuesDec Then
                                Return menuResult.valuesDec
                            Else
                                ' On a single page with an in-range selection, flipPageLeft leaves
                                ' the selection and page as they are.
                                flipPageLeft(e) 'multiples pages
                                Return menuResult.navigate
                            End If
                        Else
                            If e = Keys.Right OrElse e = Keys.NumPad6 Then
                                If menuOnScreen.itens(menuOnScreen.index).answerMode = menuResult.valuesInc OrElse menuOnScreen.itens(menuOnScreen.index).answerMode = menuResult.valuesDec Then
                                    Return menuResult.valuesInc
                                Else
                                    flipPageRight(e) 'multiples pages
                                    Return menuResult.navigate
                                End If
                            Else
                                ' Closing this way reports navigate rather than none.
                                If e = Keys.NumPad0 OrElse e = Keys.Back Then 'close
                                    closeMenu()
                                    If (Not topMenu Is Nothing) Then topMenu.showMenu()
                                    Return menuResult.navigate
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        End If
        Return menuResult.none
    End Function

    ''' <summary>
    ''' Moves the selection left or up. For Left and NumPad4 with several pages it opens the
    ''' previous page on its last item; other keys only wrap or clamp within the page. Example with
    ''' three pages and bLoopList set: on page 1, Left opens page 3 and the label becomes " (Page 3
    ''' of 3)".
    ''' </summary>
    Private Sub flipPageLeft(ByVal e As Keys)
        Dim iPage As Integer = menus.IndexOf(menuOnScreen)
        If menus.Count > 1 Then
            ' The label computed here from the starting page is overwritten at the end with the
            ' page the flip ends on.
            pageText = " (Page " & (iPage + 1) & " of " & menus.Count & ")"
        Else
            pageText = ""
        End If

        If e = Windows.Forms.Keys.Left OrElse e = Windows.Forms.Keys.NumPad4 Then
            If menus.Count = 1 Then
                If menuOnScreen.index < 0 Then
                    If bLoopList = True Then
                        menuOnScreen.index = menuOnScreen.itens.Count - 1
                    Else
                        menuOnScreen.index = 0
                    End If
                End If
            Else
                iPage -= 1
                If iPage < 0 Then
                    If bLoopList = True Then
                        iPage = menus.Count - 1
                        menuOnScreen = menus(iPage)
                        menuOnScreen.index = menuOnScreen.itens.Count - 1
                    Else
                        ' Without looping, the first page stays shown and its selection goes to
                        ' item 0.
                        iPage = 0 'reset: you only go one time to the end then stuck
                        menuOnScreen.index = 0
                    End If
                Else
                    menuOnScreen = menus(iPage)
                    menuOnScreen.index = menuOnScreen.itens.Count - 1
                End If
            End If
        Else
            ' Reached for Up, PageUp and NumPad8 after the index went below 0.
            If bLoopList = True Then
                menuOnScreen.index = menuOnScreen.itens.Count - 1
            Else
                menuOnScreen.index = 0
            End If
        End If

        If menus.Count > 1 Then
            pageText = " (Page " & (iPage + 1) & " of " & menus.Count & ")"
        Else
            pageText = ""
        End If
    End Sub
    ''' <summary>
    ''' Mirror of flipPageLeft: with several pages, Right and NumPad6 open the next page on item 0,
    ''' or wrap to the first page when looping; without looping, the last page keeps its selection
    ''' on its last item.
    ''' </summary>
    Private Sub flipPageRight(ByVal e As Keys)
        Dim iPage As Integer = menus.IndexOf(menuOnScreen)
        If menus.Count > 1 Then
            pageText = " (Page " & (iPage + 1) & " of " & menus.Count & ")"
        Else
            pageText = ""
        End If

        If e = Windows.Forms.Keys.Right OrElse e = Windows.Forms.Keys.NumPad6 Then
            If menus.Count = 1 Then
                If menuOnScreen.index > menuOnScreen.itens.Count - 1 Then 'verificar se ta no fim da pag atual (cima/baixo)
                    If bLoopList = True Then
                        menuOnScreen.index = 0
                    Else
                        menuOnScreen.index = menuOnScreen.itens.Count - 1
                    End If
                End If
            Else
                iPage += 1
                If iPage > menus.Count - 1 Then
                    If bLoopList = True Then
                        iPage = 0
                        menuOnScreen = menus(iPage)
                        menuOnScreen.index = 0
                    Else
                        iPage = menus.Count - 1 'reset: you only go one time to the end then stuck
                        menuOnScreen.index = menuOnScreen.itens.Count - 1
                    End If
                Else
                    menuOnScreen = menus(iPage)
                    menuOnScreen.index = 0
                End If
            End If
        Else
            ' Reached for Down, PageDown and NumPad2 after the index passed the last item.
            If bLoopList = True Then
                menuOnScreen.index = 0
            Else
                menuOnScreen.index = menuOnScreen.itens.Count - 1
            End If
        End If

        If menus.Count > 1 Then
            pageText = " (Page " & (iPage + 1) & " of " & menus.Count & ")"
        Else
            pageText = ""
        End If
    End Sub

    ''' <summary>
    ''' Returns the shown page's selected item, first resetting an out-of-range index to 0; an empty
    ''' page shows a subtitle and returns Nothing, which callers must check.
    ''' </summary>
    Public Function selectedItem() As TMenuItem
        If menuOnScreen.itens.Count = 0 Then
            UI.ShowSubtitle("No itens to show.")
            Return Nothing
        End If
        If menuOnScreen.index < 0 OrElse menuOnScreen.index > menuOnScreen.itens.Count - 1 Then menuOnScreen.index = 0
        Return menuOnScreen.itens(menuOnScreen.index)
    End Function

    ''' <summary>
    ''' Only the first call after showMenu saves the index, so a second close cannot overwrite it.
    ''' </summary>
    Public Sub closeMenu()
        If bMenuOn = True Then
            bMenuOn = False
            lastIndex = menuOnScreen.index
        End If
    End Sub
    ''' <summary>
    ''' Opens the menu on menuOnScreen at the saved selection. With several pages the index is moved
    ''' off the first and last positions, where menuTick inserts the page-flip items: a saved 0
    ''' becomes 1, and on a five-item page a saved 4 becomes 3.
    ''' </summary>
    Public Sub showMenu()
        Native.Function.Call(CType(&H88CBB5CEB96B7BD2UL, Hash), Game.Player.Character, 0, 0)
        ' A saved index past the end of a list rebuilt shorter starts at 0, as in selectedItem.
        menuOnScreen.index = If(lastIndex < menuOnScreen.itens.Count, lastIndex, 0)
        If menus.Count > 1 Then
            If menuOnScreen.index = 0 Then
                menuOnScreen.index = System.Math.Min(1, menuOnScreen.itens.Count - 1)
            ElseIf menuOnScreen.index = menuOnScreen.itens.Count - 1 Then
                menuOnScreen.index = System.Math.Max(0, menuOnScreen.itens.Count - 2)
            End If
        End If
        bMenuOn = True
    End Sub

    ''' <summary>
    ''' Draws a filled rectangle; DRAW_RECT takes the centre point and the size as screen fractions,
    ''' so callers add half the width and height to the point where the text starts. An unset colour
    ''' is drawn black.
    ''' </summary>
    Public Shared Sub drawRect(ByVal xPerc As Double, ByVal yPerc As Double, ByVal wPerc As Double, ByVal hPerc As Double, ByVal col As Drawing.Color)
        If col = Nothing Then col = Color.Black
        Native.Function.Call(Hash.DRAW_RECT, xPerc, yPerc, wPerc, hPerc, col.R, col.G, col.B, col.A)
    End Sub

    ''' <summary>
    ''' Draws one string at a screen-fraction point, in white when no colour is given. The style
    ''' calls, including those given sizeCoef, centered and dropShadow, all come before the text
    ''' entry and draw calls, so each string is drawn with the settings of its own call.
    ''' </summary>
    Public Shared Sub drawText(ByVal sText As String, ByVal xPerc As Double, ByVal yPerc As Double, Optional ByVal col As Drawing.Color = Nothing, Optional ByVal centered As Boolean = False, Optional ByVal dropShadow As Boolean = True, Optional ByVal sizeCoef As Double = 0.3, Optional ByVal font As Short = 0)
        If col = Nothing Then col = Color.White
        Native.Function.Call(Hash.SET_TEXT_FONT, font)
        Native.Function.Call(CType(&H7C837F9A01C34C9UL, Hash), 0.0, sizeCoef)
        Native.Function.Call(Hash.SET_TEXT_COLOUR, col.R, col.G, col.B, col.A)
        Native.Function.Call(CType(&HC02F4DBFB51D988BUL, Hash), centered)
        If dropShadow Then
            Native.Function.Call(CType(&H465C84BC39F1C351UL, Hash), 1, 1, 1, 1, 1)
        Else
            Native.Function.Call(CType(&H465C84BC39F1C351UL, Hash), 0, 0, 0, 0, 0)
        End If
        Native.Function.Call(CType(&H441603240D202FA6UL, Hash), 0, 0, 0, 0, 0)
        Native.Function.Call(Hash._SET_TEXT_ENTRY, "STRING")
        Native.Function.Call(Hash.ADD_TEXT_COMPONENT_SUBSTRING_PLAYER_NAME, sText)
        Native.Function.Call(Hash._DRAW_TEXT, xPerc, yPerc)
    End Sub

    ''' <summary>
    ''' Callers run this before rebuilding a menu's items; lastIndex is kept, and showMenu resets it
    ''' to 0 when the new page is shorter.
    ''' </summary>
    Public Sub Clear()
        ' This leaves one empty page titled sMenuTitle, both shown and filled next, and also drops
        ' the fixed items and the page label.
        menuOnScreen = New TMenuOnScreen(sMenuTitle) 'clear old
        lastMenuOnScreenCreated = menuOnScreen
        menus.Clear()
        menus.Add(menuOnScreen)
        fixedMenuItens.Clear()
        pageText = ""
    End Sub

    ''' <summary>
    ''' Draws the controller hint box at the lower right. Each call lowers hintFade by 0.05, so text
    ''' alpha rises from 0 to 255 over about 20 frames; after 10 calls hintFade is about 0.5, the
    ''' text alpha about 128 and the box alpha about 75.
    ''' </summary>
    Private Sub drawHelp()
        Dim y As Double = 0.84
        Dim x As Double = 0.835
        If hintFade > 0 Then
            hintFade -= 0.05
            ' Snaps the small remainder left by repeated 0.05 steps to 0.
            If hintFade < 0.001 Then hintFade = 0
        End If
        Dim textColor As Color = Color.FromArgb(CInt(255 * (1 - hintFade)), 255, 255, 255)
        drawRect(x + 0.094, y + 0.0435, 0.2, 0.1, Color.FromArgb(CInt(150 * (1 - hintFade)), 0, 0, 0))
        drawText("Controls:", x, y, textColor)
        y += 0.04
        drawText("Up/Down/Left/Right:  Navigate", x, y, textColor)
        y += 0.025
        drawText("Sprint:  Select item", x, y, textColor)
    End Sub

    ''' <summary>
    ''' Passes False to THelper.toggleControl for the phone directions, sprint and several vehicle
    ''' and wheel controls, a set that includes the buttons menuTick reads with
    ''' isDisabledButtonJustPressed.
    ''' </summary>
    Private Sub disableMenuControls()
        THelper.toggleControl(THelper.controls.INPUT_CELLPHONE_DOWN, False)
        THelper.toggleControl(THelper.controls.INPUT_CELLPHONE_UP, False)
        THelper.toggleControl(THelper.controls.INPUT_CELLPHONE_RIGHT, False)
        THelper.toggleControl(THelper.controls.INPUT_CELLPHONE_LEFT, False)

        THelper.toggleControl(THelper.controls.INPUT_SPRINT, False)

        THelper.toggleControl(THelper.controls.INPUT_VEH_NEXT_RADIO, False)
        THelper.toggleControl(THelper.controls.INPUT_VEH_PREV_RADIO, False)
        THelper.toggleControl(THelper.controls.INPUT_VEH_RADIO_WHEEL, False)
        THelper.toggleControl(THelper.controls.INPUT_CHARACTER_WHEEL, False)
        THelper.toggleControl(THelper.controls.INPUT_VEH_CIN_CAM, False)
    End Sub

    Dim controllerTimer As Date
    ''' <summary>
    ''' Per-frame driver, to be called from the script's tick. While the menu is on, it adds
    ''' page-flip items, handles controller input, blocks controls, shows the search text and draws
    ''' the page; while the menu is off, it restores the controls it blocked.
    ''' </summary>
    Public Sub menuTick()
        ' controllerTimer is set on each controller frame, so these inputs stay blocked for 500 ms
        ' after the menu stops reading them, including after it closes.
        If Now.Subtract(controllerTimer).TotalMilliseconds < 500 Then
            disableMenuControls()
        End If

        ' Any exception in the tick is caught and dropped, so a failure ends that frame's work
        ' without stopping the script.
        Try
            If bMenuOn = True Then

                ' The next-page item goes to the top of each page and the previous-page item to
                ' the bottom; findItem keeps pages that already have them from getting a second
                ' copy.
                If bAddPageItems = True Then
                    bAddPageItems = False
                    If menus.Count > 0 Then
                        For Each menu As TMenuOnScreen In menus
                            If menu.findItem("4f65sd4nextMenu") Is Nothing Then menu.itens.Insert(0, New TMenuItem("4f65sd4nextMenu", ">>>"))
                            If menu.findItem("4f65sd4prevMenu") Is Nothing Then menu.itens.Insert(menu.itens.Count, New TMenuItem("4f65sd4prevMenu", "<<<"))
                        Next
                    End If
                End If

                ' With a controller, at most one button per frame is turned into a key, checked in
                ' the order Down, Up, Right, Left, then the close button.
                If THelper.usingController() Then

                    drawHelp()

                    controllerTimer = Now
                    disableMenuControls()

                    If THelper.isDisabledButtonJustPressed(THelper.controls.INPUT_CELLPHONE_DOWN, False) Then
                        keyDown(Keys.Down)
                    ElseIf THelper.isDisabledButtonJustPressed(THelper.controls.INPUT_CELLPHONE_UP, False) Then
                        keyDown(Keys.Up)
                    ElseIf THelper.isDisabledButtonJustPressed(THelper.controls.INPUT_CELLPHONE_RIGHT, False) Then
                        keyDown(Keys.Right)
                    ElseIf THelper.isDisabledButtonJustPressed(THelper.controls.INPUT_CELLPHONE_LEFT, False) Then
                        keyDown(Keys.Left)
                    ElseIf THelper.isDisabledButtonJustPressed(THelper.controls.INPUT_VEH_CIN_CAM, False) Then
                        keyDown(Keys.NumPad0) 'close
                    End If

                Else
                    hintFade = 1
                End If

                'disable controls
                If bSearchOnKeypress Then
                    ' bControlsDisabled records that these were blocked, so the off branch
                    ' re-enables them once after the menu closes.
                    bControlsDisabled = True
                    THelper.toggleControl(THelper.controls.INPUT_COVER, False)
                    THelper.toggleControl(THelper.controls.INPUT_TALK, False)
                    THelper.toggleControl(THelper.controls.INPUT_PICKUP, False)
                    THelper.toggleControl(THelper.controls.INPUT_RELOAD, False)
                    THelper.toggleControl(THelper.controls.INPUT_MELEE_ATTACK_LIGHT, False)
                    THelper.toggleControl(THelper.controls.INPUT_ENTER, False)
                    THelper.toggleControl(THelper.controls.INPUT_VEH_EXIT, False)
                    THelper.toggleControl(THelper.controls.INPUT_PARACHUTE_DEPLOY, False)
                    THelper.toggleControl(THelper.controls.INPUT_PARACHUTE_DETACH, False)
                    THelper.toggleControl(THelper.controls.INPUT_FRONTEND_PAUSE, False)
                    THelper.toggleControl(THelper.controls.INPUT_INTERACTION_MENU, False)
                    THelper.toggleControl(THelper.controls.INPUT_VEH_PREV_RADIO, False)
                    THelper.toggleControl(THelper.controls.INPUT_VEH_NEXT_RADIO, False)
                    THelper.toggleControl(THelper.controls.INPUT_VEH_RADIO_WHEEL, False)
                    THelper.toggleControl(THelper.controls.INPUT_CONTEXT, False)
                    THelper.toggleControl(THelper.controls.INPUT_SELECT_WEAPON, False)
                    THelper.toggleControl(THelper.controls.INPUT_SELECT_WEAPON_AUTO_RIFLE, False)
                    THelper.toggleControl(THelper.controls.INPUT_SELECT_WEAPON_HANDGUN, False)
                    THelper.toggleControl(THelper.controls.INPUT_SELECT_WEAPON_HEAVY, False)
                    THelper.toggleControl(THelper.controls.INPUT_SELECT_WEAPON_MELEE, False)
                    THelper.toggleControl(THelper.controls.INPUT_SELECT_WEAPON_SHOTGUN, False)
                    THelper.toggleControl(THelper.controls.INPUT_SELECT_WEAPON_SMG, False)
                    THelper.toggleControl(THelper.controls.INPUT_SELECT_WEAPON_SNIPER, False)
                    THelper.toggleControl(THelper.controls.INPUT_SELECT_WEAPON_SPECIAL, False)
                    THelper.toggleControl(THelper.controls.INPUT_SELECT_WEAPON_UNARMED, False)
                End If

                ' The subtitle lasts 100 ms and is renewed each frame, so it vanishes shortly
                ' after searchText is cleared, 1000 ms after the last search key.
                If bSearchOnKeypress AndAlso searchText <> "" Then
                    UI.ShowSubtitle(searchText, 100)
                    If Now.Subtract(searchTimer).TotalMilliseconds > 1000 Then
                        searchText = ""
                    End If
                End If

                THelper.toggleMenuControl(Not bUpDownSupport)

                bRestorePhone = True

                If Now.Subtract(menuOnScreen.timerAux).TotalMilliseconds > 100 Then menuOnScreen.timerAux = Now

                ' At defaults, rows are 0.028 * 0.9 = 0.0252 apart and the title adds 0.0252 * 1.5 *
                ' 0.9 ≈ 0.034. rectOffsetX = 0.097 and rectOffsetY = 0.0115 offset each rectangle
                ' from the point x, y where its text starts.
                Dim x As Double = 0.015 + drawOffset_X : Dim rowHeight As Double = 0.028 * scaleCoef : Dim y As Double = 0.025 + drawOffset_Y
                Dim width As Double = Me.width : Dim h As Double = 0.027
                Dim rectOffsetX As Double = width * 0.5 - 0.003 : Dim rectOffsetY As Double = h * 0.5 - 0.002
                Dim selectY As Double = y
                Dim yTitle As Double = y : Dim xTitle As Double = x
                ' Rows start below the title only when the page has one; yTitle keeps the title's
                ' own position.
                If menuOnScreen.title <> "" Then y += (rowHeight * 1.5) * scaleCoef
                Dim selectedMenuItem As TMenuItem = Nothing

                'draw current page menu
                Dim textColor As Color = Nothing
                ' The selected row is skipped here and drawn after the descriptions, so its
                ' highlight is painted over them. selectY keeps its y.
                For item As Short = 0 To menuOnScreen.itens.Count - 1
                    Dim menuItem As TMenuItem = menuOnScreen.itens(item)
                    If menuOnScreen.index <> item Then 'unselected
                        ' Unselected rows get a translucent black bar with text in the default
                        ' white.
                        drawRect(x + rectOffsetX, y + rectOffsetY, width, h, Color.FromArgb(150, 0, 0, 0))
                        drawText(menuItem.getCaption(), x, y, textColor, , , 0.3 * scaleCoef)
                    Else
                        selectedMenuItem = menuOnScreen.itens.Item(item)
                        selectY = y
                    End If
                    y += rowHeight
                Next

                ' The selected item's description lines follow the last row, at text scale 0.21 on
                ' bars 0.7 times as tall; the menuDescription lines follow those.
                If selectedMenuItem IsNot Nothing AndAlso selectedMenuItem.description.Count > 0 Then
                    For Each s As String In selectedMenuItem.description
                        drawRect(x + rectOffsetX, y + rectOffsetY, width, h * 0.7, Color.FromArgb(150, 0, 0, 0))
                        drawText(s, x, y, Color.White, , , 0.21)
                        y += rowHeight
                    Next
                End If
                If menuDescription.Count > 0 Then
                    For Each s As String In menuDescription
                        drawRect(x + rectOffsetX, y + rectOffsetY, width, h * 0.7, Color.FromArgb(150, 0, 0, 0))
                        drawText(s, x, y, Color.White, , , 0.21)
                        y += rowHeight
                    Next
                End If

                If selectedMenuItem IsNot Nothing Then
                    ' The selected row is drawn as four centred rectangles from largest to
                    ' smallest, black, blue, black and white, which leaves thin borders around a
                    ' white bar with black text.
                    y = selectY
                    drawRect(x + rectOffsetX, y + rectOffsetY, width + 0.0085, h + 0.017, Color.FromArgb(200, 0, 0, 0))
                    drawRect(x + rectOffsetX, y + rectOffsetY, width + 0.005, h + 0.01, Color.FromArgb(200, 25, 200, 255))
                    drawRect(x + rectOffsetX, y + rectOffsetY, width + 0.0025, h + 0.005, Color.FromArgb(200, 0, 0, 0))
                    drawRect(x + rectOffsetX, y + rectOffsetY, width, h, Color.FromArgb(200, 255, 255, 255))
                    ' selectedItem() returns the same item as selectedMenuItem here, since the
                    ' loop found the index in range.
                    drawText(selectedItem().getCaption(), x, y, Color.Black, , , 0.3 * scaleCoef)
                End If

                'draw title
                If menuOnScreen.title <> "" Then
                    ' The title bars are 4.5% and 1.5% wider than the rows, and the title text
                    ' uses scale 0.4 * scaleCoef with pageText appended.
                    drawRect(x + rectOffsetX, yTitle + rectOffsetY, width * 1.045, h * 1.55, Color.FromArgb(200, 0, 0, 0))
                    drawRect(x + rectOffsetX, yTitle + rectOffsetY, width * 1.015, h * 1.15, Color.FromArgb(200, 255, 255, 255))
                    drawText(menuOnScreen.title & pageText, xTitle - (rectOffsetX * 0.02), yTitle - (rectOffsetY * 0.30), Color.Black, , , 0.4 * scaleCoef)
                End If
            Else
                ' With the menu off, the hint fade restarts and the controls are handed back once
                ' per close, guarded by bRestorePhone and bControlsDisabled.
                hintFade = 1
                If bRestorePhone = True Then
                    bRestorePhone = False
                    THelper.toggleMenuControl(True)
                End If
                'enable controls
                If bControlsDisabled Then
                    THelper.toggleControl(THelper.controls.INPUT_COVER, True)
                    THelper.toggleControl(THelper.controls.INPUT_TALK, True)
                    THelper.toggleControl(THelper.controls.INPUT_PICKUP, True)
                    THelper.toggleControl(THelper.controls.INPUT_RELOAD, True)
                    THelper.toggleControl(THelper.controls.INPUT_MELEE_ATTACK_LIGHT, True)
                    THelper.toggleControl(THelper.controls.INPUT_ENTER, True)
                    THelper.toggleControl(THelper.controls.INPUT_VEH_EXIT, True)
                    THelper.toggleControl(THelper.controls.INPUT_PARACHUTE_DEPLOY, True)
                    THelper.toggleControl(THelper.controls.INPUT_PARACHUTE_DETACH, True)
                    THelper.toggleControl(THelper.controls.INPUT_FRONTEND_PAUSE, True)
                    THelper.toggleControl(THelper.controls.INPUT_INTERACTION_MENU, True)
                    THelper.toggleControl(THelper.controls.INPUT_VEH_PREV_RADIO, True)
                    THelper.toggleControl(THelper.controls.INPUT_VEH_NEXT_RADIO, True)
                    THelper.toggleControl(THelper.controls.INPUT_VEH_RADIO_WHEEL, True)
                    THelper.toggleControl(THelper.controls.INPUT_CONTEXT, True)
                    THelper.toggleControl(THelper.controls.INPUT_SELECT_WEAPON, True)
                    THelper.toggleControl(THelper.controls.INPUT_SELECT_WEAPON_AUTO_RIFLE, True)
                    THelper.toggleControl(THelper.controls.INPUT_SELECT_WEAPON_HANDGUN, True)
                    THelper.toggleControl(THelper.controls.INPUT_SELECT_WEAPON_HEAVY, True)
                    THelper.toggleControl(THelper.controls.INPUT_SELECT_WEAPON_MELEE, True)
                    THelper.toggleControl(THelper.controls.INPUT_SELECT_WEAPON_SHOTGUN, True)
                    THelper.toggleControl(THelper.controls.INPUT_SELECT_WEAPON_SMG, True)
                    THelper.toggleControl(THelper.controls.INPUT_SELECT_WEAPON_SNIPER, True)
                    THelper.toggleControl(THelper.controls.INPUT_SELECT_WEAPON_SPECIAL, True)
                    THelper.toggleControl(THelper.controls.INPUT_SELECT_WEAPON_UNARMED, True)
                    bControlsDisabled = False
                End If
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Counts the items on every page, including the fixed-item copies and any page-flip items
    ''' added to each page.
    ''' </summary>
    Public Function totalItens() As Integer
        Dim iTotal As Integer = 0
        For Each m As TMenuOnScreen In menus
            For Each item As TMenuItem In m.itens
                iTotal += 1
            Next
        Next
        Return iTotal
    End Function

    ''' <summary>
    ''' Adds an item to the page being filled and records it in fixedMenuItens so that later pages
    ''' get a copy. It returns Nothing without adding when that page already holds an item with the
    ''' same non-empty name. On the first page the item sits among the others in call order, while
    ''' later pages get the copies before their own items.
    ''' </summary>
    Public Function addFixedItem(ByVal sName As String, ByVal sCaption As String, Optional ByVal sValue As String = "") As TMenuItem
        lastMenuOnScreenCreated.latestItemCreated = Nothing
        If sName <> "" Then
            For Each m As TMenuItem In lastMenuOnScreenCreated.itens
                If m.name = sName Then
                    Return Nothing
                End If
            Next
        End If
        Dim newItem As TMenuItem = New TMenuItem(sName, sCaption)
        lastMenuOnScreenCreated.itens.Add(newItem)
        lastMenuOnScreenCreated.latestItemCreated = newItem
        newItem.value = sValue
        fixedMenuItens.Add(newItem)
        Return lastMenuOnScreenCreated.latestItemCreated
    End Function

    ''' <summary>
    ''' Copies carry only name, caption and value; the description, answerMode and obj of the
    ''' original item stay at their defaults on the copies.
    ''' </summary>
    Private Sub addFixedItems()
        For Each m As TMenuItem In fixedMenuItens
            addItem(m.name, m.caption, m.value, -1)
        Next
    End Sub

    ''' <summary>
    ''' Adds an item to the page being filled, opening a new page first when that page is full. An
    ''' empty name skips the duplicate check; a name already on that page, though not on other
    ''' pages, returns Nothing and leaves latestItemCreated as Nothing.
    ''' </summary>
    Public Function addItem(ByVal sName As String, ByVal sCaption As String, Optional ByVal sValue As String = "", Optional ByVal index As Integer = -1) As TMenuItem
        ' A new page starts when the current page, plus this item, plus the fixed items reaches
        ' maxItensOnScreen, or passes it when a fixed item came after the items. Example: with 35
        ' and 2 fixed items, a page holding 32 items is closed, and this item goes to a fresh page
        ' that first receives copies of the fixed items.
        If (lastMenuOnScreenCreated.itens.Count + 1 + fixedMenuItens.Count) >= maxItensOnScreen Then 'place the fixed itens in the end of the menu or in each subsequent menus
            lastMenuOnScreenCreated = New TMenuOnScreen(sMenuTitle)
            menus.Add(lastMenuOnScreenCreated)
            If menus.Count > 1 Then
                ' The label is set as for page 1; flipPageLeft and flipPageRight recompute it from
                ' the page actually shown.
                pageText = " (Page 1 of " & menus.Count & ")"
            Else
                pageText = ""
            End If
            addFixedItems()
            ' menuTick adds the page-flip items on its next tick with the menu on.
            bAddPageItems = True
        End If

        lastMenuOnScreenCreated.latestItemCreated = Nothing
        If sName <> "" Then
            For Each item As TMenuItem In lastMenuOnScreenCreated.itens
                If item.name = sName Then
                    Return Nothing
                End If
            Next
        End If
        Dim newItem As TMenuItem = New TMenuItem(sName, sCaption)
        ' A page index of 0 appends, and any other index inserts before that position; for
        ' example, items a, b, c with index 2 become a, b, new, c.
        If lastMenuOnScreenCreated.index = 0 Then
            lastMenuOnScreenCreated.itens.Add(newItem)
        Else
            lastMenuOnScreenCreated.itens.Insert(lastMenuOnScreenCreated.index, newItem)
        End If

        lastMenuOnScreenCreated.latestItemCreated = newItem
        newItem.value = sValue
        Return lastMenuOnScreenCreated.latestItemCreated
    End Function

    ''' <summary>
    ''' One row. name identifies it for lookups, duplicate checks and the reserved names close,
    ''' 4f65sd4prevMenu and 4f65sd4nextMenu; caption and value are shown joined.
    ''' </summary>
    Public Class TMenuItem

        Public name As String, caption As String, value As String
        Public description As List(Of String) = New List(Of String)
        ''' <summary>
        ''' Returned by keyDown on Enter; valuesInc or valuesDec also make Left and Right return
        ''' value changes instead of flipping pages.
        ''' </summary>
        Public answerMode As menuResult = menuResult.selectItem
        Public obj As Object

        Public latestItemCreated As TMenuItem = Nothing

        Public Sub New(ByVal sName As String, ByVal sCaption As String)
            name = sName
            caption = sCaption
        End Sub

        ''' <summary>
        ''' Joins value straight after caption with no separator: caption "Speed: " and value "10"
        ''' give "Speed: 10", and an empty or Nothing value gives the caption alone.
        ''' </summary>
        Public Function getCaption() As String
            If value <> "" Then Return caption & value
            Return caption
        End Function

    End Class

    ''' <summary>
    ''' One page of items with its own title and selection index; while the page is being filled,
    ''' that index also decides where addItem inserts.
    ''' </summary>
    Public Class TMenuOnScreen

        Public sName As String
        Public itens As List(Of TMenuItem) = New List(Of TMenuItem)
        Public title As String
        Public index As Integer = 0

        Public latestItemCreated As TMenuItem = Nothing

        ''' <summary>
        ''' Renewed by menuTick whenever it is more than 100 ms old while the page is shown.
        ''' </summary>
        Public timerAux As Date = Now

        Public Sub New(ByVal sTitle As String)
            title = sTitle
        End Sub

        ''' <summary>
        ''' Returns the first item with that name, or Nothing when there is none.
        ''' </summary>
        Public Function findItem(ByVal sName As String) As TMenuItem
            For Each i As TMenuItem In itens
                If i.name = sName Then Return i
            Next
            Return Nothing
        End Function

    End Class

End Class
