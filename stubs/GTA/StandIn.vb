' Stand-in for the game itself: the state that the real game keeps behind its scripting API (the
' screen of one frame, the keyboard and controls, the entity pool) and the hooks through which the
' stand-in host (stubs/Host) runs frames and answers text input. Not part of the real API.
Imports System.Drawing
Imports System.Windows.Forms

Namespace GtaStandIn
    Public NotInheritable Class Runtime
        ''' <summary>Runs one frame of the game while a script blocks in Script.Wait; set by the host.</summary>
        Public Shared Frame As Action = Nothing
        ''' <summary>Answers Game.GetUserInput (prompt, default text); set by the host.</summary>
        Public Shared UserInput As Func(Of String, String, String) = Nothing

        Public Shared ReadOnly HeldKeys As New HashSet(Of Keys)
        Public Shared ReadOnly DrawnTexts As New List(Of DrawnText)
        Public Shared ReadOnly Notifications As New List(Of String)
        Public Shared ReadOnly Events As New List(Of String)
        Public Shared ReadOnly ScreenEffects As New List(Of String)
        Public Shared Subtitle As String = ""
        Public Shared SubtitleUntil As DateTime = DateTime.MinValue
        Public Shared ScreenFadedOut As Boolean = False
        Public Shared DayTime As New TimeSpan(12, 0, 0)
        Private Shared lastFrame As DateTime = DateTime.Now

        Private Shared ReadOnly controlsNow As New HashSet(Of Integer)
        Private Shared ReadOnly controlsBefore As New HashSet(Of Integer)
        Private Shared ReadOnly disabled As New HashSet(Of Integer)

        ''' <summary>How the game maps the keyboard to control indices.</summary>
        Public Shared ReadOnly KeyControls As New Dictionary(Of Keys, Integer()) From {
            {Keys.Return, {18, 176, 191, 201, 215}}, {Keys.Back, {177, 194, 202}}, {Keys.Escape, {177, 200, 202}},
            {Keys.Up, {172, 188}}, {Keys.Down, {173, 187}}, {Keys.Left, {174, 189}}, {Keys.Right, {175, 190}},
            {Keys.W, {32, 71, 87, 232}}, {Keys.S, {33, 72, 88, 233}}, {Keys.A, {34, 63, 89, 234}}, {Keys.D, {35, 64, 90, 235}},
            {Keys.ShiftKey, {21, 61}}, {Keys.ControlKey, {36, 62}}, {Keys.Space, {22, 76}}, {Keys.E, {38, 46, 51, 86}},
            {Keys.V, {0, 80}}, {Keys.F, {23, 75}}, {Keys.R, {45, 80}}, {Keys.Q, {44}}, {Keys.Tab, {37}},
            {Keys.LButton, {24, 69, 92}}, {Keys.RButton, {25, 68, 91}}, {Keys.G, {47, 58}}, {Keys.H, {74}}, {Keys.C, {26}}, {Keys.D1, {157}}}

        ''' <summary>Starts a frame: what was drawn is cleared and the controls take the held keys.</summary>
        Public Shared Sub BeginFrame()
            GTA.World.Move(DateTime.Now.Subtract(lastFrame).TotalSeconds)
            lastFrame = DateTime.Now
            DrawnTexts.Clear()
            disabled.Clear()
            controlsBefore.Clear()
            controlsBefore.UnionWith(controlsNow)
            controlsNow.Clear()
            For Each k As Keys In HeldKeys
                If KeyControls.ContainsKey(k) Then controlsNow.UnionWith(KeyControls(k))
            Next
            ' The game's own use of the enter control: F gets the player into the nearest vehicle
            ' within 10 m, or out of the one they are in.
            If ControlJustPressed(23, True) Then GTA.World.EnterOrLeaveVehicle()
        End Sub
        Public Shared Function KeyHeld(k As Keys) As Boolean
            If k = Keys.ControlKey OrElse k = Keys.LControlKey Then Return HeldKeys.Contains(Keys.ControlKey) OrElse HeldKeys.Contains(Keys.LControlKey)
            If k = Keys.ShiftKey OrElse k = Keys.LShiftKey Then Return HeldKeys.Contains(Keys.ShiftKey) OrElse HeldKeys.Contains(Keys.LShiftKey)
            Return HeldKeys.Contains(k)
        End Function
        Public Shared Sub SetControlEnabled(control As Integer, enabled As Boolean)
            If enabled Then disabled.Remove(control) Else disabled.Add(control)
        End Sub
        Public Shared Function ControlPressed(control As Integer, includeDisabled As Boolean) As Boolean
            Return controlsNow.Contains(control) AndAlso (includeDisabled OrElse Not disabled.Contains(control))
        End Function
        Public Shared Function ControlJustPressed(control As Integer, includeDisabled As Boolean) As Boolean
            Return ControlPressed(control, includeDisabled) AndAlso Not controlsBefore.Contains(control)
        End Function

        Public Shared Sub ShowSubtitle(text As String, duration As Integer)
            Subtitle = text
            SubtitleUntil = DateTime.Now.AddMilliseconds(duration)
        End Sub
        Public Shared Function CurrentSubtitle() As String
            If DateTime.Now > SubtitleUntil Then Return ""
            Return Subtitle
        End Function
        Public Shared Sub Log(text As String)
            SyncLock Events
                Events.Add(text)
            End SyncLock
        End Sub
    End Class

    Public Class DrawnText
        Public Text As String
        Public X As Double
        Public Y As Double
        Public Color As Color
    End Class
End Namespace
