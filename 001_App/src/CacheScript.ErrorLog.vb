' Watches the game folder for log files, pulls the last error section from the newest one and
' shows it as an on-screen text box; it also draws a player-position debug bar. CheckErrorLog does
' three things on each call: the Ctrl+L shortcut opens the last parsed log, the two message lists
' are drawn, and on every 500th mRefCounter value the folder is rescanned. A successful scan fills
' tInformationBoxError with a short timestamped notice and tInformationBoxInfo with the parsed
' lines. It also sets sSHDNLogFilename, which the shortcut needs before it does anything.
' DrawDebugInfo stands apart, gated by bGetPlayerPos, and writes position and entity-offset text
' to the log on Ctrl+C.
Imports System.Drawing
Imports System.Windows.Forms
Imports GTA
Imports GTA.Math

Partial Public Class CacheScript
    Inherits Script

    Private Sub CheckErrorLog()
        ' Every part below, the rescan included, is skipped while bCheckForSHDNMonitor is false.
        If (Not bCheckForSHDNMonitor) Then Return

        ' sSHDNLogFilename stays empty until a scan parses a file with an error section, so Ctrl+L
        ' does nothing before that.
        If (sSHDNLogFilename <> "") Then
            If (THelper._iskeyPressed(Keys.ControlKey) AndAlso THelper._iskeyPressed(Keys.L)) Then
                UI.ShowSubtitle(Texts.ShowingLog, 1000)
                Wait(500)
                ' The path is wrapped in quotes so a path with spaces reaches the viewer as one
                ' argument; the Wait calls pause this script around the launch.
                Process.Start(Texts.LogViewer, """" + sSHDNLogFilename + """")

                Wait(1000)
                UI.ShowSubtitle(Texts.DrawingLastString, 5000)
            End If
        End If

        ' The error notice is drawn only inside this block, so it also needs tInformationBoxInfo
        ' to be non-empty; a successful parse leaves both lists filled.
        If (tInformationBoxInfo.Count > 0) Then
            ' While bInformationBoxOn is true the full parsed list shows; otherwise only the short
            ' error notice does.
            If (bInformationBoxOn) Then
                'draw list
                MenuController.DrawRect(0.5, 0.025 * tInformationBoxInfo.Count * 0.5, 1.0, 0.025 * tInformationBoxInfo.Count, Color.FromArgb(150, &H0, &H0, &H0))
                ' The backdrop is 0.025 of screen height per line, centred at half its height so
                ' its top touches the screen edge: 8 lines span 0 to 0.2. Each line is placed by
                ' its list index, 0.021 apart starting at 0.01.
                For Each message As String In tInformationBoxInfo
                    Dim messageIndex As Integer = tInformationBoxInfo.IndexOf(message)
                    MenuController.DrawText(tInformationBoxInfo(messageIndex), 0.01, 0.01 + 0.021 * messageIndex, Nothing, False, True, 0.3, 0, True)
                Next
                ' Backspace empties both lists, which keeps this whole block from drawing until
                ' the next parse refills them.
                If (THelper._iskeyPressed(Keys.Back)) Then
                    tInformationBoxInfo.Clear()
                    tInformationBoxError.Clear()
                    bInformationBoxOn = False
                End If
            Else
                If (tInformationBoxError.Count > 0) Then
                    MenuController.DrawRect(0.5, 0.025 * tInformationBoxError.Count * 0.5, 1.0, 0.025 * tInformationBoxError.Count, Color.FromArgb(150, &H0, &H0, &H0))
                    For Each warning As String In tInformationBoxError
                        Dim warningIndex As Integer = tInformationBoxError.IndexOf(warning)
                        MenuController.DrawText(tInformationBoxError(warningIndex), 0.01, 0.0015 + 0.021 * warningIndex, Nothing, False, True, 0.3, 0, True)
                    Next

                    ' dtInformationBoxError is set when the notice is created, so the notice
                    ' vanishes about ten seconds later even without a key press.
                    Dim currentTime As Date = Now
                    Dim elapsed As TimeSpan = currentTime.Subtract(dtInformationBoxError)
                    If (elapsed.TotalSeconds > 10) Then
                        tInformationBoxError.Clear()
                    End If

                    If (THelper._iskeyPressed(Keys.Back)) Then
                        tInformationBoxError.Clear()
                        tInformationBoxInfo.Clear()
                        bInformationBoxOn = False
                    End If
                End If
            End If
        End If

        ' The folder is scanned only on every 500th counter value, or at once when
        ' bLoadingSHDNFiles is set.
        If ((mRefCounter Mod 500) = 0 OrElse bLoadingSHDNFiles) Then
            ' Only the current directory is searched, not subfolders; an empty result leaves
            ' lastFound as it was.
            Dim files() As String = IO.Directory.GetFiles(".\", Texts.LogFilePattern, IO.SearchOption.TopDirectoryOnly)
            Dim lastFile As String = ""
            ' When bLoadingSHDNFiles is set, only files written from now on count. The scan also
            ' goes on even if none is found.
            Dim lastFound As Boolean = bLoadingSHDNFiles
            If (bLoadingSHDNFiles) Then
                ' Clearing the flag makes the forced scan happen once; later scans wait for the
                ' counter.
                bLoadingSHDNFiles = False
                dtSHDNLogFile = Now
            End If
            For Each file As String In files
                ' A file that cannot be inspected is skipped, so one unreadable entry does not
                ' stop the scan.
                Try
                    Dim fi As New IO.FileInfo(file)
                    ' dtSHDNLogFile only moves forward, so each scan picks the newest file written
                    ' after the previously newest one.
                    If (fi.LastWriteTime > dtSHDNLogFile) Then
                        dtSHDNLogFile = fi.LastWriteTime
                        lastFile = fi.FullName
                        lastFound = True
                    End If
                Catch ex As Exception
                End Try
            Next
            ' When the scan was forced, lastFound is already true even with lastFile empty, which
            ' the check below catches.
            If (Not lastFound) Then
                Return
            End If
            If (lastFile <> "" AndAlso IO.File.Exists(lastFile)) Then
                Dim lastTextReader As New IO.StreamReader(lastFile)
                Try
                    Dim text As String = lastTextReader.ReadToEnd()
                    ' sSHDNLogContent holds the whole text of the last parsed file, so an unchanged
                    ' file is not parsed again.
                    If Not (sSHDNLogContent <> "" AndAlso sSHDNLogContent = text) Then
                        ' Only the last marker in the file is parsed; -1 means there is none.
                        Dim errorStart As Integer = text.LastIndexOf(Texts.ErrorMarker, StringComparison.CurrentCultureIgnoreCase)
                        If (errorStart >= 0) Then
                            Dim currentLine As String = ""
                            Dim currentChar As String = ""
                            ' Both lists are rebuilt from scratch and the error timer restarts, so
                            ' a new parse replaces whatever was shown before.
                            tInformationBoxError.Clear()
                            tInformationBoxError.Add(Now.ToString() + Texts.ErrorNotice)
                            dtInformationBoxError = Now
                            tInformationBoxInfo.Clear()
                            tInformationBoxInfo.Add(Texts.ErrorHeader)
                            tInformationBoxInfo.Add("")
                            ' The loop reads from the last marker to the end of the text.
                            Do While (errorStart < text.Length)
                                currentChar = CStr(text(errorStart))
                                ' Letters, digits, spaces and punctuation are kept; any other
                                ' character, such as a line break or a symbol, ends the current
                                ' line and is itself dropped. A line also ends at 90 characters,
                                ' and the character that triggers the break is lost: a
                                ' 95-character run gives a 90-character line, drops the 91st and
                                ' starts the next line at the 92nd.
                                If currentLine.Length < 90 AndAlso (currentChar = " " OrElse IsNumeric(currentChar) OrElse Char.IsLetterOrDigit(CChar(currentChar)) OrElse Char.IsPunctuation(CChar(currentChar))) Then
                                    currentLine += currentChar
                                Else
                                    If currentLine.Trim() <> "" Then
                                        tInformationBoxInfo.Add(currentLine)
                                    End If
                                    currentLine = ""
                                End If

                                errorStart += 1
                            Loop
                            ' The last line may end with the file, with no character after it.
                            If currentLine.Trim() <> "" Then tInformationBoxInfo.Add(currentLine)

                            ' Header and blank line make two entries, so more than two means at
                            ' least one parsed line. Otherwise both lists are emptied and
                            ' sSHDNLogContent is left unchanged, so the same file is read again on
                            ' the next scan.
                            If (tInformationBoxInfo.Count > 2) Then
                                sSHDNLogContent = text
                                sSHDNLogFilename = lastFile
                                tInformationBoxInfo.Add("")
                                tInformationBoxInfo.Add(Texts.LastFileNotice)
                                tInformationBoxInfo.Add("")
                                tInformationBoxInfo.Add(Texts.SharePrompt)
                                THelper.playPainSound(Game.Player.Character, THelper.TPainType.pain_pos_puke)
                            Else
                                tInformationBoxError.Clear()
                                tInformationBoxInfo.Clear()
                            End If
                        End If
                    End If
                Catch ex As Exception
                End Try

                Try
                    ' Closing sits in its own Try after the parse, so the reader is released even
                    ' when reading or parsing threw.
                    lastTextReader.Close()
                    lastTextReader.Dispose()
                Catch ex As Exception
                End Try
            End If
        End If
    End Sub

    Private Sub DrawDebugInfo()
        If (Not bGetPlayerPos) Then Return

        Dim pos As Vector3 = Game.Player.Character.Position
        ' Values are rounded to two decimals to keep the bar and the logged line short.
        pos.X = CSng(System.Math.Round(pos.X, 2))
        pos.Y = CSng(System.Math.Round(pos.Y, 2))
        pos.Z = CSng(System.Math.Round(pos.Z, 2))
        Dim heading As Double = System.Math.Round(Game.Player.Character.Heading, 2)

        'draw bottom text
        Dim logText As String = Texts.DebugPrefix + pos.ToString() + Texts.HeadingLabel & heading
        MenuController.DrawRect(0.5, 0.97, 1.0, 0.05, Color.FromArgb(150, &H0, &H0, &H0))
        MenuController.DrawText(logText, 0.5, 0.95, Color.White, True, True, 0.3, 0, True)
        MenuController.DrawText(Texts.VersionLabel, 0.5, 0.97, Color.White, True, True, 0.3, 0, True)

        'draw 3d text
        Dim raycast As RaycastResult = World.Raycast(Game.Player.Character.Position, Game.Player.Character.Position + Vector3.WorldDown * 1.5F, IntersectOptions.Everything, Game.Player.Character)
        Dim output As String = ""
        Dim hitOffset As Vector3 = Vector3.Zero

        ' The ray runs 1.5 units straight down and ignores the player's own character. On an
        ' entity hit, the hit point is converted into that entity's local coordinates and drawn
        ' where it hit; otherwise hitOffset stays zero.
        If (raycast.DitHitEntity) Then
            hitOffset = raycast.HitEntity.GetOffsetFromWorldCoords(raycast.HitCoords)
            THelper.draw3dText(hitOffset.ToString(), raycast.HitCoords, Nothing, Nothing, True, True, 0.3, 0)
        End If

        If (THelper._iskeyPressed(Keys.C) AndAlso THelper._iskeyPressed(Keys.ControlKey)) Then
            Dim hash As String = mMenu.PromptForString("", Texts.PromptTitle, "", 100).Trim()
            THelper.logMsg("", True, False, False, Texts.HashLogTag, 0)
            THelper.logMsg(Texts.HashPrefix + hash, True, True, True, Texts.KeyboardLogTag, 0)

            logText = Texts.GoToPrefix & pos.X & ", " & pos.Y & ", " & pos.Z & Texts.HeadingSeparator & heading
            ' The two replacements turn culture decimal commas into dots while keeping the ", "
            ' separators: "12,5, 3,25" becomes "12.5. 3.25" and then "12.5, 3.25".
            logText = logText.Replace(",", ".")
            logText = logText.Replace(". ", ", ")

            ' The offset is appended only when the raycast hit an entity on this call.
            If (hitOffset <> Vector3.Zero) Then
                output = Texts.PlanePrefix & hitOffset.X & ", " & hitOffset.Y & ", " & hitOffset.Z & ")"
                output = output.Replace(",", ".")
                output = output.Replace(". ", ", ")
                logText = logText + Texts.CommentSeparator + output
            End If

            THelper.logMsg(logText, True, False, False, Texts.PositionLogTag, 0)
            UI.ShowSubtitle(Texts.CopiedToLog, 1500)
            ' The pause also keeps a held Ctrl+C from prompting again on the very next tick.
            Wait(1500)
        End If
    End Sub

End Class
