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
    ''' <summary>Keys pressed while a script waits: each held for one frame, after a frame with none.</summary>
    Public ReadOnly KeysWhileWaiting As New Queue(Of Keys)
    ''' <summary>Text typed into the game's text boxes, in order.</summary>
    Public ReadOnly Typed As New Queue(Of String)
    ''' <summary>Every text drawn since the game started.</summary>
    Public ReadOnly Seen As New List(Of String)
    Private frame As Integer = 0
    Private ReadOnly oldDir As String = Environment.CurrentDirectory

    Sub New()
        Folder = Path.Combine(Path.GetTempPath(), "standin-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Path.Combine(Folder, "scripts"))
        Environment.CurrentDirectory = Folder
        Runtime.HeldKeys.Clear()
        Runtime.DrawnTexts.Clear()
        Runtime.Notifications.Clear()
        Runtime.Events.Clear()
        Runtime.Subtitle = ""
        For Each e As Entity In World.GetAllEntities()
            If e.Handle <> Game.Player.Character.Handle Then e.Delete()
        Next
        Runtime.Frame = AddressOf WaitFrame
        Runtime.UserInput = Function(prompt, def) If(Typed.Count > 0, Typed.Dequeue(), def)
    End Sub

    Private Sub WaitFrame()
        frame += 1
        Seen.AddRange(Runtime.DrawnTexts.Select(Function(t) t.Text))
        Runtime.HeldKeys.Clear()
        If frame Mod 2 = 0 AndAlso KeysWhileWaiting.Count > 0 Then Runtime.HeldKeys.Add(KeysWhileWaiting.Dequeue())
        Runtime.BeginFrame()
    End Sub

    ''' <summary>One frame in which the script ticks.</summary>
    Public Sub Tick(s As Script)
        Seen.AddRange(Runtime.DrawnTexts.Select(Function(t) t.Text))
        Runtime.BeginFrame()
        s.DoTick()
        Seen.AddRange(Runtime.DrawnTexts.Select(Function(t) t.Text))
    End Sub
    ''' <summary>Presses the key (with Ctrl held when asked) for one tick, then lets it go for another.</summary>
    Public Sub Press(s As Script, k As Keys, Optional ctrl As Boolean = False)
        If ctrl Then Runtime.HeldKeys.Add(Keys.ControlKey)
        Runtime.HeldKeys.Add(k)
        Runtime.BeginFrame()
        s.DoKey(True, New KeyEventArgs(k Or If(ctrl, Keys.Control, Keys.None)))
        s.DoTick()
        Runtime.HeldKeys.Clear()
        s.DoKey(False, New KeyEventArgs(k))
        Tick(s)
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
