Imports System.IO
Imports GTA
Imports GTA.UI
Imports GTA.Native

Partial Public Class CacheScript
    Inherits Script

    ''' <summary>
    ''' Rebuilds the screen-effect menu: settings and action rows first, then a header row, then
    ''' each effect name that passes the filter. The trimmed, lowercased filter is stored back for
    ''' later rebuilds.
    ''' </summary>
    Private Sub loadScreenFXMenu()
        mScreenFXMenu.ResetActiveMenu()
        sScreenFXFilter = sScreenFXFilter.Trim().ToLower()
        mScreenFXMenu.AddMenuItem(Texts.FilterItemText, Texts.FilterItemDescription, sScreenFXFilter)
        mScreenFXMenu.AddMenuItem(Texts.TimeItemText, Texts.TimeItemDescription, CStr(screenFXTime))
        mScreenFXMenu.AddMenuItem(Texts.LoopItemText, Texts.LoopItemDescription, CStr(bScreenFXLoop))
        mScreenFXMenu.AddMenuItem(Texts.ApplyItemText, Texts.ApplyItemDescription, "")
        mScreenFXMenu.AddMenuItem(Texts.LogItemText, Texts.LogItemDescription, "")
        mScreenFXMenu.AddMenuItem(Texts.ClearItemText, Texts.ClearItemDescription, "")
        mScreenFXMenu.AddMenuItem(Texts.VehiclesHeaderText, " ", "")

        For Each screenFX In screenFXList_GTAV
            ' An empty filter lists every effect; otherwise names match by case-insensitive
            ' substring, since sScreenFXFilter was lowercased above.
            If Not (sScreenFXFilter <> "" AndAlso Not screenFX.ToLower().Contains(sScreenFXFilter)) Then
                mScreenFXMenu.AddMenuOption(screenFX, screenFX, "", -1)
            End If
        Next

        ' When an effect is already running, every menu on the stack is searched for its item, and
        ' the cursor moves there so the rebuilt menu opens on the effect in use. If several menus
        ' hold it, the last match wins.
        If Not sScreenFXActual = "" Then
            For Each menu As MenuController.MenuList In mScreenFXMenu.MenuStack
                If Not menu.findItem(sScreenFXActual) Is Nothing Then
                    mScreenFXMenu.ActiveMenu = menu
                    mScreenFXMenu.ActiveMenu.index = menu.itens.IndexOf(menu.findItem(sScreenFXActual))
                End If
            Next
        End If

    End Sub

    ''' <summary>
    ''' Starts the selected effect after stopping the one started here before. Nothing happens until
    ''' an effect has been selected.
    ''' </summary>
    Private Sub doScreenFX()
        ' Header rows are not taken as a choice, so sScreenFXSelected keeps its earlier value.
        If Not mScreenFXMenu.GetSelectedItem().name.StartsWith(Texts.HeaderPrefix) Then sScreenFXSelected = mScreenFXMenu.GetSelectedItem().name
        If Not sScreenFXSelected = "" Then
            If Not sScreenFXActual = "" Then
                Native.Function.Call(Hash._STOP_SCREEN_EFFECT, sScreenFXActual)
            End If
            Native.Function.Call(Hash._START_SCREEN_EFFECT, sScreenFXSelected, screenFXTime, bScreenFXLoop)
            ShowSubtitle(Texts.AppliedMessage + sScreenFXSelected, 5000)
            ' Keeping the running name lets the next call stop it and lets loadScreenFXMenu place
            ' the cursor on it.
            sScreenFXActual = sScreenFXSelected
        End If
    End Sub

    ''' <summary>
    ''' Marks a change for handleScreenFX, which applies it after a quiet interval instead of at
    ''' once.
    ''' </summary>
    Private Sub UpdateHoldTimeScreenFX()
        hold_screenFXTime = Now
        hold_screenFXPending = True
    End Sub

    ''' <summary>
    ''' Meant to be polled repeatedly. It does nothing unless a change is pending.
    ''' </summary>
    Private Sub handleScreenFX()

        If hold_screenFXPending = True Then
            ' Stays True until 350 ms have passed since the last UpdateHoldTimeScreenFX, and each new mark
            ' restarts the wait, so only the last change in a burst is applied. Marks at 0 and 200
            ' ms apply at the first check at or after 550 ms.
            hold_screenFXPending = Now().Subtract(hold_screenFXTime).TotalMilliseconds < 350
            If hold_screenFXPending = False Then
                doScreenFX()
            End If
        End If

    End Sub

    ''' <summary>
    ''' Appends three lines for the selected effect to the log file, creating the file if needed: a
    ''' timestamped summary, a call line with the same values, and a line built around the name.
    ''' Failures show as a subtitle instead of being thrown.
    ''' </summary>
    Private Sub saveScreenFXParams()
        Dim writer As StreamWriter = Nothing
        Try
            writer = New StreamWriter(Texts.LogFilePath, True)
            writer.WriteLine(Now.ToString() + Texts.LogNameLabel + sScreenFXSelected + Texts.LogTimeLabel + CStr(screenFXTime) + Texts.LogLoopLabel + CStr(bScreenFXLoop))
            writer.WriteLine(Texts.LogCallPrefix + sScreenFXSelected + Texts.LogCallSeparator + CStr(screenFXTime) + ", " + CStr(bScreenFXLoop) + ")")
            writer.WriteLine(Texts.LogModelPrefix + sScreenFXSelected + Texts.LogModelSuffix)
            writer.Dispose()
            writer.Close()
            ShowSubtitle(Texts.LogSavedMessage)
        Catch ex As Exception
            ShowSubtitle(Texts.LogErrorMessage + ex.Message)
            If writer IsNot Nothing Then
                writer.Dispose()
                writer.Close()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Always reports that no loading is in progress.
    ''' </summary>
    Private Function getLoadingInProgress() As Boolean
        Return False
    End Function

End Class
