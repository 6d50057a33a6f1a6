Imports System.IO
Imports System.Windows.Forms
Imports GTA
Imports GTA.Math
Imports GtaStandIn
Imports Xunit

''' <summary>
''' Exercises the Oblivion script loaded from Oblivion.dll through StandInGame. OpenDronesMenu
''' starts it and asks for its menu by writing FenvoVia.ini, as LorveTia's launcher does. It first
''' removes drones left by earlier tests, because Oblivion's drone lists are shared across
''' instances. Tests then choose menu items, press or hold keys, and tick the script for a time or
''' until a condition holds. Finally they check world state: drones found by model, ped health and
''' last damager, alpha, the native call log, subtitles and events. Ctrl+N closes the menu so that
''' later ticks and keys reach the drone logic.
''' </summary>
Public Class OblivionTests
    ''' <summary>Starts Oblivion and asks for its menu as LorveTia's launcher does.</summary>
    Private Shared Function OpenDronesMenu(g As StandInGame) As Script
        Dim o As Script = g.StartOblivion()
        ' The request is [display] menu=Oblivion. The launcher test below checks that Oblivion
        ' empties this key once its menu is open.
        Call New CustomIniFile(".\scripts\FenvoVia.ini").WriteINI("menu", "display", "Oblivion")
        ' The Tick after 1.1 s is the one expected to open the menu. Choose below needs the menu
        ' already open.
        Threading.Thread.Sleep(1100)
        g.Tick(o)
        ' Oblivion keeps its drones in shared lists: those of the tests before go first.
        g.Choose(o, "Remove all drones")
        Return o
    End Function
    Private Shared Function Drones() As Vehicle()
        ' Only unattached buzzard2 vehicles count as drones, so the counts and Single() calls
        ' below see one vehicle per drone.
        Return World.GetAllVehicles().Where(Function(v) v.Model.Hash = New Model("buzzard2").Hash AndAlso v.AttachedTo Is Nothing).ToArray()
    End Function

    <Fact>
    Public Sub LorveTiasLauncherOpensTheDronesMenuAndCtrlNClosesIt()
        Using g As New StandInGame()
            g.StartServices()
            ' Only EvsaLinIniCheck=0 is written, so LorveTia skips its news question.
            ' StartServices is called with no news lines.
            File.WriteAllLines(g.ScriptFile("FenvoVia.ini"), {"[general]", "EvsaLinIniCheck=0"})
            Dim o As Script = g.StartOblivion()
            Dim l As LorveTia = g.StartLorveTia()
            g.Press(l, Keys.N, ctrl:=True)
            Threading.Thread.Sleep(500)
            g.Choose(l, "Oblivion drones")
            Threading.Thread.Sleep(1100)
            g.Tick(o)
            Assert.Contains("Oblivion drones v1.0.3", g.Highlighted())
            Assert.Contains("Spawn killer drone", g.Screen())
            ' The request key should read empty once the menu is open, showing it was consumed.
            Assert.Equal("", g.IniValue("FenvoVia.ini", "menu", "display"))
            g.Press(o, Keys.N, ctrl:=True)
            Assert.Empty(g.Screen())
        End Using
    End Sub

    <Fact>
    Public Sub SpawnsAllyEnemyAndKillerDrones()
        Using g As New StandInGame()
            Dim o As Script = OpenDronesMenu(g)
            g.Choose(o, "Spawn ally drone")
            Assert.StartsWith("Ally Drone", Runtime.Subtitle)
            g.Choose(o, "Spawn enemy drone")
            Assert.StartsWith("Enemy Drone", Runtime.Subtitle)
            g.Choose(o, "Spawn killer drone")
            Assert.StartsWith("Killer Drone", Runtime.Subtitle)
            ' Three drones and three peds in vehicles: each spawned drone is expected to carry a
            ' pilot.
            Assert.Equal(3, Drones().Length)
            Assert.Equal(3, World.GetAllEntities().OfType(Of Ped).Count(Function(p) p.CurrentVehicle IsNot Nothing))
        End Using
    End Sub

    <Fact>
    Public Sub ControlsANewDroneFliesItAndLeavesIt()
        Using g As New StandInGame()
            Dim player As Ped = Game.Player.Character
            ' A known start point, so the end of the test can check that leaving control puts the
            ' player back at (5, 5, 0).
            player.Position = New Vector3(5, 5, 0)
            Dim o As Script = OpenDronesMenu(g)
            g.Choose(o, "Control a new drone")
            ' 300 ms of ticks for control to take hold. The player should then be attached to the
            ' drone and hidden, with a text containing 25m drawn.
            g.Run(300, o)
            Dim drone As Vehicle = Drones().Single()
            Assert.True(player.IsAttachedTo(drone))
            Assert.False(player.IsVisible)
            Assert.Contains("25m", g.Screen())
            Dim start As Vector3 = drone.Position

            ' Holding W for about 1 s should move the drone more than 10 units. A controlled drone
            ' is drawn at alpha 20, and V sets it back to 255.
            Runtime.HeldKeys.Add(Keys.W)
            g.Run(1000, o)
            Runtime.HeldKeys.Clear()
            Assert.True(drone.Position.DistanceTo(start) > 10)
            Assert.Equal(20, drone.Alpha)
            g.Press(o, Keys.V)
            Assert.Equal(255, drone.Alpha)

            ' E leaves control: the player is detached, visible again and back where control
            ' began.
            g.Press(o, Keys.E)
            g.Run(100, o)
            Assert.False(player.IsAttachedTo(drone))
            Assert.True(player.IsVisible)
            Assert.Equal(New Vector3(5, 5, 0), player.Position)
        End Using
    End Sub

    <Fact>
    Public Sub AnAimedPedIsScannedWithKey1AndOnceMarkedShotAndDisintegrated()
        Using g As New StandInGame()
            Dim o As Script = OpenDronesMenu(g)
            g.Choose(o, "Control a new drone")
            g.Run(300, o)
            ' The ped stands 20 units along the player camera's direction, so the controlled drone
            ' is aiming at it.
            Dim target As Ped = World.CreatePed(New Model("a_m_y_business_01"), THelper.getPlayerCamPos() + THelper.getPlayerCamDir() * 20)
            ' The drones look for peds around once a second.
            g.Run(1500, o)
            ' The scan draws its laser lines toward the ped while key 1 is held.
            Dim scanLine As String = "0x" & CULng(GTA.Native.Hash.DRAW_LINE).ToString("X16")
            ' Clearing the log first means only calls from the next 300 ms count. No lines are
            ' expected until key 1 is held.
            GTA.Native.Function.Calls.Clear()
            g.Run(300, o)
            Assert.DoesNotContain(GTA.Native.Function.Calls, Function(c) c.StartsWith(scanLine))
            Runtime.HeldKeys.Add(Keys.D1)
            g.Run(300, o)
            Runtime.HeldKeys.Clear()
            Assert.Contains(GTA.Native.Function.Calls, Function(c) c.StartsWith(scanLine))

            ' The right button marks the scanned ped, then the left button shoots. After 800 ms
            ' the ped should be dead and invisible.
            g.Press(o, Keys.RButton)
            g.Run(100, o)
            g.Press(o, Keys.LButton)
            g.Run(800, o)
            Assert.False(target.IsAlive)
            Assert.False(target.IsVisible)
            ' Drones are shared by every Oblivion: the next test's must not find this one controlled.
            g.Press(o, Keys.E)
        End Using
    End Sub

    <Fact>
    Public Sub AnEnemyDroneComesForThePlayerAndShoots()
        Using g As New StandInGame()
            Dim player As Ped = Game.Player.Character
            Dim o As Script = OpenDronesMenu(g)
            g.Choose(o, "Spawn enemy drone")
            ' Ctrl+N closes the menu so the next ticks run the enemy drone.
            g.Press(o, Keys.N, ctrl:=True)
            Dim drone As Vehicle = Drones().Single()
            ' The start distance is compared once RunUntil stops at the first damage, or after 20
            ' s. The drone should have closed in, and the damager's vehicle should be this drone.
            Dim start As Double = drone.Position.DistanceTo(player.Position)
            g.RunUntil(Function() player.Health < player.MaxHealth, o)
            Assert.True(drone.Position.DistanceTo(player.Position) < start)
            Assert.True(player.Health < player.MaxHealth)
            Assert.Equal(drone.Handle, CType(player.LastDamager, Ped).CurrentVehicle.Handle)
        End Using
    End Sub

    <Fact>
    Public Sub AKillerDroneFliesToThePedsAroundAndShootsThem()
        Using g As New StandInGame()
            ' Two peds on the same spot, 5 units in front of the origin.
            Dim peds As Ped() = {World.CreatePed(New Model("a_m_y_business_01"), New Vector3(0, 5, 0)), World.CreatePed(New Model("a_m_y_business_01"), New Vector3(0, 5, 0))}
            Dim o As Script = OpenDronesMenu(g)
            g.Choose(o, "Spawn killer drone")
            g.Press(o, Keys.N, ctrl:=True)
            Dim drone As Vehicle = Drones().Single()
            Dim start As Double = drone.Position.DistanceTo(peds(0).Position)
            g.RunUntil(Function() peds.Any(Function(p) p.Health < p.MaxHealth), o)
            ' The drone must come more than 20 units closer, so it is expected to spawn farther
            ' than that from the peds.
            Assert.True(drone.Position.DistanceTo(peds(0).Position) < start - 20)
            Assert.Equal(drone.Handle, CType(peds.First(Function(p) p.Health < p.MaxHealth).LastDamager, Ped).CurrentVehicle.Handle)
        End Using
    End Sub

    <Fact>
    Public Sub FIntoAnEnemyDroneLeavesThePlayerOnFootAndIntoAnAllyDroneTakesIt()
        Using g As New StandInGame()
            Dim o As Script = OpenDronesMenu(g)
            Dim player As Ped = Game.Player.Character
            g.Choose(o, "Spawn enemy drone")
            Dim enemy As Vehicle = Drones().Single()
            g.Choose(o, "Spawn ally drone")
            g.Press(o, Keys.N, ctrl:=True)
            ' With two drones present, the ally is the one whose handle differs from the enemy's.
            Dim ally As Vehicle = Drones().Single(Function(d) d.Handle <> enemy.Handle)
            ' The ally is placed far away and the enemy 3 units away at rest, so F acts on the
            ' enemy. The player should stay on foot at the origin.
            ally.Position = New Vector3(100, 100, 0)
            enemy.Position = New Vector3(0, 3, 0)
            enemy.Velocity = Vector3.Zero
            g.Press(o, Keys.F)
            Assert.False(player.IsInVehicle())
            Assert.Equal(Vector3.Zero, player.Position)

            ' The positions are swapped: the ally is now the near drone, and F should attach the
            ' player to it for remote control instead of seating them.
            enemy.Position = New Vector3(-100, -100, 0)
            ally.Position = New Vector3(0, 3, 0)
            ally.Velocity = Vector3.Zero
            g.Press(o, Keys.F)
            g.Run(300, o)
            Assert.False(player.IsInVehicle())
            Assert.True(player.IsAttachedTo(ally))
            g.Press(o, Keys.E)
            g.Run(100, o)
            Assert.False(player.IsAttachedTo(ally))
        End Using
    End Sub

    <Fact>
    Public Sub HoldingEOnAnAimedAllyDroneTakesItsControl()
        Using g As New StandInGame()
            Dim o As Script = OpenDronesMenu(g)
            g.Choose(o, "Spawn ally drone")
            g.Press(o, Keys.N, ctrl:=True)
            Dim drone As Vehicle = Drones().Single()
            ' A point 10 units along the gameplay camera. Re-placing the drone there every 10 ms
            ' tick for 20 ticks keeps it aimed until the prompt is drawn.
            Dim aimed As Vector3 = GameplayCamera.Position + GameplayCamera.Direction * 10
            For i As Integer = 1 To 20
                drone.Position = aimed
                g.Run(10, o)
            Next
            Assert.Contains("Hold E for remote control", g.Seen)
            Runtime.HeldKeys.Add(Keys.E)
            ' E is held for at most 150 ticks of about 10 ms each. The loop ends as soon as the
            ' player is attached.
            For i As Integer = 1 To 150
                drone.Position = aimed
                drone.Velocity = Vector3.Zero
                g.Run(10, o)
                If Game.Player.Character.IsAttachedTo(drone) Then Exit For
            Next
            Runtime.HeldKeys.Clear()
            Assert.True(Game.Player.Character.IsAttachedTo(drone))
        End Using
    End Sub

    <Fact>
    Public Sub TheInvasionKeepsThreeKillerDronesUntilItIsCanceled()
        Using g As New StandInGame()
            Dim o As Script = OpenDronesMenu(g)
            ' Choosing the item flips it to True and spawns three killer drones. Return on the
            ' same highlighted item cancels the invasion.
            g.Choose(o, "Drone invasion: False")
            Assert.Equal("Drone invasion started...", Runtime.Subtitle)
            Assert.Equal(3, Drones().Length)
            Assert.Contains("Drone invasion: True", g.Highlighted())
            g.Press(o, Keys.Return)
            Assert.Equal("Drone invasion canceled...", Runtime.Subtitle)
            ' Each drone goes down: it explodes and its pilot dies.
            g.RunUntil(Function() Runtime.Events.Where(Function(e) e.StartsWith("exploded vehicle")).Count() = 3, o)
            ' Cancelling should make every invasion drone explode, so exactly three explosion
            ' events are logged and no drone is left alive.
            Assert.Equal(3, Runtime.Events.Where(Function(e) e.StartsWith("exploded vehicle")).Count())
            Assert.All(Drones(), Sub(d) Assert.False(d.IsAlive))
        End Using
    End Sub

    <Fact>
    Public Sub RemoveAllDeletesEveryDrone()
        Using g As New StandInGame()
            Dim o As Script = OpenDronesMenu(g)
            g.Choose(o, "Spawn ally drone")
            g.Choose(o, "Spawn enemy drone")
            g.Choose(o, "Remove all drones")
            Assert.Equal("Drones removed...", Runtime.Subtitle)
            Assert.Empty(Drones())
        End Using
    End Sub

    <Fact>
    Public Sub OptionsAreWrittenAndReadBackAtTheNextStart()
        Using g As New StandInGame()
            Dim o As Script = OpenDronesMenu(g)
            g.Choose(o, "Options")
            g.Choose(o, "Enabled: True")
            ' The queued text answers the text box that the separation item opens. Choosing
            ' "Enabled: True" before that flips it to False, which is written as bEnabled=0.
            g.Typed.Enqueue("2.5")
            g.Choose(o, "Drone separation range coef: 1")
            Assert.Equal("0", g.IniValue("Oblivion.ini", "bEnabled", "general"))
            Assert.Equal("2.5", g.IniValue("Oblivion.ini", "droneSeparationRangeCoef", "general"))

            ' A second Oblivion reads Oblivion.ini at start, so its Options page must show both
            ' written values.
            Dim again As Script = OpenDronesMenu(g)
            g.Choose(again, "Options")
            Assert.Contains("Enabled: False", g.Screen())
            Assert.Contains("Drone separation range coef: 2.5", g.Screen())
            g.Choose(again, "Enabled: False")
        End Using
    End Sub
End Class
