Imports System.IO
Imports System.Windows.Forms
Imports Xunit

''' <summary>
''' Drives the LorveTia script through StandInGame. Each test gets a fresh game folder and then
''' either starts the local news and activation services or points the ini files at a port this test
''' never opened. It writes FenvoVia.ini, starts LorveTia, presses keys or chooses menu items, and
''' checks drawn texts and ini values. When a key must reach the script while it blocks, the test
''' queues it before the action that blocks. It goes either in KeysWhileWaiting or in KeysWhenShown,
''' paired with the text that must be drawn first. The sleeps leave time for the script's background
''' work and for the menus' 200 ms key guard.
''' </summary>
Public Class LorveTiaTests
    ''' <summary>
    ''' Semicolon-separated news lines for the service. The tests rely on these fields: the first is
    ''' the id, the second the listed title, the third the text shown when opened, the fourth the
    ''' link written to opened.log, and the fifth the caption shown as "Enter: ...". The second line
    ''' has an empty link.
    ''' </summary>
    Private Shared ReadOnly News As String() = {
        "1;Oblivion drones is out;Drones scan and shoot.;http://127.0.0.1/page/oblivion;Open page;null",
        "2;Menu tips;Ctrl+N opens the menu.;;null;null"}

    ''' <summary>
    ''' Replaces the whole FenvoVia.ini with one line per element, so keys written to it earlier are
    ''' lost.
    ''' </summary>
    Private Shared Sub WriteIni(g As StandInGame, ParamArray lines As String())
        File.WriteAllLines(g.ScriptFile("FenvoVia.ini"), lines)
    End Sub

    <Fact>
    Public Sub StartsWithTheHotkeysOfItsIniAndTheNewsCount()
        Using g As New StandInGame()
            g.StartServices(News)
            ' EvsaLinIniCheck=0 skips the news question that the next test expects on a first
            ' open. M becomes the only key for the menu.
            WriteIni(g, "[hotkeys]", "hkShowMenu=M", "hkShowMenuKeyTwo=None", "[general]", "EvsaLinIniCheck=0")
            Dim l As LorveTia = g.StartLorveTia()
            ' The first M opens the menu. The news count 2 matches the two lines in News. The
            ' second M closes it, leaving nothing drawn.
            g.Press(l, Keys.M)
            Assert.Contains("LorveTia Menu v2.0.8 by PelriRia", g.Highlighted())
            Assert.Contains("NIB mods News (2)", g.Highlighted())
            g.Press(l, Keys.M)
            Assert.Empty(g.Screen())
        End Using
    End Sub

    <Fact>
    Public Sub TheFirstOpenAsksOnceAboutNews()
        Using g As New StandInGame()
            g.StartServices(News)
            Dim l As LorveTia = g.StartLorveTia()
            ' Back is queued before Ctrl+N so that it answers the news question while LorveTia
            ' waits. Declining is expected to write bEnabled=0 to EvsaLin.ini and to record the
            ' question as asked (False) in FenvoVia.ini.
            g.KeysWhileWaiting.Enqueue(Keys.Back)
            g.Press(l, Keys.N, ctrl:=True)
            Assert.Contains("Would you like to check for News when the LorveTia menu starts?", g.Seen)
            Assert.Contains("NIB mods News", g.Highlighted())
            Assert.Equal("0", g.IniValue("EvsaLin.ini", "bEnabled", "general"))
            Assert.Equal("False", g.IniValue("FenvoVia.ini", "EvsaLinIniCheck", "general"))
        End Using
    End Sub

    <Fact>
    Public Sub AQualanixItemAsksForItsModMenuByFileName()
        Using g As New StandInGame()
            ' No services are started here, so any news request fails. The test only needs the
            ' launcher item.
            g.PointServicesAt("http://127.0.0.1:9/")
            ' The .qualanix file's text is the caption listed in the menu. Choosing it is expected
            ' to write the file's base name, Oblivion, to [display] menu in FenvoVia.ini and to
            ' close the menu.
            File.WriteAllText(g.ScriptFile("Oblivion.qualanix"), "Oblivion drones" & vbCrLf)
            WriteIni(g, "[general]", "EvsaLinIniCheck=0")
            Dim l As LorveTia = g.StartLorveTia()
            g.Press(l, Keys.N, ctrl:=True)
            ' Gives LorveTia time to list the installed mods before Choose looks for the item.
            Threading.Thread.Sleep(500)
            g.Choose(l, "Oblivion drones")
            Assert.Equal("Oblivion", g.IniValue("FenvoVia.ini", "menu", "display"))
            Assert.Empty(g.Screen())
        End Using
    End Sub

    <Fact>
    Public Sub TheMenuReopensOnTheItemLastSelected()
        Using g As New StandInGame()
            ' Two Downs from item 0 should save index 2, and two Ups should bring it back to 0.
            ' Each check comes after a pause and a separate Tick, not straight after the presses.
            Dim l As LorveTia = g.OpenLorveTiaMenu(News)
            g.Press(l, Keys.Down)
            g.Press(l, Keys.Down)
            Threading.Thread.Sleep(150)
            g.Tick(l)
            Assert.Equal("2", g.IniValue("FenvoVia.ini", "latestMenuItemIndex", "general"))
            g.Press(l, Keys.Up)
            g.Press(l, Keys.Up)
            Threading.Thread.Sleep(150)
            g.Tick(l)
            Assert.Equal("0", g.IniValue("FenvoVia.ini", "latestMenuItemIndex", "general"))

            ' Writing index 2 and starting a new LorveTia checks that reopening uses the saved
            ' value. Here item 2 is Dev. tools.
            WriteIni(g, "[general]", "EvsaLinIniCheck=0", "latestMenuIndex=0", "latestMenuItemIndex=2")
            Dim again As LorveTia = g.StartLorveTia()
            g.Press(again, Keys.N, ctrl:=True)
            Assert.Contains("Dev. tools", g.Highlighted())
        End Using
    End Sub

    <Fact>
    Public Sub TheNewsListOpensAnItemAndItsLink()
        Using g As New StandInGame()
            Dim l As LorveTia = g.OpenLorveTiaMenu(News)
            ' Each entry fires only once its text is drawn, and only in queue order. The keys go
            ' Down past the startup option to the first news item, then Enter to open it. Enter on
            ' "Enter: Open page" opens its link. The next keys go Down and Enter to flip the
            ' option from True to False, then Back to leave.
            g.KeysWhenShown.Enqueue(New KeyValuePair(Of String, Keys)("Get news on LorveTia menu startup", Keys.Down))
            g.KeysWhenShown.Enqueue(New KeyValuePair(Of String, Keys)("Oblivion drones is out", Keys.Return))
            g.KeysWhenShown.Enqueue(New KeyValuePair(Of String, Keys)("Enter: Open page", Keys.Return))
            g.KeysWhenShown.Enqueue(New KeyValuePair(Of String, Keys)("Get news on LorveTia menu startup", Keys.Down))
            g.KeysWhenShown.Enqueue(New KeyValuePair(Of String, Keys)("Get news on LorveTia menu startup: True", Keys.Return))
            g.KeysWhenShown.Enqueue(New KeyValuePair(Of String, Keys)("Get news on LorveTia menu startup: False", Keys.Back))
            g.Choose(l, "NIB mods News")
            Assert.Contains("Menu tips", g.Seen)
            Assert.Contains("Drones scan and shoot.", g.Seen)
            ' The link is opened on another process or thread, so this polls up to 50 times at 100
            ' ms, about 5 s.
            For i As Integer = 1 To 50
                If File.Exists(Path.Combine(g.Folder, "opened.log")) Then Exit For
                Threading.Thread.Sleep(100)
            Next
            Assert.Equal("http://127.0.0.1/page/oblivion", File.ReadAllText(Path.Combine(g.Folder, "opened.log")).Trim())
            ' The cache file should hold one line per news item served (2). Both last-id keys
            ' should hold the highest id, 2. The option flipped above leaves bEnabled at 0.
            Assert.Equal(2, File.ReadAllLines(g.ScriptFile("LorveTia_news.txt")).Length)
            Assert.Equal("2", g.IniValue("EvsaLin.ini", "lastNewID", "general"))
            Assert.Equal("2", g.IniValue("EvsaLin.ini", "lastNewShowID", "general"))
            Assert.Equal("0", g.IniValue("EvsaLin.ini", "bEnabled", "general"))
        End Using
    End Sub

    <Fact>
    Public Sub NewsThatTheServiceNoLongerHasCanBeRemoved()
        Using g As New StandInGame()
            ' A cached id 9 that the service no longer serves. The list is expected to show it
            ' with a missing-news message and a removal prompt. Enter on that prompt deletes the
            ' line from the cache file.
            File.WriteAllLines(g.ScriptFile("LorveTia_news.txt"), {"9;Old news"})
            Dim l As LorveTia = g.OpenLorveTiaMenu(News)
            g.KeysWhenShown.Enqueue(New KeyValuePair(Of String, Keys)("Get news on LorveTia menu startup", Keys.Down))
            g.KeysWhenShown.Enqueue(New KeyValuePair(Of String, Keys)("Get news on LorveTia menu startup", Keys.Down))
            g.KeysWhenShown.Enqueue(New KeyValuePair(Of String, Keys)("Old news", Keys.Return))
            g.KeysWhenShown.Enqueue(New KeyValuePair(Of String, Keys)("Remove from list?", Keys.Return))
            g.Choose(l, "NIB mods News")
            Assert.Contains("Can't find this news :(", g.Seen)
            Assert.DoesNotContain("9;Old news", File.ReadAllLines(g.ScriptFile("LorveTia_news.txt")))
        End Using
    End Sub

    <Fact>
    Public Sub WithTheNewsServiceDownTheCaptionStaysAndWithAnErrorTheCachedNewsAreListed()
        Using g As New StandInGame()
            File.WriteAllLines(g.ScriptFile("LorveTia_news.txt"), {"9;Old news"})
            ' With no service reachable, the news item is expected to keep its plain caption,
            ' without a count.
            g.PointServicesAt("http://127.0.0.1:9/")
            WriteIni(g, "[general]", "EvsaLinIniCheck=0")
            Dim l As LorveTia = g.StartLorveTia()
            g.Press(l, Keys.N, ctrl:=True)
            Assert.Contains("NIB mods News", g.Highlighted())

            ' A service that answers with an error.
            g.StartServices(News)
            ' Rewrites the url's checkNews path to unknown so that the running service answers
            ' with an error. The relative .\scripts path works because StandInGame made the game
            ' folder the current directory.
            Call New CustomIniFile(".\scripts\EvsaLin.ini").WriteINI("newsServiceUrl", "general", g.IniValue("EvsaLin.ini", "newsServiceUrl", "general").Replace("checkNews", "unknown"))
            ' Lets the script fetch again before the news list is opened.
            Threading.Thread.Sleep(500)
            g.KeysWhenShown.Enqueue(New KeyValuePair(Of String, Keys)("Old news", Keys.Back))
            g.Choose(l, "NIB mods News")
            Assert.Contains("Old news", g.Seen)
        End Using
    End Sub

    <Fact>
    Public Sub TheActivationServiceRefusesAndOffersNoFreeDay()
        Using g As New StandInGame()
            g.StartServices(News)
            WriteIni(g, "[general]", "EvsaLinIniCheck=0")
            Dim l As LorveTia = g.StartLorveTia()
            ' No activation notice is expected at start: the service grants nothing.
            Assert.Empty(GtaStandIn.Runtime.Notifications.Where(Function(n) n.Contains("activated")))
            g.Press(l, Keys.N, ctrl:=True)
            Threading.Thread.Sleep(500)
            g.Choose(l, "LorveTia activation")
            Threading.Thread.Sleep(500)
            ' The two Enters answer the login prompts. The browser should then receive the login
            ' url carrying the menu id and a code.
            g.KeysWhenShown.Enqueue(New KeyValuePair(Of String, Keys)("Case you aren't logged", Keys.Return))
            g.KeysWhenShown.Enqueue(New KeyValuePair(Of String, Keys)("Waiting for login", Keys.Return))
            g.Choose(l, "Patreon login")
            Assert.Contains("Waiting for login, press Insert to reload scripts (or load a saved game)", g.Seen)
            For i As Integer = 1 To 50
                If File.Exists(Path.Combine(g.Folder, "opened.log")) Then Exit For
                Threading.Thread.Sleep(100)
            Next
            Assert.Contains("/activation/login?id=LorveTiaMenu&code=", File.ReadAllText(Path.Combine(g.Folder, "opened.log")))
            Threading.Thread.Sleep(500)
            ' Enter answers the message that no free day is offered, while the script waits.
            g.KeysWhileWaiting.Enqueue(Keys.Return)
            g.Choose(l, "Free day access")
            Assert.Contains("No free day is offered now.", g.Seen)

            ' Back closes the menu and Ctrl+N reopens it, so Choose starts again from the top.
            g.Press(l, Keys.Back)
            g.Press(l, Keys.N, ctrl:=True)
            Threading.Thread.Sleep(500)
            g.Choose(l, "Dev. tools")
            g.KeysWhileWaiting.Enqueue(Keys.Return)
            g.Choose(l, "Get code aux")
            Assert.Contains("Not activated.", g.Seen)
        End Using
    End Sub
End Class
