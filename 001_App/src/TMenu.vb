' Builds and runs a paged on-screen list menu inside the game: callers fill pages with addItem and
' addFixedItem, call menuTick every frame to draw it and read controller buttons, and pass
' keyboard keys to keyDown, whose menuResult tells them whether an item was chosen or a value
' should change. Items live in TMenuOnScreen pages held in menus; menuOnScreen is the page being
' shown and lastMenuOnScreenCreated is the page being filled, and Clear makes them the same single
' page. When addItem opens a new page it raises a flag, and the next menuTick with the menu on
' adds '>>>' and '<<<' items to the ends of every page. showMenu and closeMenu switch bMenuOn, and
' closing can reopen a parent held in topMenu.
Imports System.Drawing
Imports System.Windows.Forms
Imports GTA
Imports GTA.Math
Imports GTA.Native


Public Class TMenu
    ''' <summary>
    ''' Row width in the 0-to-1 screen units that drawRect and drawText take.
    ''' </summary>
    Public width As Double = 0.2
    Public sMenuTitle As String = ""
    ''' <summary>
    ''' Stamped when an input box opens; keyDown drops every key for 200 ms after it, so keys
    ''' arriving around the box's own input don't act on the menu.
    ''' </summary>
    Public userInputTimer As DateTime = Now

    Public bSearchOnKeypress As Boolean = False
    Private searchText As String = ""
    ''' <summary>
    ''' Reset by each search keystroke; menuTick empties searchText once more than 1000 ms pass
    ''' without one.
    ''' </summary>
    Private searchTimer As DateTime = Now
    Public bUpDownSupport As Boolean = True
    ''' <summary>
    ''' Starts True so the first tick with the menu off re-enables the search-mode controls even if
    ''' search was never used.
    ''' </summary>
    Private bControlsDisabled As Boolean = True
    ''' <summary>
    ''' Parent menu that keyDown reopens when this one closes through a "close" item or through Back
    ''' or NumPad0.
    ''' </summary>
    Public topMenu As TMenu = Nothing
    ''' <summary>
    ''' Suffix drawn after the page title, such as " (Page 2 of 3)"; stays empty while there is one
    ''' page.
    ''' </summary>
    Private pageText As String = ""
    Public bMenuOn As Boolean = False
    ''' <summary>
    ''' Highlighted row saved by closeMenu and restored by showMenu.
    ''' </summary>
    Private lastIndex As Integer = 0
    Public bIgnoreNextKey As Boolean = False
    ''' <summary>
    ''' keyDown drops any key that arrives within 500 ms of this time.
    ''' </summary>
    Public timerIgnoreNextKey As DateTime
    ''' <summary>
    ''' Page capacity; addItem counts the fixed items against it too.
    ''' </summary>
    Public maxItensOnScreen As Integer = 35
    Public menus As New List(Of TMenuOnScreen)
    ''' <summary>
    ''' Scales row height and text size in menuTick; 0.9 makes rows 0.028 × 0.9 = 0.0252 tall.
    ''' </summary>
    Private scaleCoef As Double = 0.9
    ''' <summary>
    ''' Raised by addItem when a page is opened, cleared by menuTick once it has added the page-turn
    ''' items.
    ''' </summary>
    Private bAddPageItems As Boolean = False
    ''' <summary>
    ''' 1 means the controller hint is invisible and 0 fully shown; drawControllerHint lowers it by
    ''' 0.05 a tick, so it takes 20 ticks to fade in.
    ''' </summary>
    Private hintFade As Double = 1
    Public specialItemTextColor As Color = System.Drawing.Color.FromArgb(255, 154, 232, 255)
    ''' <summary>
    ''' Page being drawn and navigated; goPrevious and goNext swap it for another entry of menus.
    ''' </summary>
    Public menuOnScreen As TMenuOnScreen = Nothing
    ''' <summary>
    ''' Page that addItem and addFixedItem append to; it moves on to each new page as pages fill up.
    ''' </summary>
    Public lastMenuOnScreenCreated As TMenuOnScreen = Nothing
    ''' <summary>
    ''' Items re-added through addItem at the top of every page opened after they were registered.
    ''' </summary>
    Public fixedMenuItens As New List(Of TMenuItem)
    ''' <summary>
    ''' Set on every tick with the menu on, so the first tick after closing calls
    ''' toggleMenuControl(True) once.
    ''' </summary>
    Public bRestorePhone As Boolean = False
    Public drawOffset_X As Double = 0
    Public drawOffset_Y As Double = 0
    ''' <summary>
    ''' When True, moving past either end of a list or the page range wraps around; when False it
    ''' stops at the end.
    ''' </summary>
    Public bLoopList As Boolean = True
    ''' <summary>
    ''' Lines drawn under the item list on every page, after the selected item's own description.
    ''' </summary>
    Public menuDescription As New List(Of String)
    ''' <summary>
    ''' Appends a fixed suffix unless the lower-cased title already contains it, then Clear builds
    ''' the first page under that title.
    ''' </summary>
    Sub New(sTitle As String)
        If Not sTitle.ToLower.Contains("by pelriria") Then
            sTitle += " by PelriRia"
        End If
        sMenuTitle = sTitle
        Clear()
    End Sub
    ''' <summary>
    ''' True for 200 ms after any getUserInp_ call.
    ''' </summary>
    Public Function userInputInProgress() As Boolean
        Return (Now.Subtract(userInputTimer).TotalMilliseconds < 200)
    End Function
    ''' <summary>
    ''' Opens the game's text input, prefilled with sDefault and capped at iMaxchar characters; text
    ''' that doesn't parse, such as "12a" or an empty entry, gives back iDefaultRes.
    ''' </summary>
    Public Function getUserInp_Integer(iDefaultRes As Integer, Optional sTitle As String = "", Optional sDefault As String = "", Optional iMaxchar As Integer = 10) As Integer
        userInputTimer = Now
        If sTitle <> "" Then
            GTA.UI.ShowSubtitle(sTitle)
        End If
        Dim s As String = Game.GetUserInput(sDefault, iMaxchar)
        Dim i As Integer
        If Integer.TryParse(s, i) Then
            Return i
        End If
        Return iDefaultRes
    End Function
    ''' <summary>
    ''' Same flow as getUserInp_Integer, but parsed as a Double; unparsable text gives back
    ''' fDefaultRes.
    ''' </summary>
    Public Function getUserInp_Float(fDefaultRes As Double, Optional sTitle As String = "", Optional sDefault As String = "", Optional iMaxchar As Integer = 10) As Double
        userInputTimer = Now
        If sTitle <> "" Then
            GTA.UI.ShowSubtitle(sTitle)
        End If
        Dim s As String = Game.GetUserInput(sDefault, iMaxchar)
        Dim f As Double
        If Double.TryParse(s, f) Then
            Return f
        End If
        Return fDefaultRes
    End Function
    ''' <summary>
    ''' Returns the typed text as it is; only an empty entry falls back to sDefaultRes. The prompt
    ''' stays up for 5000 ms.
    ''' </summary>
    Public Function getUserInp_Str(sDefaultRes As String, Optional sTitle As String = "", Optional sDefaultOpt As String = "", Optional iMaxchar As Integer = 10) As String
        userInputTimer = Now
        If sTitle <> "" Then
            GTA.UI.ShowSubtitle(sTitle, 5000)
        End If
        Dim s As String = Game.GetUserInput(sDefaultOpt, iMaxchar)
        If s <> "" Then
            Return s
        End If
        Return sDefaultRes
    End Function
    ''' <summary>
    ''' keyDown's answer: navigate when it used the key to move or close, an item's answerMode on
    ''' selection, valuesInc or valuesDec for Right or Left on a value item, and none when the key
    ''' was ignored.
    ''' </summary>
    Public Enum menuResult As Integer
        navigate
        selectItem
        none
        valuesInc
        valuesDec
    End Enum
    ''' <summary>
    ''' Does nothing unless the menu is on. The search step runs first and never returns, then
    ''' exactly one navigation branch can match the key.
    ''' </summary>
    Public Function keyDown(e As Keys) As menuResult
        If bMenuOn Then
            If userInputInProgress() Then
                Return menuResult.none
            End If

            ' bIgnoreNextKey swallows a single key and is then cleared; Back sets it on the parent
            ' menu it reopens.
            If bIgnoreNextKey OrElse Now.Subtract(timerIgnoreNextKey).TotalMilliseconds < 500 Then
                bIgnoreNextKey = False
                Return menuResult.none
            End If

            ' The search branch does not return. The same key still reaches the navigation checks
            ' below, so Back both trims the search text and closes the menu. Only the letter and
            ' top-row digit keys type: the codes from NumPad0 up also read as letters.
            If bSearchOnKeypress Then
                ' ChrW turns the key code into a character; letter keys give upper-case codes,
                ' which the ToLower below evens out.
                Dim ch As Char = ChrW(e)
                If e < Keys.NumPad0 AndAlso (Char.IsLetter(ch) OrElse Char.IsNumber(ch)) Then
                    searchText += ch
                    Dim found As Boolean = False
                    searchText = searchText.ToLower
                    ' Prefix matches win over substring matches: with searchText "ca" and items
                    ' "Red car" then "Cancel", the first pass picks "Cancel". If neither pass
                    ' matches, the highlight stays put.
                    For Each item As TMenuItem In menuOnScreen.itens
                        If (item.caption.ToLower.IndexOf(searchText) = 0) Then
                            menuOnScreen.index = menuOnScreen.itens.IndexOf(item)
                            found = True
                            Exit For
                        End If
                    Next
                    If Not found Then
                        For Each item As TMenuItem In menuOnScreen.itens
                            If item.caption.ToLower.Contains(searchText) Then
                                menuOnScreen.index = menuOnScreen.itens.IndexOf(item)
                                Exit For
                            End If
                        Next
                    End If
                    searchTimer = Now
                ElseIf e = Keys.Back Then
                    If searchText.Length > 0 Then
                        searchText = searchText.Substring(0, searchText.Length - 1)
                    End If
                    searchTimer = Now
                End If
            End If
            ' Moving above row 0 hands the same key to goPrevious; since Up is not a page key, it
            ' wraps within the page.
            If e = Keys.Prior OrElse e = Keys.NumPad8 OrElse (e = Keys.Up AndAlso bUpDownSupport) Then
                menuOnScreen.index -= 1
                If menuOnScreen.index < 0 Then
                    goPrevious(e)
                End If
                Return menuResult.navigate
            ElseIf e = Keys.Next OrElse e = Keys.NumPad2 OrElse (e = Keys.Down AndAlso bUpDownSupport) Then
                ' Moving past the last row hands the key to goNext, which wraps or clamps within
                ' the page.
                menuOnScreen.index += 1
                If menuOnScreen.index > menuOnScreen.itens.Count - 1 Then
                    goNext(e)
                End If
                Return menuResult.navigate
            ElseIf e = Keys.Return OrElse e = Keys.NumPad5 Then
                ' After "close" is handled, the item's answerMode is still returned to the caller.
                ' An empty page has no item to select.
                If selectedItem() Is Nothing Then Return menuResult.none
                ' An item named "close" closes this menu and shows topMenu.
                If selectedItem().name = "close" Then
                    closeMenu()
                    If Not topMenu Is Nothing Then
                        topMenu.showMenu()
                    End If
                ElseIf selectedItem.name = "4f65sd4prevMenu" Then
                    goPrevious(Keys.Left)
                    Return menuResult.navigate
                ElseIf selectedItem.name = "4f65sd4nextMenu" Then
                    goNext(Keys.Right)
                    Return menuResult.navigate
                End If
                Return menuOnScreen.itens(menuOnScreen.index).answerMode
            ElseIf e = Keys.Left OrElse e = Keys.NumPad4 Then
                ' Left on an item whose answerMode is valuesInc or valuesDec reports valuesDec so
                ' the caller can lower its value; on any other item it turns the page.
                If menuOnScreen.itens(menuOnScreen.index).answerMode = menuResult.valuesInc OrElse menuOnScreen.itens(menuOnScreen.index).answerMode = menuResult.valuesDec Then
                    Return menuResult.valuesDec
                Else
                    goPrevious(e)
                    Return menuResult.navigate
                End If
            ElseIf e = Keys.Right OrElse e = Keys.NumPad6 Then
                ' Mirror of Left: value items report valuesInc, others turn to the next page.
                If menuOnScreen.itens(menuOnScreen.index).answerMode = menuResult.valuesInc OrElse menuOnScreen.itens(menuOnScreen.index).answerMode = menuResult.valuesDec Then
                    Return menuResult.valuesInc
                Else
                    goNext(e)
                    Return menuResult.navigate
                End If
            ElseIf e = Keys.NumPad0 OrElse e = Keys.Back Then
                ' Back also trims the search text above before it reaches here.
                closeMenu()
                If Not topMenu Is Nothing Then
                    topMenu.bIgnoreNextKey = True
                    topMenu.showMenu()
                End If
                Return menuResult.navigate
            End If
        End If
        Return menuResult.none
    End Function
    ''' <summary>
    ''' Handles both running off the top of a page (any key) and turning back a page (Left or
    ''' NumPad4). With one page it only acts when index is below 0, wrapping to the last row or
    ''' clamping to 0. With 3 pages, Left on page 1 with bLoopList goes to page 3's last row and
    ''' sets pageText to " (Page 3 of 3)".
    ''' </summary>
    Private Sub goPrevious(key As Keys)
        ' This first pageText reflects the page before the move; the multi-page branch recomputes
        ' it at the end.
        Dim iPage As Integer = menus.IndexOf(menuOnScreen)
        If menus.Count > 1 Then
            pageText = " (Page " & (iPage + 1) & " of " & menus.Count & ")"
        Else
            pageText = ""
        End If

        Dim bChangePage As Boolean = (key = Keys.Left OrElse key = Keys.NumPad4)
        If menus.Count = 1 Then
            If menuOnScreen.index < 0 Then
                If bLoopList Then
                    menuOnScreen.index = menuOnScreen.itens.Count - 1
                Else
                    menuOnScreen.index = 0
                End If
            End If
        Else
            ' Without bLoopList, Left on the first page stays there and only resets the row to 0.
            If bChangePage Then
                iPage -= 1
                If iPage < 0 Then
                    If bLoopList Then
                        iPage = menus.Count - 1
                        menuOnScreen = menus(iPage)
                        menuOnScreen.index = menuOnScreen.itens.Count - 1
                    Else
                        iPage = 0
                        menuOnScreen.index = 0
                    End If
                Else
                    menuOnScreen = menus(iPage)
                    menuOnScreen.index = menuOnScreen.itens.Count - 1
                End If
            Else
                ' A non-page key past the top of a page wraps to that page's last row, or clamps
                ' to row 0 without bLoopList.
                If bLoopList Then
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
        End If
    End Sub
    ''' <summary>
    ''' Mirror of goPrevious for running off the bottom (any key) or turning forward (Right or
    ''' NumPad6); a forward turn lands on the new page's row 0. With 3 pages and bLoopList, Right on
    ''' page 3 goes to page 1.
    ''' </summary>
    Private Sub goNext(key As Keys)
        Dim iPage As Integer = menus.IndexOf(menuOnScreen)
        If menus.Count > 1 Then
            pageText = " (Page " & (iPage + 1) & " of " & menus.Count & ")"
        Else
            pageText = ""
        End If

        Dim bChangePage As Boolean = (key = Keys.Right OrElse key = Keys.NumPad6)
        If menus.Count = 1 Then
            If menuOnScreen.index > menuOnScreen.itens.Count - 1 Then
                If bLoopList Then
                    menuOnScreen.index = 0
                Else
                    menuOnScreen.index = menuOnScreen.itens.Count - 1
                End If
            End If
        Else
            If bChangePage Then
                iPage += 1
                If iPage > menus.Count - 1 Then
                    If bLoopList Then
                        iPage = 0
                        menuOnScreen = menus(iPage)
                        menuOnScreen.index = 0
                    Else
                        ' Without bLoopList the last page stays shown and the highlight moves to
                        ' its last row.
                        iPage = menus.Count - 1
                        menuOnScreen.index = menuOnScreen.itens.Count - 1
                    End If
                Else
                    menuOnScreen = menus(iPage)
                    menuOnScreen.index = 0
                End If
            Else
                If bLoopList Then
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
        End If
    End Sub
    ''' <summary>
    ''' Shows a subtitle and returns Nothing on an empty page; an index out of range is reset to 0
    ''' in place before the item is returned.
    ''' </summary>
    Public Function selectedItem() As TMenuItem
        If menuOnScreen.itens.Count = 0 Then
            GTA.UI.ShowSubtitle("No itens to show.")
            Return Nothing
        End If
        If menuOnScreen.index < 0 OrElse menuOnScreen.index > menuOnScreen.itens.Count - 1 Then
            menuOnScreen.index = 0
        End If
        Return menuOnScreen.itens(menuOnScreen.index)
    End Function
    ''' <summary>
    ''' Saves the row only when the menu was on, so a second call keeps the first saved value.
    ''' </summary>
    Public Sub closeMenu()
        If bMenuOn Then
            bMenuOn = False
            lastIndex = menuOnScreen.index
        End If
    End Sub
    ''' <summary>
    ''' Restores the saved row and turns the menu on; drawing happens only in later menuTick calls.
    ''' </summary>
    Public Sub showMenu()
        Native.Function.Call(CType(&H88CBB5CEB96B7BD2UL, Hash), Game.Player.Character, 0, 0)
        ' A saved index past the end of a list rebuilt shorter starts at 0, as in selectedItem.
        menuOnScreen.index = If(lastIndex < menuOnScreen.itens.Count, lastIndex, 0)
        ' With several pages, rows 0 and last hold the '>>>' and '<<<' items once menuTick has
        ' added them, so the highlight is moved inward: on a page of 5 rows, a saved 0 becomes 1
        ' and a saved 4 becomes 3.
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
    ''' DRAW_RECT places the rectangle by its centre, which is why menuTick adds half-width offsets
    ''' to its left-edge x. An empty Color is drawn black.
    ''' </summary>
    Public Shared Sub drawRect(xPerc As Double, yPerc As Double, wPerc As Double, hPerc As Double, col As Color)
        If col = Nothing Then
            col = Color.Black
        End If
        Native.Function.Call(Hash.DRAW_RECT, xPerc, yPerc, wPerc, hPerc, col.R, col.G, col.B, col.A)
    End Sub
    ''' <summary>
    ''' Counts the lines drawText would produce with the same wrapping rules and returns the count.
    ''' A CrLf becomes a space, or a '|' break when bIgnoreVBNewLine is False; a line ends at the
    ''' first space or '|' once it holds more than 80 characters, and a '|' always ends it without
    ''' being kept.
    ''' </summary>
    Public Shared Function getDrawTextLinesForText(sText As String, Optional bIgnoreVBNewLine As Boolean = True)
        Dim declinedMaxLenght As Boolean = False
        Dim s As String = ""
        Dim allLines As New List(Of String)

        If bIgnoreVBNewLine Then
            sText = sText.Replace(vbCrLf, " ")
        Else
            sText = sText.Replace(vbCrLf, "|")
        End If
        Dim ch As String
        Dim iLen As Integer = sText.Length
        For iPos As Integer = 0 To iLen - 1
            ch = sText(iPos)
            If ch <> "|" Then
                s += ch
            End If
            If s.Length > 80 OrElse ch = "|" Then
                If ch = "|" OrElse ch = " " Then
                    declinedMaxLenght = False
                    allLines.Add(s)
                    s = ""
                Else
                    If declinedMaxLenght = False Then
                        declinedMaxLenght = True
                    End If
                End If
            End If
            If declinedMaxLenght AndAlso (ch = " " OrElse ch = "|") Then
                declinedMaxLenght = False
                allLines.Add(s)
                s = ""
            End If
        Next
        ' When the leftover text holds "/NEWLINE", an extra "..." line is counted ahead of it.
        If s <> "" Then
            If s.Contains("/NEWLINE") Then
                allLines.Add("...")
                s = s.Replace("/NEWLINE", "nl")
            End If
            allLines.Add(s)
            s = ""
        End If
        Return allLines.Count
    End Function
    ''' <summary>
    ''' Wraps the text into lines just as getDrawTextLinesForText counts them, then draws each line
    ''' as its own text command. Every line sits sizeCoef × 0.07 lower than the one before: 0.021 of
    ''' the screen at the default 0.3. An empty Color draws white.
    ''' </summary>
    Public Shared Sub drawText(sText As String, xPerc As Double, yPerc As Double, Optional col As Color = Nothing, Optional centered As Boolean = False, Optional dropShadow As Boolean = True, Optional sizeCoef As Double = 0.3, Optional font As Short = 0, Optional bIgnoreVBNewLine As Boolean = True)
        If col = Nothing Then
            col = Color.White
        End If
        Dim declinedMaxLenght As Boolean = False
        Dim s As String = ""
        Dim allLines As New List(Of String)

        If bIgnoreVBNewLine Then
            sText = sText.Replace(vbCrLf, " ")
        Else
            sText = sText.Replace(vbCrLf, "|")
        End If
        Dim ch As String
        Dim iLen As Integer = sText.Length
        For iPos As Integer = 0 To iLen - 1
            ch = sText(iPos)
            If ch <> "|" Then
                s += ch
            End If
            If s.Length > 80 OrElse ch = "|" Then
                If ch = "|" OrElse ch = " " Then
                    declinedMaxLenght = False
                    allLines.Add(s)
                    s = ""
                Else
                    If declinedMaxLenght = False Then
                        declinedMaxLenght = True
                    End If
                End If
            End If
            If declinedMaxLenght AndAlso (ch = " " OrElse ch = "|") Then
                declinedMaxLenght = False
                allLines.Add(s)
                s = ""
            End If
        Next
        If s <> "" Then
            If s.Contains("/NEWLINE") Then
                allLines.Add("...")
                s = s.Replace("/NEWLINE", "nl")
            End If
            allLines.Add(s)
            s = ""
        End If
        Dim lineNumber As Double = 0
        For Each line As String In allLines
            ' Text style settings are reapplied before every line, since each _DRAW_TEXT call is
            ' separate.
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
            ' The "STRING" entry with a player-name substring component draws the line as literal
            ' text.
            Native.Function.Call(Hash._SET_TEXT_ENTRY, "STRING")
            Native.Function.Call(Hash.ADD_TEXT_COMPONENT_SUBSTRING_PLAYER_NAME, line)
            Native.Function.Call(Hash._DRAW_TEXT, xPerc, yPerc + lineNumber)
            lineNumber += sizeCoef * 0.07
        Next
    End Sub
    ''' <summary>
    ''' One page of the menu: its rows, the highlighted row in index and the title drawn above it.
    ''' </summary>
    Public Class TMenuOnScreen
        Public sName As String
        Public itens As New List(Of TMenuItem)
        Public title As String
        Public index As Integer = 0
        Public latestItemCreated As TMenuItem = Nothing
        Public timerAux As DateTime = Now
        ''' <summary>
        ''' Returns the first item whose name matches exactly, case included, or Nothing.
        ''' </summary>
        Public Function findItem(sName As String) As TMenuItem
            For Each item As TMenuItem In itens
                If item.name = sName Then
                    Return item
                End If
            Next
            Return Nothing
        End Function
        Sub New(sTitle As String)
            title = sTitle
        End Sub
    End Class
    ''' <summary>
    ''' Callers use this to empty the menu before refilling it with addItem.
    ''' </summary>
    Public Sub Clear()
        ' Leaves a single empty page that is both shown and filled, and drops all fixed items and
        ' the page label.
        menuOnScreen = New TMenuOnScreen(sMenuTitle)
        lastMenuOnScreenCreated = menuOnScreen
        menus.Clear()
        menus.Add(menuOnScreen)
        fixedMenuItens.Clear()
        pageText = ""
    End Sub
    ''' <summary>
    ''' Draws a controls legend in the lower right whose text and box alpha rise as hintFade falls,
    ''' so it fades in over 20 ticks; menuTick sets hintFade back to 1 whenever no controller is in
    ''' use, so the fade restarts.
    ''' </summary>
    Private Sub drawControllerHint()
        Dim y As Double = 0.84
        Dim x As Double = 0.835
        If hintFade > 0 Then
            hintFade -= 0.05
            If hintFade < 0.001 Then
                hintFade = 0
            End If
        End If
        Dim col As Color = Color.FromArgb(CInt(255 * (1 - hintFade)), 255, 255, 255)
        drawRect(x + 0.094, y + 0.0435, 0.2, 0.1, Color.FromArgb(CInt(150 * (1 - hintFade)), 0, 0, 0))

        drawText("Controls:", x, y, col)
        y += 0.04
        drawText("Up/Down/Left/Right:  Navigate", x, y, col)
        y += 0.025
        drawText("Sprint:  Select item", x, y, col)
    End Sub
    ''' <summary>
    ''' Turns off the phone-direction, sprint, radio, character wheel and cinematic camera inputs
    ''' that the menu reads as its own controls.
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
    ''' <summary>
    ''' Called every frame. With a controller in use, disableMenuControls runs every tick and for
    ''' 500 ms after the last such tick. With the menu on it adds page-turn items, reads controller
    ''' buttons, handles search mode and draws; with it off it re-enables what was disabled. Any
    ''' exception inside is caught and dropped.
    ''' </summary>
    Public Sub menuTick()
        If Now.Subtract(controllerTimer).TotalMilliseconds < 500 Then
            disableMenuControls()
        End If
        Try
            If bMenuOn Then
                If bAddPageItems Then
                    bAddPageItems = False
                    If menus.Count > 0 Then
                        ' Puts a '>>>' item first and a '<<<' item last on every page; pages that
                        ' already have them are skipped, so nothing is doubled.
                        For Each menu As TMenuOnScreen In menus
                            If menu.findItem("4f65sd4nextMenu") Is Nothing Then
                                menu.itens.Insert(0, New TMenuItem("4f65sd4nextMenu", ">>>"))
                            End If
                            If menu.findItem("4f65sd4prevMenu") Is Nothing Then
                                menu.itens.Insert(menu.itens.Count, New TMenuItem("4f65sd4prevMenu", "<<<"))
                            End If
                        Next
                    End If
                End If
                ' At most one button counts per tick, and each is fed to keyDown as a key; the
                ' cinematic camera button acts as NumPad0 and closes the menu. The buttons are
                ' read as disabled controls because disableMenuControls has just switched them
                ' off.
                If THelper.usingController Then
                    drawControllerHint()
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
                        keyDown(Keys.NumPad0)
                    End If
                Else
                    hintFade = 1
                End If
                If bSearchOnKeypress Then
                    ' Search mode turns off the game actions that letter keys would trigger, and
                    ' raises bControlsDisabled so the menu-off branch turns them back on.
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
                If bSearchOnKeypress AndAlso searchText <> "" Then
                    ' Shown for 100 ms and repeated each tick, so the search text stays up only
                    ' while the menu is drawn.
                    GTA.UI.ShowSubtitle(searchText, 100)
                    If Now.Subtract(searchTimer).TotalMilliseconds > 1000 Then
                        searchText = ""
                    End If
                End If
                THelper.toggleMenuControl(Not bUpDownSupport)
                bRestorePhone = True
                If Now.Subtract(menuOnScreen.timerAux).TotalMilliseconds > 100 Then
                    menuOnScreen.timerAux = Now
                End If

                ' x and y are the top-left of the first row; the rect offsets turn that into the
                ' centre drawRect needs. A title pushes the rows down by rowHeight × 1.5 ×
                ' scaleCoef, about 0.034.
                Dim x As Double = 0.015 + drawOffset_X
                Dim rowHeight As Double = 0.028 * scaleCoef
                Dim y As Double = 0.025 + drawOffset_Y
                Dim w As Double = Me.width
                Dim h As Double = 0.027
                Dim rectOffsetX As Double = (w * 0.5) - 0.003
                Dim rectOffsetY As Double = (h * 0.5) - 0.002
                Dim selectY As Double = y
                Dim yTitle As Double = y
                Dim xTitle As Double = x
                If menuOnScreen.title <> "" Then
                    y += (rowHeight * 1.5) * scaleCoef
                End If
                Dim targetItem As TMenuItem = Nothing
                ' The highlighted row is skipped here and drawn after the descriptions, so its
                ' larger frame lands on top of its neighbours. A "close" item still in default
                ' white is recoloured to specialItemTextColor.
                For itemIdx As Short = 0 To menuOnScreen.itens.Count - 1
                    Dim item As TMenuItem = menuOnScreen.itens(itemIdx)
                    If item.name = "close" AndAlso item.textColor = Color.White Then
                        item.textColor = specialItemTextColor
                    End If
                    If menuOnScreen.index <> itemIdx Then
                        drawRect(x + rectOffsetX, y + rectOffsetY, w, h, Color.FromArgb(item.backGAlpha, item.backGColor.R, item.backGColor.G, item.backGColor.B))
                        drawText(item.getCaption, x, y, item.textColor, , , 0.3 * scaleCoef)
                    Else
                        targetItem = menuOnScreen.itens(itemIdx)
                        selectY = y
                    End If
                    y += rowHeight
                Next
                If Not targetItem Is Nothing Then
                    ' The highlighted item's description lines run below the last row, in smaller
                    ' text on a shorter box.
                    If targetItem.description.Count > 0 Then
                        For Each s As String In targetItem.description
                            drawRect(x + rectOffsetX, y + rectOffsetY, w, h * 0.7, Color.FromArgb(150, 0, 0, 0))
                            drawText(s, x, y, Color.White, , , 0.21)
                            y += rowHeight
                        Next
                    End If
                End If
                If menuDescription.Count > 0 Then
                    For Each s As String In menuDescription
                        drawRect(x + rectOffsetX, y + rectOffsetY, w, h * 0.7, Color.FromArgb(150, 0, 0, 0))
                        drawText(s, x, y, Color.White, , , 0.21)
                        y += rowHeight
                    Next
                End If
                If Not targetItem Is Nothing Then
                    ' The frame is four centred rectangles, each a bit smaller than the last:
                    ' black, blue, black, then a white fill with the caption in black.
                    y = selectY
                    drawRect(x + rectOffsetX, y + rectOffsetY, w + 0.0085, h + 0.017, System.Drawing.Color.FromArgb(200, 0, 0, 0))
                    drawRect(x + rectOffsetX, y + rectOffsetY, w + 0.005, h + 0.01, System.Drawing.Color.FromArgb(200, 25, 200, 255))
                    drawRect(x + rectOffsetX, y + rectOffsetY, w + 0.0025, h + 0.005, System.Drawing.Color.FromArgb(200, 0, 0, 0))
                    drawRect(x + rectOffsetX, y + rectOffsetY, w, h, System.Drawing.Color.FromArgb(200, 255, 255, 255))
                    drawText(selectedItem.getCaption, x, y, System.Drawing.Color.Black, , , 0.3 * scaleCoef)
                End If

                ' The title band is drawn last, so it covers the top of the list; it shows the
                ' page suffix when there are several pages.
                If Not menuOnScreen.title = "" Then
                    drawRect(xTitle + rectOffsetX, yTitle + rectOffsetY, w * 1.045, h * 1.55, System.Drawing.Color.FromArgb(200, 0, 0, 0))
                    drawRect(xTitle + rectOffsetX, yTitle + rectOffsetY, w * 1.015, h * 1.15, System.Drawing.Color.FromArgb(200, 255, 255, 255))
                    drawText(menuOnScreen.title + pageText, xTitle - rectOffsetX * 0.02, yTitle - rectOffsetY * 0.3, System.Drawing.Color.Black, , , 0.4 * scaleCoef)
                End If
            Else
                ' bRestorePhone and bControlsDisabled each make their re-enable step run only once
                ' after the menu closes.
                hintFade = 1
                If bRestorePhone Then
                    bRestorePhone = False
                    THelper.toggleMenuControl(True)
                End If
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
    ''' Counts every row on every page, the fixed copies and page-turn items included.
    ''' </summary>
    Public Function totalItens() As Integer
        Dim iCount As Integer = 0
        For Each menu As TMenuOnScreen In menus
            For Each item As TMenuItem In menu.itens
                iCount += 1
            Next
        Next
        Return iCount
    End Function
    ''' <summary>
    ''' One row. name is used for lookups, duplicate checks and the special "close" and page-turn
    ''' handling; caption is shown; value, if set, follows the caption.
    ''' </summary>
    Public Class TMenuItem
        Public name As String
        Public caption As String
        Public value As String
        Public description As List(Of String) = New List(Of String)
        ''' <summary>
        ''' Value items should set this to valuesInc or valuesDec so that Left and Right report
        ''' value changes instead of turning the page.
        ''' </summary>
        Public answerMode As menuResult = menuResult.selectItem
        Public obj As Object
        Public backGAlpha As Byte = 150
        Public backGColor As Color = Color.Black
        Public textColor As Color = Color.White
        Public latestItemCreated As TMenuItem = Nothing
        Sub New(sName As String, sCaption As String)
            name = sName
            caption = sCaption
        End Sub
        ''' <summary>
        ''' Joins the two with no separator: caption "Speed: " with value "5" shows "Speed: 5".
        ''' </summary>
        Public Function getCaption() As String
            If value <> "" Then
                Return caption + value
            Else
                Return caption
            End If
        End Function
    End Class
    ''' <summary>
    ''' Appends to the page being filled and registers the item so addItem copies it onto every
    ''' later page. A non-empty name already on that page gives back Nothing, and nothing is added
    ''' or registered. Unlike addItem it always appends, whatever the page index.
    ''' </summary>
    Public Function addFixedItem(sName As String, sCaption As String, Optional sValue As String = "") As TMenuItem
        lastMenuOnScreenCreated.latestItemCreated = Nothing
        If Not sName = "" Then
            For Each item As TMenuItem In lastMenuOnScreenCreated.itens
                If item.name = sName Then
                    Return Nothing
                End If
            Next
        End If

        Dim newItem As New TMenuItem(sName, sCaption)
        lastMenuOnScreenCreated.itens.Add(newItem)
        lastMenuOnScreenCreated.latestItemCreated = newItem
        newItem.value = sValue
        fixedMenuItens.Add(newItem)

        Return lastMenuOnScreenCreated.latestItemCreated
    End Function
    ''' <summary>
    ''' Copies only name, caption and value into new items through addItem, so description,
    ''' answerMode and colours are not carried over to the copies.
    ''' </summary>
    Private Sub addFixedItems()
        For Each item As TMenuItem In fixedMenuItens
            addItem(item.name, item.caption, item.value, -1)
        Next
    End Sub
    Public Function addItem(sName As String, sCaption As String, Optional sValue As String = "", Optional index As Integer = -1) As TMenuItem
        ' A new page starts when this page, plus the item being added, plus every fixed item,
        ' reaches maxItensOnScreen, or passes it when a fixed item came after the items. For
        ' example, with 35 and 2 fixed items, a page holding 32 items rolls over before the 33rd is
        ' added. The fixed items are copied onto the new page first, so they lead each later page.
        If lastMenuOnScreenCreated.itens.Count + 1 + fixedMenuItens.Count >= maxItensOnScreen Then
            lastMenuOnScreenCreated = New TMenuOnScreen(sMenuTitle)
            menus.Add(lastMenuOnScreenCreated)
            If menus.Count > 1 Then
                ' While filling, the label always names page 1 with the current page count.
                pageText = " (Page 1 of " & menus.Count & ")"
            Else
                pageText = ""
            End If
            addFixedItems()
            ' Asks the next menuTick with the menu on to add the page-turn items to every page.
            bAddPageItems = True
        End If
        lastMenuOnScreenCreated.latestItemCreated = Nothing
        If Not sName = "" Then
            For Each item As TMenuItem In lastMenuOnScreenCreated.itens
                If item.name = sName Then
                    Return Nothing
                End If
            Next
        End If

        ' With the page's index at 0 the item is appended; otherwise it goes in at index, ahead of
        ' the highlighted row, so on a 5-row page with index 2 it becomes row 2.
        Dim newItem As New TMenuItem(sName, sCaption)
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
    ''' Time of the last tick with a controller in use; its default value is far in the past, so the
    ''' 500 ms check in menuTick starts out False.
    ''' </summary>
    Private controllerTimer As DateTime
End Class
