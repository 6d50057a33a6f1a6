' Fetches short news records from a web service, caches them in a text file and shows them in an
' in-game menu. Each record is a string of ';'-separated fields that begins with an id, and lNews
' holds them oldest first. The constructor loads the cache, and the code rewrites the file after
' each change. Every request is a call to wClientDownloadString followed by waitWebClient, and
' together they leave the reply in the shared ClientResult field. Request code 1 serves
' getNewsCount, 2 fetches the list and 3 fetches one record. Two ids kept in the INI file let
' later requests ask only for newer items.
Imports System.Drawing
Imports System.IO
Imports System.Net
Imports System.Windows.Forms
Imports GTA

Public Class TEvsaLin
    Public bEnabled As Boolean = True
    ''' <summary>
    ''' Raw records in file order, oldest first, with no duplicates. loadOldNews caps the list at
    ''' 100 entries.
    ''' </summary>
    Dim lNews As New List(Of String)
    ''' <summary>
    ''' Set by getNewsList and sent as the last parameter of the list request.
    ''' </summary>
    Dim lastNewID As Integer = 0
    ''' <summary>
    ''' Id of the newest record shown in the menu. It is sent as the last parameter of the count
    ''' request.
    ''' </summary>
    Dim lastNewShowID As Integer = 0
    Dim lastCheckDate As Date
    ''' <summary>
    ''' Cached reply of getNewsCount, returned while the last check is under 10 minutes old.
    ''' </summary>
    Dim lastCheckValue As String = "0"

    ''' <summary>
    ''' Loads only when the list is empty, so a repeat call does nothing. A missing file makes the
    ''' StreamReader throw, and the list stays empty.
    ''' </summary>
    Private Sub loadOldNews()
        If lNews.Count = 0 Then
            Dim bSave As Boolean = False
            Dim reader As StreamReader = Nothing
            Try
                reader = New StreamReader(".\Scripts\LorveTia_news.txt")
                While Not reader.EndOfStream
                    Dim s As String = reader.ReadLine
                    If s.Trim.Length = 0 Then Continue While ' se for linha em branco...
                    If Not lNews.Contains(s) Then lNews.Add(s)
                End While
                ' Keeps the newest 100 by dropping from the front. A file of 130 distinct lines
                ' loses its 30 oldest and is then rewritten.
                Do While lNews.Count > 100
                    lNews.RemoveAt(0)
                    bSave = True
                Loop

                ' The thrown exception sends the success path into the Catch block, which closes
                ' the reader for both outcomes.
                Throw New Exception("done")
            Catch ex As Exception
                Try
                    If reader IsNot Nothing Then
                        reader.Close()
                        reader.Dispose()
                    End If
                Catch
                End Try
            End Try
            If bSave Then saveOldNews(lNews, True)
        End If
    End Sub

    ''' <summary>
    ''' pNews is only checked for Nothing; the lines written always come from lNews.
    ''' </summary>
    Private Sub saveOldNews(pNews As List(Of String), Optional bClear As Boolean = False)
        If pNews Is Nothing Then Exit Sub
        Dim writer As StreamWriter = Nothing
        Try
            If bClear Then
                Try
                    If File.Exists(".\Scripts\LorveTia_news.txt") Then File.Delete(".\Scripts\LorveTia_news.txt")
                Catch
                End Try
            End If
            ' The StreamWriter overwrites the file, so the file ends up as an exact copy of lNews.
            writer = New StreamWriter(".\Scripts\LorveTia_news.txt")
            For Each s As String In lNews
                writer.WriteLine(s)
            Next
            ' Routes the success path into the Catch block, which closes the writer and flushes
            ' the lines to disk.
            Throw New Exception("done")
        Catch ex As Exception
            Try
                If writer IsNot Nothing Then
                    writer.Close()
                    writer.Dispose()
                End If
            Catch
            End Try
        End Try
    End Sub

    Public Function getIniFile() As String
        Return ".\Scripts\EvsaLin.ini"
    End Function

    Private Sub loadLastIDConfig()
        Dim tempINI As New CustomIniFile(getIniFile)
        lastNewID = tempINI.settingsGetInt32("lastNewID", "general", lastNewID, True)
    End Sub

    Private Sub saveLastIDConfig()
        Dim tempINI As New CustomIniFile(getIniFile)
        tempINI.WriteINI("lastNewID", "general", lastNewID)
    End Sub

    Private Sub loadLastShowIDConfig()
        Dim tempINI As New CustomIniFile(getIniFile)
        lastNewShowID = tempINI.settingsGetInt32("lastNewShowID", "general", lastNewShowID, True)
    End Sub

    Private Sub saveLastShowIDConfig()
        Dim tempINI As New CustomIniFile(getIniFile)
        tempINI.WriteINI("lastNewShowID", "general", lastNewShowID)
    End Sub

    Private Function getNewsServiceUrl() As String
        Try
            ' The news service's address can be pointed elsewhere in EvsaLin.ini.
            Return New CustomIniFile(getIniFile).settingsGetString("newsServiceUrl", "general", "https://newsservice.example/rest/service/checkNews?code=", True)
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Without bForce, a call 7 minutes after the last check returns lastCheckValue, and a call at
    ''' 11 minutes queries again. Failures and timeouts become "-1", and that value is cached as
    ''' well.
    ''' </summary>
    Public Function getNewsCount(bForce As Boolean) As String
        If Not bForce Then
            If (Now.Subtract(lastCheckDate).TotalMinutes < 10) Then
                Return lastCheckValue
            End If
        End If
        ' The timestamp is set before the request, so a failed request still blocks retries for 10
        ' minutes.
        lastCheckDate = Now
        loadLastShowIDConfig()
        wClientDownloadString(getNewsServiceUrl() + "1" + "&last=" & lastNewShowID, Nothing)
        waitWebClient()
        If ClientResult.StartsWith("Error") Then ClientResult = "-1"
        If ClientResult.StartsWith("timeout") Then ClientResult = "-1"
        lastCheckValue = ClientResult
        Return ClientResult
    End Function

    ''' <summary>
    ''' Returns Nothing when the reply is an error or timeout. Otherwise it returns the non-blank
    ''' "{"-separated chunks and saves lastNewID.
    ''' </summary>
    Private Function getNewsList() As List(Of String)
        Dim StartDate As Date = Now
        loadLastIDConfig()
        wClientDownloadString(getNewsServiceUrl() + "2" + "&last=" & lastNewID, Nothing)
        waitWebClient()


        UI.ShowSubtitle("loading...")
        ' Keeps "loading..." on screen for at least 1.5 seconds from the start, counting the time
        ' spent waiting for the reply.
        While Now.Subtract(StartDate).TotalMilliseconds < 1500
            Script.Wait(5)
        End While
        UI.ShowSubtitle("loading...", 100)
        If ClientResult.StartsWith("Error") OrElse ClientResult.StartsWith("timeout") Then Return Nothing
        Dim l As New List(Of String)
        ' A reply "{5;A{7;B" splits into "", "5;A" and "7;B". The blank chunk is skipped, and
        ' lastNewID ends as 7 because the last chunk with exactly two fields wins.
        Dim s() As String = ClientResult.Split("{")
        For Each line As String In s
            If line.Trim <> "" Then
                l.Add(line)
                Dim s2() As String = line.Split(";")
                If s2.Count = 2 Then
                    ' The String is converted to Integer, so a non-numeric id throws to the
                    ' caller.
                    lastNewID = s2(0)
                End If
            End If
        Next
        saveLastIDConfig()

        Return l
    End Function


    ''' <summary>
    ''' Returns False only when a missing record is reported, which tells the menu loop to close.
    ''' Every other path returns True.
    ''' </summary>
    Private Function showNews(pNewID As Integer) As Boolean
        Try
            Dim sLine As String = ""
            For Each s As String In lNews
                ' The trailing ";" keeps id 1 from matching a record that starts with "12;".
                If s.StartsWith(pNewID & ";") Then
                    Dim line() As String = s.Split(";")
                    ' Only cached records with all six fields are used; shorter ones are fetched
                    ' again.
                    If line.Count = 6 Then
                        sLine = s
                        Exit For
                    End If
                End If
            Next
            Dim line2() As String
            If sLine <> "" Then
                line2 = sLine.Split(";")
            Else
                wClientDownloadString(getNewsServiceUrl() + "3" + "&last=" & pNewID, Nothing)
                waitWebClient()
                If ClientResult.StartsWith("Error") Then
                    THelper.showMessage(ClientResult, "LorveTia News - Error :(", False, "Ok", True)
                    Return True
                End If
                ' "nf" or an empty reply means the service has no such record. The user may then
                ' drop the newest cached copy, searching from the end.
                If ClientResult = "nf" OrElse ClientResult = "" Then
                    Dim res As Boolean = THelper.showMessage("Can't find this news :(" & vbCrLf & vbCrLf & "Remove from list?", "LorveTia News - Ops", True, "Ok", True)
                    If res Then
                        For x As Integer = lNews.Count - 1 To 0 Step -1
                            If lNews(x).StartsWith(pNewID & ";") Then
                                lNews.RemoveAt(x)
                                Exit For
                            End If
                        Next
                        saveOldNews(lNews, True)
                    End If
                    Return False
                End If
                line2 = ClientResult.Split(";")
                If line2.Count = 6 Then
                    ' The fresh reply replaces the cached record with this id. If none is cached,
                    ' nothing is added.
                    For x As Integer = 0 To lNews.Count - 1
                        If lNews(x).StartsWith(pNewID & ";") Then
                            lNews(x) = ClientResult.Trim
                            Exit For
                        End If
                    Next
                    saveOldNews(lNews, True)
                End If
            End If

            ' The fields are id, title, message, link, button text and image address.
            If line2.Count = 6 Then
                Dim id As String = line2(0)
                Dim title As String = line2(1)
                Dim msg As String = line2(2)
                Dim lnk As String = line2(3)
                Dim btn As String = line2(4)
                Dim imgurl As String = line2(5)
                If btn = "null" Then btn = ""
                Dim btn2 As String = "Ok"
                ' The custom button text is used only with a link; otherwise the single button
                ' reads "Ok".
                If lnk <> "" Then btn2 = btn
                If THelper.showMessage(msg, title, lnk <> "", btn2, True) Then
                    If lnk <> "" Then
                        Dim lnkUri As Uri = Nothing
                        ' Only absolute http or https links are opened; anything else is ignored
                        ' silently.
                        If Uri.TryCreate(lnk, UriKind.Absolute, lnkUri) AndAlso (lnkUri.Scheme = Uri.UriSchemeHttp OrElse lnkUri.Scheme = Uri.UriSchemeHttps) Then
                            startProcess(lnkUri.AbsoluteUri)
                        End If
                    End If
                End If
            Else
                THelper.showMessage("Error getting news result: " & line2.Count & vbCrLf & vbCrLf & ClientResult, "LorveTia News - Error :(", False, "Ok", True)
            End If
        Catch ex As Exception
            ' Shows the last service reply rather than the exception text.
            THelper.showMessage(ClientResult, "LorveTia News - Error :(", False, "Ok", True)
            Return True
        End Try
        Return True
    End Function

    Private Function getPatreonConfigFile() As String
        Try
            Return ".\Scripts\NIB_Patreon.ini"
        Catch ex As Exception
            Return ""
        End Try
    End Function

    Private Function getProcessConfig() As String
        Try
            Return "webbrowser_exe_location"
        Catch ex As Exception
            Return ""
        End Try
    End Function

    Private Function getProcessSectionConfig() As String
        Try
            Return "general"
        Catch ex As Exception
            Return ""
        End Try
    End Function

    Private Function getStartWebBrowserMessage() As String
        Try
            Return "Starting Web Browser set in NIB_Patreon.ini file..."
        Catch ex As Exception
            Return ""
        End Try
    End Function

    Private Function getStartDefaultWebBrowserMessage() As String
        Try
            Return "Starting default Web Browser..."
        Catch ex As Exception
            Return ""
        End Try
    End Function

    Private Function getWebBrowserNotFoundMessage(p As String) As String
        Try
            Return "Web Browser application set in " & getProcessConfig() & " not found: |" + p
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Uses the browser path from the second INI file when one is set, passing the URL as its
    ''' argument, and otherwise opens the URL with the system default. A set but missing path, like
    ''' any launch failure, is wrapped with an administrator hint and shown, and the function
    ''' returns False.
    ''' </summary>
    Public Function startProcess(sProc As String) As Boolean
        Try
            Try
                Dim ini As New CustomIniFile(getPatreonConfigFile)
                Dim sProcessExec As String = ini.settingsGetString(getProcessConfig, getProcessSectionConfig, "", True)
                If sProcessExec.Trim <> "" Then
                    If File.Exists(sProcessExec) Then
                        UI.ShowSubtitle(getStartWebBrowserMessage, 10000)
                        System.Diagnostics.Process.Start(sProcessExec, sProc)
                    Else
                        Throw New Exception(getWebBrowserNotFoundMessage(sProcessExec))
                    End If
                Else
                    UI.ShowSubtitle(getStartDefaultWebBrowserMessage, 10000)
                    System.Diagnostics.Process.Start(sProc)
                End If
            Catch ex As Exception
                UI.ShowSubtitle("")
                Throw New Exception("Error starting the Web Browser, are you running game as administrator?" + vbCrLf + vbCrLf + ex.Message)
            End Try
            Return True
        Catch ex As Exception
            THelper.showMessage(ex.Message, "LorveTia News - Error", False, "Ok", True)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' With bLogin False, it only sets ClientResult to "loading" and shows nothing.
    ''' </summary>
    Public Sub showNewsMenu(Optional bLogin As Boolean = True)
        Try
            Dim newsMenu As New TMenu("LorveTia News")
            Dim newNews As New List(Of String)
            If bLogin Then
                loadLastShowIDConfig()
                newNews = getNewsList()
                ' Nothing when the service failed: the cached news are listed, and nothing is saved.
                For Each s As String In If(newNews, New List(Of String))
                    If Not lNews.Contains(s) Then lNews.Add(s)
                Next
                ' Passing Nothing makes saveOldNews return without writing, which matches the
                ' existing comment above.
                saveOldNews(newNews)

                ' Walks backwards so the most recently appended items appear at the top.
                ' lastNewShowID is the id of the newest item, the first one visited.
                For x As Integer = lNews.Count - 1 To 0 Step -1
                    Dim sln As String = lNews(x)
                    Dim line() As String = sln.Split(";")
                    ' Only the id and the second field are needed for a menu line, so records with
                    ' at least two fields are listed.
                    If line.Count >= 2 Then
                        Dim id As String = line(0)
                        Dim msg As String = line(1)
                        Dim more As String = ""
                        ' The "..." is decided on the full text before cutting at "|". A
                        ' 60-character title with "|" at index 10 shows those 10 characters plus
                        ' "...".
                        If msg.Length > 50 Then more = "..."
                        If msg.Contains("|") Then
                            msg = msg.Substring(0, msg.IndexOf("|"))
                        End If
                        ' The item name is the record id, which showNews receives on accept.
                        ' "bEnabled" and "close" are reserved names.
                        newsMenu.addItem(id, msg.Substring(0, System.Math.Min(50, msg.Length)) & more, "", -1)
                        ' id is a String assigned to an Integer field. A non-numeric newest id
                        ' throws, and the outer Catch shows the error.
                        If x = lNews.Count - 1 Then lastNewShowID = id
                    End If
                Next
                newsMenu.addItem("bEnabled", "Get news on LorveTia menu startup: ", bEnabled, -1).textColor = Color.FromArgb(255, 154, 232, 255)
                ' Saved before the menu opens, so later count requests ask only for records newer
                ' than the ones listed.
                saveLastShowIDConfig()
                ' The toggle item alone means there are no news.
                If newsMenu.menuOnScreen.itens.Count = 1 Then
                    THelper.showMessage("No news to show now :)", "LorveTia News", False, "Ok", True)
                    Exit Sub
                End If
                newsMenu.addItem("close", "Close", "", -1).textColor = Color.FromArgb(255, 154, 232, 255)

                newsMenu.showMenu()
                ' Polls input every 5 ms. Accept acts on the selected item, cancel closes the
                ' menu, and up and down move the selection.
                While True


                    Script.Wait(5)
                    newsMenu.menuTick()

                    If THelper.isButtonJustPressed(THelper.controls.INPUT_FRONTEND_ACCEPT, False) Then
                        If newsMenu.selectedItem.name = "close" Then
                            Exit While
                        End If
                        If newsMenu.selectedItem.name = "bEnabled" Then
                            bEnabled = Not bEnabled
                            newsMenu.selectedItem.value = bEnabled
                            saveEnabledState()
                        Else
                            ' The string name is converted to the Integer parameter. showNews
                            ' returns False after a not-found notice, and the menu then closes.
                            If Not showNews(newsMenu.selectedItem.name) Then
                                Exit While
                            End If
                        End If
                    ElseIf THelper.isButtonJustPressed(THelper.controls.INPUT_FRONTEND_CANCEL, False) Then
                        Exit While
                    ElseIf THelper.isButtonJustPressed(THelper.controls.INPUT_FRONTEND_DOWN, False) Then
                        newsMenu.keyDown(Keys.Down)
                    ElseIf THelper.isButtonJustPressed(THelper.controls.INPUT_FRONTEND_UP, False) Then
                        newsMenu.keyDown(Keys.Up)
                    End If
                End While
                newsMenu.closeMenu()
            Else
                ClientResult = "loading"

            End If
        Catch ex As Exception
            THelper.showMessage("Error: " & ex.Message, "LorveTia News", False, "Ok", True)
        End Try
    End Sub

    Public Sub saveEnabledState()
        Dim tempINI As New CustomIniFile(getIniFile)
        tempINI.WriteINIBool("bEnabled", "general", bEnabled)
    End Sub

    Dim bWebClientWorking As Boolean = False
    Dim ClientResult As String = ""
    Dim wcWaitedFor As WebClient = Nothing
    ''' <summary>
    ''' Each call makes a new WebClient and records it as the one being waited for. New Uri throws
    ''' to the caller when the URL built is not absolute.
    ''' </summary>
    Private Sub wClientDownloadString(p As String, h As WebHeaderCollection)
        ' Stays "timeout" unless a successful completion arrives, so errors and cancellations read
        ' as timeouts.
        ClientResult = "timeout"
        Dim wc As New WebClient()
        wcWaitedFor = wc
        AddHandler wc.DownloadStringCompleted, AddressOf wc_DownloadStringCompleted
        wc.Headers = h
        wc.DownloadStringAsync(New Uri(p))
        UI.ShowSubtitle("LorveTia News working...", 10000)
    End Sub

    Private Sub wc_DownloadStringCompleted(sender As Object, e As DownloadStringCompletedEventArgs)
        ' The sender check drops late completions from earlier, abandoned clients. Once
        ' waitWebClient clears wcWaitedFor, they cannot overwrite the next reply.
        If sender Is wcWaitedFor AndAlso Not (e.Cancelled OrElse e.Error IsNot Nothing) Then
            bWebClientWorking = True
            ClientResult = e.Result
        End If
    End Sub

    ''' <summary>
    ''' Polls every 5 ms for up to 5 seconds. A failed download never sets the flag, so the caller
    ''' waits the full 5 seconds.
    ''' </summary>
    Private Function waitWebClient() As String
        Dim StartDate As Date = Now
        While Not bWebClientWorking AndAlso Now.Subtract(StartDate).TotalMilliseconds < 5000
            Script.Wait(5)
        End While
        ' Resetting the flag here readies it for the next request.
        bWebClientWorking = False
        wcWaitedFor = Nothing
        ' The 10 ms duration replaces the 10-second "working" subtitle so it disappears at once.
        UI.ShowSubtitle("LorveTia News working...", 10)
        Return ClientResult
    End Function

    Public Sub New()
        Dim tempINI As New CustomIniFile(getIniFile())
        bEnabled = tempINI.settingsGetBoolean("bEnabled", "general", bEnabled, True)
        loadOldNews()
        ' Backdating by just over an hour makes the first getNewsCount call query the service.
        lastCheckDate = Now.Subtract(New TimeSpan(1, 1, 1)) ' 1h antes :)
    End Sub


End Class
