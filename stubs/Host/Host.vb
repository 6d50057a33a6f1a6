' Stand-in for the game's scripting host. It loads the script assemblies named on its command line,
' creates every GTA.Script subclass in them, and runs the game loop in real time: Tick every
' Interval ms, KeyDown/KeyUp from the lines read on standard input, Game.GetUserInput answered by
' the next input line, Script.Wait running the loop while a script blocks. It prints each change of
' what the player would see (menu lines, subtitles, notifications) and of the world, and ends at
' the end of its input.
'
' Usage: mono Host.exe GAME_FOLDER SCRIPT.dll [SCRIPT.dll ...] < keys.txt
' Input lines: a key press such as "N", "Ctrl+N", "Return", "Down" (System.Windows.Forms.Keys names,
' with Ctrl+, Shift+ and Alt+ held during the press); "hold E" and "release E"; "wait 1000" (ms);
' "# comment". The line after a press that opens a text box is the text typed into it.
Imports System.IO
Imports System.Reflection
Imports System.Windows.Forms
Imports GtaStandIn

Public Module Host
    Private Class Running
        Public Script As GTA.Script
        Public Name As String
        Public Busy As Boolean
        Public NextTick As DateTime
        Public ReadOnly Events As New Queue(Of KeyValuePair(Of Boolean, KeyEventArgs))
    End Class

    Private ReadOnly scripts As New List(Of Running)
    Private ReadOnly lines As New Queue(Of String)
    Private inputEnded As Boolean = False
    Private waitUntil As DateTime = DateTime.MinValue
    Private releaseAt As DateTime = DateTime.MaxValue
    Private ReadOnly pressed As New List(Of Keys)
    Private ReadOnly started As DateTime = DateTime.Now
    Private lastScreen As String = ""
    Private candidate As String = ""
    Private endAt As DateTime = DateTime.MaxValue
    Private lastShown As DateTime = DateTime.MinValue
    Private Const FramePeriod As Integer = 10

    Public Function Main(args As String()) As Integer
        If args.Length < 2 Then
            Console.Error.WriteLine("usage: Host.exe GAME_FOLDER SCRIPT.dll [SCRIPT.dll ...] < keys.txt")
            Return 2
        End If
        ' Each script is installed as a player does: its build folder is copied into GAME/scripts.
        Dim scriptsDir As String = Path.Combine(Path.GetFullPath(args(0)), "scripts")
        Dim dlls As New List(Of String)
        For Each a As String In args.Skip(1)
            Dim from As String = Path.GetDirectoryName(Path.GetFullPath(a))
            For Each f As String In Directory.GetFiles(from, "*", SearchOption.AllDirectories)
                Dim target As String = Path.Combine(scriptsDir, f.Substring(from.Length + 1))
                Directory.CreateDirectory(Path.GetDirectoryName(target))
                File.Copy(f, target, True)
            Next
            dlls.Add(Path.Combine(scriptsDir, Path.GetFileName(a)))
        Next
        Environment.CurrentDirectory = Path.GetFullPath(args(0))
        ' The game's file system is blind to case: Scripts is scripts.
        If Not Directory.Exists("Scripts") Then Process.Start("ln", "-s scripts Scripts").WaitForExit()
        AddHandler AppDomain.CurrentDomain.AssemblyResolve,
            Function(sender, e)
                Dim f As String = Path.Combine(scriptsDir, New AssemblyName(e.Name).Name & ".dll")
                If File.Exists(f) Then Return Assembly.LoadFrom(f)
                Return Nothing
            End Function
        Console.Out.Flush()
        Dim reader As New Threading.Thread(Sub()
                                               Dim l As String = Console.ReadLine()
                                               While l IsNot Nothing
                                                   SyncLock lines
                                                       lines.Enqueue(l)
                                                   End SyncLock
                                                   l = Console.ReadLine()
                                               End While
                                               inputEnded = True
                                           End Sub) With {.IsBackground = True}
        reader.Start()
        Runtime.Frame = AddressOf Frame
        Runtime.UserInput = AddressOf UserInput
        For Each dll As String In dlls
            For Each t As Type In Assembly.LoadFrom(dll).GetTypes()
                If t.IsSubclassOf(GetType(GTA.Script)) AndAlso Not t.IsAbstract Then
                    Try
                        scripts.Add(New Running With {.Script = CType(Activator.CreateInstance(t), GTA.Script), .Name = t.Name})
                        Say("[host] started " & t.Name)
                        WriteLog("INFO", "Started script " & t.Name & ".")
                    Catch ex As Exception
                        Say("[host] " & t.Name & " failed to start: " & ex.GetBaseException().Message)
                        WriteLog("ERROR", "Failed to instantiate script " & t.Name & ":" & Environment.NewLine & ex.GetBaseException().ToString())
                    End Try
                End If
            Next
        Next
        ' The game is loading: the player's first key comes a second after the scripts start.
        waitUntil = DateTime.Now.AddSeconds(1)
        While True
            Frame()
            Threading.Thread.Sleep(FramePeriod)
        End While
        Return 0
    End Function

    ''' <summary>A second after the last input line has been played, the game ends.</summary>
    Private Sub CheckEnd()
        If endAt = DateTime.MaxValue AndAlso inputEnded AndAlso lines.Count = 0 AndAlso DateTime.Now >= waitUntil AndAlso pressed.Count = 0 Then
            endAt = DateTime.Now.AddSeconds(1)
        End If
        If DateTime.Now >= endAt Then
            ShowChanges()
            Say("[host] end of input")
            Environment.Exit(0)
        End If
    End Sub

    ''' <summary>The host's log, ScriptHookVDotNet.log in the game folder, as the real host keeps it.</summary>
    Private Sub WriteLog(level As String, text As String)
        File.AppendAllText("ScriptHookVDotNet.log", "[" & DateTime.Now.ToString("HH:mm:ss") & "] [" & level & "] " & text & Environment.NewLine)
    End Sub

    Private Sub Say(s As String)
        Console.WriteLine(s)
        Console.Out.Flush()
    End Sub

    ''' <summary>
    ''' One frame: show what the last frame drew, take input, deliver keys and tick the scripts that
    ''' are due. As in the game, a key's controls are first pressed in the frame of its KeyDown.
    ''' </summary>
    Private Sub Frame()
        CheckEnd()
        ShowChanges()
        TakeInput()
        Runtime.BeginFrame()
        For Each r As Running In scripts.ToArray()
            If r.Busy Then Continue For
            r.Busy = True
            Try
                While r.Events.Count > 0
                    Dim ev As KeyValuePair(Of Boolean, KeyEventArgs) = r.Events.Dequeue()
                    r.Script.DoKey(ev.Key, ev.Value)
                End While
                If DateTime.Now >= r.NextTick Then
                    r.NextTick = DateTime.Now.AddMilliseconds(r.Script.Interval)
                    r.Script.DoTick()
                End If
            Catch ex As Exception
                ' As the real host does, a script that throws is stopped.
                Say("[host] " & r.Name & " stopped: " & ex.GetBaseException().ToString())
                WriteLog("ERROR", "Caught unhandled exception in script " & r.Name & ":" & Environment.NewLine & ex.GetBaseException().ToString())
                scripts.Remove(r)
            End Try
            r.Busy = False
        Next
    End Sub

    Private Sub SendKey(down As Boolean, k As Keys, modifiers As Keys)
        For Each r As Running In scripts
            r.Events.Enqueue(New KeyValuePair(Of Boolean, KeyEventArgs)(down, New KeyEventArgs(k Or modifiers)))
        Next
    End Sub

    Private Function NextLine() As String
        SyncLock lines
            If lines.Count = 0 Then Return Nothing
            Return lines.Dequeue()
        End SyncLock
    End Function

    Private Sub TakeInput()
        If DateTime.Now >= releaseAt Then
            For i As Integer = pressed.Count - 1 To 0 Step -1
                Runtime.HeldKeys.Remove(pressed(i))
                SendKey(False, pressed(i), Keys.None)
            Next
            pressed.Clear()
            releaseAt = DateTime.MaxValue
        End If
        If DateTime.Now < waitUntil OrElse pressed.Count > 0 Then Return
        Dim line As String = NextLine()
        If line Is Nothing Then Return
        line = line.Trim()
        If line = "" OrElse line.StartsWith("#") Then Return
        Say("> " & line)
        Dim words As String() = line.Split(" "c)
        Try
            If words(0) = "wait" Then
                waitUntil = DateTime.Now.AddMilliseconds(CInt(words(1)))
            ElseIf words(0) = "hold" OrElse words(0) = "release" Then
                Dim k As Keys = ParseKey(words(1))
                If words(0) = "hold" Then Runtime.HeldKeys.Add(k) Else Runtime.HeldKeys.Remove(k)
                SendKey(words(0) = "hold", k, Keys.None)
            Else
                ' A press: modifiers first, then the key; all are released 100 ms later.
                Dim parts As String() = line.Split("+"c)
                Dim modifiers As Keys = Keys.None
                For Each part As String In parts
                    Dim k As Keys = ParseKey(part)
                    Dim modifier As Keys = If(k = Keys.ControlKey, Keys.Control, If(k = Keys.ShiftKey, Keys.Shift, If(k = Keys.Menu, Keys.Alt, Keys.None)))
                    Runtime.HeldKeys.Add(k)
                    pressed.Add(k)
                    SendKey(True, k, modifiers)
                    modifiers = modifiers Or modifier
                Next
                releaseAt = DateTime.Now.AddMilliseconds(100)
                waitUntil = DateTime.Now.AddMilliseconds(300)
            End If
        Catch ex As Exception
            Say("[host] can't read the input line: " & line)
        End Try
    End Sub

    Private Function ParseKey(s As String) As Keys
        Select Case s.ToLowerInvariant()
            Case "ctrl", "control" : Return Keys.ControlKey
            Case "shift" : Return Keys.ShiftKey
            Case "alt" : Return Keys.Menu
            Case "enter" : Return Keys.Return
            Case "backspace" : Return Keys.Back
            Case "del" : Return Keys.Delete
        End Select
        Return CType([Enum].Parse(GetType(Keys), s, True), Keys)
    End Function

    ''' <summary>The text box of Game.GetUserInput: the next input line is what the player types.</summary>
    Private Function UserInput(prompt As String, defaultText As String) As String
        ShowChanges()
        Say("[text box] " & If(prompt <> "", prompt & " ", "") & "(default: """ & defaultText & """)")
        Do
            SyncLock lines
                If lines.Count > 0 Then
                    Dim l As String = lines.Dequeue()
                    Say("> " & l)
                    Return l
                End If
            End SyncLock
            If inputEnded Then Return defaultText
            Threading.Thread.Sleep(5)
        Loop
    End Function

    Private Sub ShowChanges()
        SyncLock Runtime.Events
            For Each e As String In Runtime.Events
                Say("world: " & e)
            Next
            Runtime.Events.Clear()
        End SyncLock
        SyncLock Runtime.Notifications
            For Each n As String In Runtime.Notifications
                Say("notification: " & n)
            Next
            Runtime.Notifications.Clear()
        End SyncLock
        Dim screen As New Text.StringBuilder()
        ' Black text is drawn on a light bar: the title and the selected item.
        For Each t As DrawnText In Runtime.DrawnTexts.OrderBy(Function(d) Math.Round(d.Y, 3)).ThenBy(Function(d) d.X)
            If t.Text.Trim() = "" OrElse t.Text.StartsWith("<image ") Then Continue For
            screen.AppendLine("  " & If(CInt(t.Color.R) + t.Color.G + t.Color.B = 0, "[" & t.Text & "]", t.Text))
        Next
        Dim images As String() = Runtime.DrawnTexts.Where(Function(d) d.Text.StartsWith("<image ")).Select(Function(d) d.Text.Substring(7).TrimEnd(">"c)).Distinct().OrderBy(Function(n) n).ToArray()
        If images.Length > 0 Then screen.AppendLine("  images: " & String.Join(", ", images))
        Dim subtitle As String = Runtime.CurrentSubtitle()
        If subtitle <> "" Then screen.AppendLine("  subtitle: " & subtitle)
        Dim s As String = screen.ToString()
        ' A screen is shown once it has stayed the same for two frames, or, while it changes every
        ' frame (a moving HUD), at most every half second.
        If s <> lastScreen AndAlso (s = candidate OrElse DateTime.Now.Subtract(lastShown).TotalMilliseconds > 500) Then
            lastScreen = s
            lastShown = DateTime.Now
            Say(String.Format("--- screen at {0:0.00}s ---", DateTime.Now.Subtract(started).TotalSeconds))
            Console.Write(If(s = "", "  (nothing drawn)" & Environment.NewLine, s))
        End If
        candidate = s
    End Sub
End Module
