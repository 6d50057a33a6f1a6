' Stand-in for the game scripting API's GTA namespace (v2 layout): Script, Game, Player, UI, World
' and the cameras, over the in-memory world of GtaStandIn. Only the members the scripts call.
Imports System.Drawing
Imports System.Windows.Forms
Imports GTA.Math
Imports GtaStandIn

Namespace GTA
    Public MustInherit Class Script
        Public Property Interval As Integer = 0
        Public Event Tick As EventHandler
        Public Event KeyDown As KeyEventHandler
        Public Event KeyUp As KeyEventHandler

        ''' <summary>Blocks the calling script while the game goes on running frames, one every 10 ms.</summary>
        Public Shared Sub Wait(ms As Integer)
            Dim until As DateTime = DateTime.Now.AddMilliseconds(ms)
            Do
                If Runtime.Frame IsNot Nothing Then Runtime.Frame.Invoke()
                System.Threading.Thread.Sleep(10)
            Loop While DateTime.Now < until
        End Sub

        ' The host's entry points: what the real host does from its game loop.
        Public Sub DoTick()
            RaiseEvent Tick(Me, EventArgs.Empty)
        End Sub
        Public Sub DoKey(down As Boolean, e As KeyEventArgs)
            If down Then RaiseEvent KeyDown(Me, e) Else RaiseEvent KeyUp(Me, e)
        End Sub
    End Class

    Public Enum WindowTitle
        FMMC_KEY_TIP8 = 0
    End Enum

    Public NotInheritable Class Game
        Private Shared thePlayer As Player

        Public Shared ReadOnly Property Player As Player
            Get
                If thePlayer Is Nothing Then thePlayer = New Player()
                Return thePlayer
            End Get
        End Property
        Public Shared Function IsKeyPressed(k As Keys) As Boolean
            Return Runtime.KeyHeld(k)
        End Function
        Public Shared Function GetUserInput(defaultText As String, maxLength As Integer) As String
            Return GetUserInput(WindowTitle.FMMC_KEY_TIP8, defaultText, maxLength)
        End Function
        Public Shared Function GetUserInput(maxLength As Integer) As String
            Return GetUserInput("", maxLength)
        End Function
        Public Shared Function GetUserInput(windowTitle As WindowTitle, defaultText As String, maxLength As Integer) As String
            If Runtime.UserInput Is Nothing Then Return defaultText
            Dim s As String = Runtime.UserInput.Invoke(Runtime.CurrentSubtitle(), defaultText)
            If s IsNot Nothing AndAlso s.Length > maxLength Then s = s.Substring(0, maxLength)
            Return s
        End Function
        Public Shared Sub FadeScreenIn(time As Integer)
            ' The time argument is ignored and the screen counts as faded in at once; the game
            ' fades in over that many milliseconds.
            Runtime.ScreenFadedOut = False
            Runtime.Log("screen faded in")
        End Sub
    End Class

    Public Class Player
        Private thePed As Ped
        Public Property WantedLevel As Integer = 0
        Public Property CanControlCharacter As Boolean = True

        Public Property Character As Ped
            Get
                ' When there is no live ped this stub makes a new player_zero ped at the origin,
                ' whereas the game scripting API returns the game's own player ped.
                If thePed Is Nothing OrElse Not thePed.Exists() Then
                    thePed = World.CreatePed(New Model("player_zero"), New Vector3(0, 0, 0))
                End If
                Return thePed
            End Get
            Friend Set(value As Ped)
                thePed = value
            End Set
        End Property
    End Class

    Public NotInheritable Class UI
        Public Shared Sub ShowSubtitle(message As String)
            ShowSubtitle(message, 2500)
        End Sub
        Public Shared Sub ShowSubtitle(message As String, duration As Integer)
            Runtime.ShowSubtitle(message, duration)
        End Sub
        Public Shared Function Notify(message As String) As Integer
            Return Notify(message, False)
        End Function
        ''' <summary>
        ''' blinking is ignored, and the return is the count of notifications so far, not the
        ''' notification handle the game scripting API returns.
        ''' </summary>
        Public Shared Function Notify(message As String, blinking As Boolean) As Integer
            SyncLock Runtime.Notifications
                Runtime.Notifications.Add(message)
                Return Runtime.Notifications.Count
            End SyncLock
        End Function
        ''' <summary>Draws an image file for one frame; the screen shows its file name.</summary>
        Public Shared Sub DrawTexture(filename As String, index As Integer, level As Integer, time As Integer, pos As Point, size As Size, rotation As Single, color As Color)
            Runtime.DrawnTexts.Add(New DrawnText With {.Text = "<image " & IO.Path.GetFileName(filename) & ">", .X = pos.X / 1280.0, .Y = pos.Y / 720.0, .Color = color})
        End Sub
    End Class

    Public NotInheritable Class GameplayCamera
        ''' <summary>The gameplay camera sits behind and above the player and looks the way the player faces.</summary>
        Public Shared ReadOnly Property Position As Vector3
            Get
                Dim p As Ped = Game.Player.Character
                Return p.GetOffsetInWorldCoords(New Vector3(0, -4, 1.5))
            End Get
        End Property
        Public Shared ReadOnly Property Direction As Vector3
            Get
                Return Entity.HeadingToDirection(Game.Player.Character.Heading)
            End Get
        End Property
        Public Shared ReadOnly Property Rotation As Vector3
            Get
                Return New Vector3(0, 0, Game.Player.Character.Heading)
            End Get
        End Property
    End Class

    Public Class Camera
        Public Property Position As Vector3
        Public Property Rotation As Vector3
        Public Property Direction As Vector3
            Get
                Dim z As Double = Rotation.Z * System.Math.PI / 180, x As Double = Rotation.X * System.Math.PI / 180
                Return New Vector3(CSng(-System.Math.Sin(z) * System.Math.Cos(x)), CSng(System.Math.Cos(z) * System.Math.Cos(x)), CSng(System.Math.Sin(x)))
            End Get
            Set(value As Vector3)
                Dim v As Vector3 = Vector3.Normalize(value)
                Rotation = New Vector3(CSng(System.Math.Asin(v.Z) * 180 / System.Math.PI), 0, CSng(System.Math.Atan2(-v.X, v.Y) * 180 / System.Math.PI))
            End Set
        End Property
        Public Sub Destroy()
            If World.RenderingCamera Is Me Then World.RenderingCamera = Nothing
            Runtime.Log("camera destroyed")
        End Sub
    End Class
End Namespace
