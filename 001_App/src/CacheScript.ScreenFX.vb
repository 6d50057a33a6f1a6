Imports System.IO
Imports GTA
Imports GTA.UI
Imports GTA.Native

Partial Public Class CacheScript
    Inherits Script

    Private Sub ScanWatchedItems()
        QuinaryObject.ResetActiveMenu()
        Title = Title.Trim().ToLower()
        QuinaryObject.AddMenuItem(Texts.FilterItemText, Texts.FilterItemDescription, Title)
        QuinaryObject.AddMenuItem(Texts.PriorityItemText, Texts.PriorityItemDescription, CStr(Priority))
        QuinaryObject.AddMenuItem(Texts.OverlayItemText, Texts.OverlayItemDescription, CStr(IsOverlay))
        QuinaryObject.AddMenuItem(Texts.ApplyItemText, Texts.ApplyItemDescription, "")
        QuinaryObject.AddMenuItem(Texts.LogItemText, Texts.LogItemDescription, "")
        QuinaryObject.AddMenuItem(Texts.ClearItemText, Texts.ClearItemDescription, "")
        QuinaryObject.AddMenuItem(Texts.VehiclesHeaderText, " ", "")

        For Each device In VehicleNames
            ' An empty filter lists every vehicle; otherwise names match by case-insensitive
            ' substring, since Title was lowercased above.
            If Not (Title <> "" AndAlso Not device.ToLower().Contains(Title)) Then
                QuinaryObject.AddMenuOption(device, device, "", -1)
            End If
        Next

        If Not Description = "" Then
            ' If several menus hold the item, the last one in the stack becomes active.
            For Each VEHICLE As MenuController.MenuList In QuinaryObject.MenuStack
                If Not VEHICLE.findItem(Description) Is Nothing Then
                    QuinaryObject.ActiveMenu = VEHICLE
                    QuinaryObject.ActiveMenu.index = VEHICLE.itens.IndexOf(VEHICLE.findItem(Description))
                End If
            Next
        End If

    End Sub

    Private Sub ApplyItemChange()
        ' Header rows are not taken as a choice, so Footer keeps its earlier value.
        If Not QuinaryObject.GetSelectedItem().name.StartsWith(Texts.HeaderPrefix) Then Footer = QuinaryObject.GetSelectedItem().name
        If Not Footer = "" Then
            If Not Description = "" Then
                Native.Function.Call(Hash._STOP_SCREEN_EFFECT, Description)
            End If
            Native.Function.Call(Hash._START_SCREEN_EFFECT, Footer, Priority, IsOverlay)
            ShowSubtitle(Texts.AppliedMessage + Footer, 5000)
            ' Remembers the applied name, so the next apply passes it first and the menu rebuild
            ' can reselect it.
            Description = Footer
        End If
    End Sub

    Private Sub MarkCheckTime()
        DeadlineTime = Now
        IsCancelled = True
    End Sub

    Private Sub ProcessDebouncedCheck()

        If IsCancelled = True Then
            ' Stays True until 350 ms have passed since the last MarkCheckTime, and each new mark
            ' restarts the wait, so only the last change in a burst is applied. Marks at 0 and 200
            ' ms apply at the first check at or after 550 ms.
            IsCancelled = Now().Subtract(DeadlineTime).TotalMilliseconds < 350
            If IsCancelled = False Then
                ApplyItemChange()
            End If
        End If

    End Sub

    Private Sub WriteLogEntry()
        Dim writer As StreamWriter = Nothing
        Try
            ' True appends, so earlier entries are kept.
            writer = New StreamWriter(Texts.LogFilePath, True)
            writer.WriteLine(Now.ToString() + Texts.LogNameLabel + Footer + Texts.LogPriorityLabel + CStr(Priority) + Texts.LogOverlayLabel + CStr(IsOverlay))
            writer.WriteLine(Texts.LogCallPrefix + Footer + Texts.LogCallSeparator + CStr(Priority) + ", " + CStr(IsOverlay) + ")")
            writer.WriteLine(Texts.LogModelPrefix + Footer + Texts.LogModelSuffix)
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

    Private Function IsAvailable() As Boolean
        Return False
    End Function

End Class
