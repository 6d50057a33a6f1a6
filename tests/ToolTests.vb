Imports System.IO
Imports System.Windows.Forms
Imports GTA
Imports GTA.Math
Imports GTA.Native
Imports GtaStandIn
Imports Xunit

''' <summary>The tools of LorveTia's "Spawn models" and "Dev. tools" menus, used as a player does.</summary>
Public Class ToolTests
    ''' <summary>Starts LorveTia and opens its main menu.</summary>
    Private Shared Function OpenMenu(g As StandInGame) As LorveTia
        g.StartServices()
        File.AppendAllLines(g.ScriptFile("FenvoVia.ini"), {"[general]", "EvsaLinIniCheck=0"})
        Dim l As LorveTia = g.StartLorveTia()
        g.Press(l, Keys.N, ctrl:=True)
        Threading.Thread.Sleep(500)
        Return l
    End Function
    Private Shared Function OpenDevTools(g As StandInGame) As LorveTia
        Dim l As LorveTia = OpenMenu(g)
        g.Choose(l, "Dev. tools")
        Return l
    End Function
    ''' <summary>A new entity on the line the player looks along, this far ahead of the camera.</summary>
    Private Shared Function Ahead(distance As Single) As Vector3
        Return GameplayCamera.Position + GameplayCamera.Direction * distance
    End Function
    Private Shared Function CarWithPlayerIn() As Vehicle
        Dim v As Vehicle = World.CreateVehicle(New Model("adder"), Game.Player.Character.Position + New Vector3(3, 0, 0))
        Native.Function.Call(Hash.SET_PED_INTO_VEHICLE, Game.Player.Character, v, -1)
        Return v
    End Function

    <Fact>
    Public Sub SpawnsANewModelAndSavesItsName()
        Using g As New StandInGame()
            Dim l As LorveTia = OpenMenu(g)
            g.Choose(l, "Spawn models")
            g.Typed.Enqueue("adder")
            g.Typed.Enqueue("My car")
            g.Choose(l, "New model")
            Assert.Single(World.GetAllVehicles(), Function(v) v.Model.Hash = New Model("adder").Hash)
            Assert.Contains("adder|My car", File.ReadAllLines(g.ScriptFile("lorvetia.spawn.txt")))
            Assert.Contains("My car", g.Screen())

            g.Typed.Enqueue("nosuchcar")
            g.Choose(l, "New model")
            Assert.Equal("Error creating model: Model request failed.", Runtime.Subtitle)
        End Using
    End Sub

    <Fact>
    Public Sub RespawnsFindsAndDeletesSavedModels()
        Using g As New StandInGame()
            File.WriteAllLines(g.ScriptFile("lorvetia.spawn.txt"), {"adder|Adder", "zentorno|Fast car"})
            Dim l As LorveTia = OpenMenu(g)
            g.Choose(l, "Spawn models")
            g.Press(l, Keys.F)
            Assert.Contains("Fast car", g.Highlighted())
            g.Press(l, Keys.Return)
            Assert.Single(World.GetAllVehicles(), Function(v) v.Model.Hash = New Model("zentorno").Hash)
            g.Press(l, Keys.Delete)
            Assert.Equal({"adder|Adder"}, File.ReadAllLines(g.ScriptFile("lorvetia.spawn.txt")))
            Assert.DoesNotContain("Fast car", g.Screen())
        End Using
    End Sub

    <Fact>
    Public Sub TogglesAConvertibleRoof()
        Using g As New StandInGame()
            Dim car As Vehicle = CarWithPlayerIn()
            Dim l As LorveTia = OpenMenu(g)
            g.Choose(l, "Spawn models")
            g.Choose(l, "Toggle convertible roof")
            Assert.Equal(VehicleRoofState.Opened, car.RoofState)
            g.Press(l, Keys.Return)
            Assert.Equal(VehicleRoofState.Closed, car.RoofState)
        End Using
    End Sub

    <Fact>
    Public Sub ClearsPedsVehiclesPropsAndEffectsInARadius()
        Using g As New StandInGame()
            Dim nearPed As Ped = World.CreatePed(New Model("a_m_y_business_01"), Ahead(5))
            Dim farPed As Ped = World.CreatePed(New Model("a_m_y_business_01"), Ahead(500))
            Dim car As Vehicle = World.CreateVehicle(New Model("adder"), Ahead(8))
            Dim prop As Prop = World.CreateProp(New Model("prop_bench_01a"), Ahead(6), False, False)
            Dim l As LorveTia = OpenDevTools(g)
            g.Typed.Enqueue("50")
            g.Choose(l, "Clear peds of area")
            Assert.False(nearPed.Exists())
            Assert.True(farPed.Exists() AndAlso car.Exists() AndAlso prop.Exists() AndAlso Game.Player.Character.Exists())
            g.Typed.Enqueue("0")
            g.Choose(l, "Clear vehicles of area")
            Assert.True(car.Exists())
            g.Typed.Enqueue("50")
            g.Press(l, Keys.Return)
            Assert.False(car.Exists())
            g.Typed.Enqueue("50")
            g.Choose(l, "Clear props of area")
            Assert.False(prop.Exists())
            g.Typed.Enqueue("1000")
            g.Choose(l, "Clear FX of area")
            Assert.Equal("FX cleared in the area", Runtime.Subtitle)
        End Using
    End Sub

    <Fact>
    Public Sub TheColorsToolStepsEachColorFromItsOwnValueAndFixes()
        Using g As New StandInGame()
            Dim car As Vehicle = CarWithPlayerIn()
            car.PrimaryColor = CType(5, VehicleColor)
            car.SecondaryColor = CType(10, VehicleColor)
            car.RimColor = CType(20, VehicleColor)
            car.Health = 100
            Dim l As LorveTia = OpenDevTools(g)
            g.Choose(l, "Vehicle colors tool")
            g.Run(300, l)
            g.Press(l, Keys.Right)
            Assert.Equal(6, CInt(car.PrimaryColor))
            g.Press(l, Keys.Down)
            g.Press(l, Keys.Right)
            Assert.Equal(11, CInt(car.SecondaryColor))
            Assert.Contains("Secondary color: 11", g.Highlighted())
            g.Choose(l, "Rim color")
            Assert.Equal(21, CInt(car.RimColor))
            g.Choose(l, "Fix vehicle")
            Assert.Equal(car.MaxHealth, car.Health)
            Assert.Equal(6, CInt(car.PrimaryColor))
        End Using
    End Sub

    <Fact>
    Public Sub ShowsTheModelHashAndTheInfoOfTheTarget()
        Using g As New StandInGame()
            Dim car As Vehicle = World.CreateVehicle(New Model("adder"), Ahead(10))
            Dim l As LorveTia = OpenDevTools(g)
            g.Choose(l, "Show entities model hash")
            g.Run(100, l)
            Assert.Contains("Model hash: " & car.Model.Hash, g.Screen())
            Runtime.HeldKeys.Add(Keys.Back)
            g.Run(50, l)
            Runtime.HeldKeys.Clear()
            g.Run(50, l)
            Assert.DoesNotContain("Model hash: " & car.Model.Hash, g.Screen())

            g.Press(l, Keys.N, ctrl:=True)
            Threading.Thread.Sleep(500)
            g.Choose(l, "Dev. tools")
            g.Choose(l, "Show target info")
            g.Run(100, l)
            Assert.Contains("Vehicle", g.Screen())
            Assert.Contains("Model Hash: " & car.Model.Hash, g.Screen())
        End Using
    End Sub

    <Fact>
    Public Sub DeletesAllTrains()
        Using g As New StandInGame()
            Dim train As Vehicle = World.CreateVehicle(New Model("freight"), Ahead(50))
            Dim l As LorveTia = OpenDevTools(g)
            g.Choose(l, "Delete all Trains")
            Assert.False(train.Exists())
            Assert.Equal("All trains deleted.", Runtime.Subtitle)
        End Using
    End Sub

    <Fact>
    Public Sub SetsTheEnginePowerTorqueAndAxlesOfTheCurrentVehicle()
        Using g As New StandInGame()
            Dim l As LorveTia = OpenDevTools(g)
            g.Choose(l, "Set current vehicle engine power multi.")
            Assert.Equal("You need to be inside a vehicle...", Runtime.Subtitle)
            Dim car As Vehicle = CarWithPlayerIn()
            g.Typed.Enqueue("2")
            g.Press(l, Keys.Return)
            Assert.Equal(2.0F, car.EnginePowerMultiplier)
            g.Typed.Enqueue("3")
            g.Choose(l, "Set current vehicle engine torque multi.")
            Assert.Equal(3.0F, car.EngineTorqueMultiplier)
            g.Choose(l, "Set current vehicle have strong axles")
            Assert.True(car.StrongAxles)
        End Using
    End Sub

    <Fact>
    Public Sub SetsThePowerTorqueAndAxlesOfAllVehicles()
        Using g As New StandInGame()
            Dim cars As Vehicle() = {World.CreateVehicle(New Model("adder"), Ahead(10)), World.CreateVehicle(New Model("police"), Ahead(40))}
            Dim l As LorveTia = OpenDevTools(g)
            g.Typed.Enqueue("4")
            g.Choose(l, "Set all vehicles engine power multi.")
            g.Typed.Enqueue("5")
            g.Choose(l, "Set all vehicles engine torque multi.")
            g.Choose(l, "Set all vehicles have strong axles")
            Assert.Equal("All vehicles have strong axles: True", Runtime.Subtitle)
            g.Run(2500, l)
            Assert.All(cars, Sub(c) Assert.Equal({4.0F, 5.0F}, {c.EnginePowerMultiplier, c.EngineTorqueMultiplier}))
            Assert.All(cars, Sub(c) Assert.True(c.StrongAxles))
        End Using
    End Sub

    <Fact>
    Public Sub DeletesTheAimedEntityWithDel()
        Using g As New StandInGame()
            Dim prop As Prop = World.CreateProp(New Model("prop_barrel_01a"), Ahead(10), False, False)
            Dim l As LorveTia = OpenDevTools(g)
            g.Choose(l, "Delete targeted entity")
            g.Run(100, l)
            Assert.Contains("Target to delete", g.Screen())
            Runtime.HeldKeys.Add(Keys.Delete)
            g.Run(50, l)
            Runtime.HeldKeys.Clear()
            Assert.False(prop.Exists())
        End Using
    End Sub

    <Fact>
    Public Sub SavesTheWeaponHashWithANote()
        Using g As New StandInGame()
            Dim l As LorveTia = OpenDevTools(g)
            Dim prefix As String = Game.Player.Character.Weapons.Current.Hash & ", "
            g.Typed.Enqueue(prefix)
            g.Choose(l, "Save actual weapon hash code")
            Assert.False(File.Exists(g.ScriptFile("Lorvetia-GunHashInfo.txt")))
            g.Typed.Enqueue(prefix & "fists")
            g.Press(l, Keys.Return)
            Assert.EndsWith(" " & prefix & "fists", File.ReadAllLines(g.ScriptFile("Lorvetia-GunHashInfo.txt")).Single())
        End Using
    End Sub
End Class
