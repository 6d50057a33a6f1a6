Imports System.IO
Imports System.Windows.Forms
Imports GTA
Imports GtaStandIn

<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Runs scripts on the game stand-in for a test, in a new game folder: key presses, ticks, and the
''' frames the game runs while a script blocks in Script.Wait, with the keys the test queued for them.
''' </summary>
Public Class StandInGame
    Implements IDisposable
    Public ReadOnly Folder As String
    ''' <summary>Keys pressed while a script waits, each held for one frame.</summary>
    Public ReadOnly KeysWhileWaiting As New Queue(Of Keys)
    ''' <summary>Text typed into the game's text boxes, in order.</summary>
    Public ReadOnly Typed As New Queue(Of String)
    ''' <summary>Every text drawn since the game started.</summary>
    Public ReadOnly Seen As New List(Of String)
    Private ReadOnly oldDir As String = Environment.CurrentDirectory
    Private lastConfirm As Date = Date.MinValue

    Sub New()
        Folder = Path.Combine(Path.GetTempPath(), "standin-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Path.Combine(Folder, "scripts"))
        Environment.CurrentDirectory = Folder
        Process.Start("ln", "-s scripts Scripts").WaitForExit()
        Runtime.HeldKeys.Clear()
        Runtime.DrawnTexts.Clear()
        Runtime.Notifications.Clear()
        Runtime.Events.Clear()
        Runtime.Subtitle = ""
        ' A new world around the player, who stands at the origin unharmed. (The player's ped
        ' stays: LorveTia holds it in a shared field from its first start.)
        Dim player As Ped = Game.Player.Character
        For Each e As Entity In World.GetAllEntities()
            If e.Handle <> player.Handle Then e.Delete()
        Next
        player.Detach()
        player.Position = Math.Vector3.Zero
        player.Rotation = Math.Vector3.Zero
        player.Velocity = Math.Vector3.Zero
        player.Health = player.MaxHealth
        player.IsVisible = True
        player.IsInvincible = False
        player.FreezePosition = False
        player.LastDamager = Nothing
        player.Components.Clear()
        player.Props.Clear()
        Runtime.ScreenFadedOut = False
        Runtime.Frame = AddressOf WaitFrame
        Runtime.UserInput = Function(prompt, def)
                                lastConfirm = Now
                                Return If(Typed.Count > 0, Typed.Dequeue(), def)
                            End Function
    End Sub

    ''' <summary>Keys pressed while a script waits, each once the text given with it is on screen or in the subtitle.</summary>
    Public ReadOnly KeysWhenShown As New Queue(Of KeyValuePair(Of String, Keys))
    Private services As Net.HttpListener

    Private ReadOnly created As Date = Now

    Private Sub WaitFrame()
        ' A script still waiting for a key after a minute and a half would wait forever.
        If Now.Subtract(created).TotalSeconds > 90 Then Throw New TimeoutException("a script waits for a key the test does not press")
        Dim shown As List(Of String) = Screen()
        Seen.AddRange(shown)
        If Runtime.CurrentSubtitle() <> "" Then shown.Add(Runtime.CurrentSubtitle())
        ' A key goes down only after a frame that drew something with no key down.
        Dim ready As Boolean = Runtime.HeldKeys.Count = 0 AndAlso shown.Count > 0
        Runtime.HeldKeys.Clear()
        If ready AndAlso KeysWhileWaiting.Count > 0 Then
            Runtime.HeldKeys.Add(KeysWhileWaiting.Dequeue())
        ElseIf ready AndAlso KeysWhenShown.Count > 0 AndAlso shown.Exists(Function(s) s.Contains(KeysWhenShown.Peek().Key)) Then
            Runtime.HeldKeys.Add(KeysWhenShown.Dequeue().Value)
        End If
        Runtime.BeginFrame()
    End Sub

    ''' <summary>
    ''' Starts the news and activation stand-in on a free port of this machine, serving these news
    ''' lines, and points EvsaLin.ini, NIB_Patreon.ini and the browser stand-in at it.
    ''' </summary>
    Public Sub StartServices(ParamArray news As String())
        Dim probe As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        probe.Start()
        Dim port As Integer = CType(probe.LocalEndpoint, Net.IPEndPoint).Port
        probe.Stop()
        File.WriteAllLines(ScriptFile("news.txt"), news)
        services = Global.Services.Start(port, ScriptFile("news.txt"))
        PointServicesAt("http://127.0.0.1:" & port & "/")
    End Sub
    Public Sub PointServicesAt(url As String)
        Call New CustomIniFile(".\scripts\EvsaLin.ini").WriteINI("newsServiceUrl", "general", url & "rest/service/checkNews?code=")
        Dim patreon As New CustomIniFile(".\scripts\NIB_Patreon.ini")
        patreon.WriteINI("activation_service_url", "general", url & "activation/")
        patreon.WriteINI("webbrowser_exe_location", "general", New Uri(GetType(Browser).Assembly.CodeBase).LocalPath)
    End Sub
    ''' <summary>Creates LorveTia as the host does, and ticks it once it has readied itself.</summary>
    Public Function StartLorveTia() As LorveTia
        Dim l As New LorveTia()
        Threading.Thread.Sleep(550)
        Tick(l)
        ' Its menus take no key in their first 200 ms.
        Threading.Thread.Sleep(250)
        Return l
    End Function
    ''' <summary>
    ''' Installs Oblivion into the game's scripts folder, as a player does, creates it as the host
    ''' does (it is found by its base type, as its TMenu shares a name with LorveTia's), and ticks it
    ''' once it has readied itself.
    ''' </summary>
    Public Function StartOblivion() As Script
        Dim bin As String = Path.GetDirectoryName(New Uri(GetType(StandInGame).Assembly.CodeBase).LocalPath)
        File.Copy(Path.Combine(bin, "Oblivion.qualanix"), ScriptFile("Oblivion.qualanix"), True)
        For Each f As String In Directory.GetFiles(Path.Combine(bin, "Oblivion files"), "*", SearchOption.AllDirectories)
            Dim target As String = ScriptFile(f.Substring(bin.Length + 1))
            Directory.CreateDirectory(Path.GetDirectoryName(target))
            File.Copy(f, target, True)
        Next
        Dim t As Type = Reflection.Assembly.LoadFrom(Path.Combine(bin, "Oblivion.dll")).GetTypes().First(Function(x) x.IsSubclassOf(GetType(Script)))
        Dim o As Script = CType(Activator.CreateInstance(t), Script)
        Threading.Thread.Sleep(550)
        Tick(o)
        Threading.Thread.Sleep(250)
        Return o
    End Function
    ''' <summary>Ticks the scripts, in turn, for this long.</summary>
    Public Sub Run(ms As Integer, ParamArray scripts As Script())
        Dim until As Date = Now.AddMilliseconds(ms)
        While Now < until
            Seen.AddRange(Screen())
            Runtime.BeginFrame()
            For Each s As Script In scripts
                s.DoTick()
            Next
            Threading.Thread.Sleep(10)
        End While
    End Sub

    ''' <summary>Ticks the scripts until the condition holds, for 20 s at most.</summary>
    Public Sub RunUntil(condition As Func(Of Boolean), ParamArray scripts As Script())
        Dim until As Date = Now.AddSeconds(20)
        While Not condition() AndAlso Now < until
            Run(50, scripts)
        End While
    End Sub

    ''' <summary>
    ''' Starts LorveTia with the services stand-in serving these news, past its news question, and
    ''' opens its main menu.
    ''' </summary>
    Public Function OpenLorveTiaMenu(ParamArray news As String()) As LorveTia
        StartServices(news)
        File.AppendAllLines(ScriptFile("FenvoVia.ini"), {"[general]", "EvsaLinIniCheck=0"})
        Dim l As LorveTia = StartLorveTia()
        Press(l, Keys.N, ctrl:=True)
        Threading.Thread.Sleep(500)
        Return l
    End Function

    ''' <summary>Moves down the open menu to the item with this caption and selects it.</summary>
    Public Sub Choose(s As Script, caption As String)
        MoveTo(s, caption)
        Press(s, Keys.Return)
    End Sub
    ''' <summary>Moves down the open menu to the item with this caption.</summary>
    Public Sub MoveTo(s As Script, caption As String)
        For i As Integer = 1 To 40
            If Highlighted().Exists(Function(t) t.StartsWith(caption)) Then Return
            Press(s, Keys.Down)
        Next
        Throw New Exception("no item " & caption & " in " & String.Join(", ", Screen()))
    End Sub
    Public Function IniValue(file As String, key As String, section As String) As String
        Return New CustomIniFile(".\scripts\" & file).settingsGetString(key, section, Nothing, False)
    End Function

    ''' <summary>One frame in which the script ticks.</summary>
    Public Sub Tick(s As Script)
        Seen.AddRange(Runtime.DrawnTexts.Select(Function(t) t.Text))
        Runtime.BeginFrame()
        s.DoTick()
        Seen.AddRange(Runtime.DrawnTexts.Select(Function(t) t.Text))
    End Sub
    ''' <summary>Presses the key (with Ctrl held when asked) for one tick, then lets it go for another.</summary>
    Public Sub Press(s As Script, k As Keys, Optional ctrl As Boolean = False)
        ' After Enter or a text box, a player takes a moment: the menus ignore keys for 200 ms
        ' after a text box opens.
        Dim pause As Double = 250 - Now.Subtract(lastConfirm).TotalMilliseconds
        If pause > 0 Then Threading.Thread.Sleep(CInt(pause))
        If ctrl Then Runtime.HeldKeys.Add(Keys.ControlKey)
        Runtime.HeldKeys.Add(k)
        Runtime.BeginFrame()
        s.DoKey(True, New KeyEventArgs(k Or If(ctrl, Keys.Control, Keys.None)))
        s.DoTick()
        Runtime.HeldKeys.Clear()
        s.DoKey(False, New KeyEventArgs(k))
        Tick(s)
        If k = Keys.Return Then lastConfirm = Now
    End Sub
    ''' <summary>The texts drawn by the last frame.</summary>
    Public Function Screen() As List(Of String)
        Return Runtime.DrawnTexts.Select(Function(t) t.Text).ToList()
    End Function
    ''' <summary>The text drawn black on a light bar: a menu's title and its selected item.</summary>
    Public Function Highlighted() As List(Of String)
        Return Runtime.DrawnTexts.Where(Function(t) t.Color.ToArgb() = Drawing.Color.Black.ToArgb()).Select(Function(t) t.Text).ToList()
    End Function
    Public Function ScriptFile(name As String) As String
        Return Path.Combine(Folder, "scripts", name)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If services IsNot Nothing Then services.Stop()
        Runtime.Frame = Nothing
        Runtime.UserInput = Nothing
        Runtime.HeldKeys.Clear()
        Environment.CurrentDirectory = oldDir
        Try
            Directory.Delete(Folder, True)
        Catch
        End Try
    End Sub
End Class
