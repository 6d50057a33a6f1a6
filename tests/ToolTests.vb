Imports System.IO
Imports System.Windows.Forms
Imports GTA
Imports GTA.Math
Imports GTA.Native
Imports GtaStandIn
Imports Xunit

''' <summary>The tools of LorveTia's "Spawn models" and "Dev. tools" menus, used as a player does.</summary>
Public Class ToolTests
    ''' <summary>
    ''' Opens the LorveTia menu and enters its "Dev. tools" submenu, so the caller's later Choose
    ''' and Press calls act on that submenu's items.
    ''' </summary>
    Private Shared Function OpenDevTools(g As StandInGame) As LorveTia
        Dim l As LorveTia = g.OpenLorveTiaMenu()
        g.Choose(l, "Dev. tools")
        Return l
    End Function
    ''' <summary>A new entity on the line the player looks along, this far ahead of the camera.</summary>
    Private Shared Function Ahead(distance As Single) As Vector3
        ' The point lies distance units along GameplayCamera.Direction from the camera position;
        ' the tests put entities here so that the tools that act on the aimed or nearby entity
        ' find them.
        Return GameplayCamera.Position + GameplayCamera.Direction * distance
    End Function
    Private Shared Function CarWithPlayerIn() As Vehicle
        ' The car is made three units along X from the player; seat -1 in SET_PED_INTO_VEHICLE is
        ' the driver's seat, so tools that need a current vehicle find this one.
        Dim v As Vehicle = World.CreateVehicle(New Model("adder"), Game.Player.Character.Position + New Vector3(3, 0, 0))
        Native.Function.Call(Hash.SET_PED_INTO_VEHICLE, Game.Player.Character, v, -1)
        Return v
    End Function

    <Fact>
    Public Sub SpawnsANewModelAndSavesItsName()
        Using g As New StandInGame()
            Dim l As LorveTia = g.OpenLorveTiaMenu()
            g.Choose(l, "Spawn models")
            ' "New model" takes two queued typed answers in order: the model name first, then the
            ' label saved beside it as "model|label".
            g.Typed.Enqueue("adder")
            g.Typed.Enqueue("My car")
            g.Choose(l, "New model")
            Assert.Single(World.GetAllVehicles(), Function(v) v.Model.Hash = New Model("adder").Hash)
            Assert.Contains("adder|My car", File.ReadAllLines(g.ScriptFile("lorvetia.spawn.txt")))
            Assert.Contains("My car", g.Screen())

            ' Only a model name is queued here; the failing model request ends in the error
            ' subtitle asserted below.
            g.Typed.Enqueue("nosuchcar")
            g.Choose(l, "New model")
            Assert.Equal("Error creating model: Model request failed.", Runtime.Subtitle)
        End Using
    End Sub

    <Fact>
    Public Sub RespawnsFindsAndDeletesSavedModels()
        Using g As New StandInGame()
            ' Seeds the saved list with two "model|label" lines, so the menu lists Adder first and
            ' Fast car second.
            File.WriteAllLines(g.ScriptFile("lorvetia.spawn.txt"), {"adder|Adder", "zentorno|Fast car"})
            Dim l As LorveTia = g.OpenLorveTiaMenu()
            g.Choose(l, "Spawn models")
            ' The search takes letters only: NumPad2 (a "b" as a character) moves down.
            g.Press(l, Keys.NumPad2)
            Assert.Contains("Fast car", g.Highlighted())
            ' F is a letter, so it goes to the search; "Fast car" matches it and stays
            ' highlighted.
            g.Press(l, Keys.F)
            Assert.Contains("Fast car", g.Highlighted())
            ' Return spawns the model of the highlighted entry, zentorno, as the only vehicle.
            g.Press(l, Keys.Return)
            Assert.Single(World.GetAllVehicles(), Function(v) v.Model.Hash = New Model("zentorno").Hash)
            ' Delete removes the highlighted entry both from the file, leaving only the adder
            ' line, and from the menu.
            g.Press(l, Keys.Delete)
            Assert.Equal({"adder|Adder"}, File.ReadAllLines(g.ScriptFile("lorvetia.spawn.txt")))
            Assert.DoesNotContain("Fast car", g.Screen())
        End Using
    End Sub

    <Fact>
    Public Sub TogglesAConvertibleRoof()
        Using g As New StandInGame()
            ' The car exists and holds the player before the menu opens, so the roof tool finds a
            ' current vehicle.
            Dim car As Vehicle = CarWithPlayerIn()
            Dim l As LorveTia = g.OpenLorveTiaMenu()
            g.Choose(l, "Spawn models")
            g.Choose(l, "Toggle convertible roof")
            Assert.Equal(VehicleRoofState.Opened, car.RoofState)
            ' The item is still highlighted, so Return runs it again and the roof goes back to
            ' closed: each use flips the state.
            g.Press(l, Keys.Return)
            Assert.Equal(VehicleRoofState.Closed, car.RoofState)
        End Using
    End Sub

    <Fact>
    Public Sub ClearsPedsVehiclesPropsAndEffectsInARadius()
        Using g As New StandInGame()
            ' The near ped, prop and car lie 5, 6 and 8 units ahead, inside the radius of 50 typed
            ' below; the other ped lies 500 units ahead, outside it.
            Dim nearPed As Ped = World.CreatePed(New Model("a_m_y_business_01"), Ahead(5))
            Dim farPed As Ped = World.CreatePed(New Model("a_m_y_business_01"), Ahead(500))
            Dim car As Vehicle = World.CreateVehicle(New Model("adder"), Ahead(8))
            Dim prop As Prop = World.CreateProp(New Model("prop_bench_01a"), Ahead(6), False, False)
            Dim l As LorveTia = OpenDevTools(g)
            ' Each "Clear ... of area" choice takes its radius from the next typed value.
            g.Typed.Enqueue("50")
            g.Choose(l, "Clear peds of area")
            Assert.False(nearPed.Exists())
            ' Clearing peds spares the far ped, the other entity kinds and the player's own
            ' character.
            Assert.True(farPed.Exists() AndAlso car.Exists() AndAlso prop.Exists() AndAlso Game.Player.Character.Exists())
            ' A radius of 0 leaves the car 8 units away in place; the item stays highlighted, so
            ' Return reruns it with 50 and the car goes.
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
            ' Clearing FX leaves no entity to check, so only the subtitle is asserted.
            Assert.Equal("FX cleared in the area", Runtime.Subtitle)
        End Using
    End Sub

    <Fact>
    Public Sub TheColorsToolStepsEachColorFromItsOwnValueAndFixes()
        Using g As New StandInGame()
            Dim car As Vehicle = CarWithPlayerIn()
            ' Distinct start values show that each step is taken from that color's own value:
            ' primary 5 to 6, secondary 10 to 11, rim 20 to 21.
            car.PrimaryColor = CType(5, VehicleColor)
            car.SecondaryColor = CType(10, VehicleColor)
            car.RimColor = CType(20, VehicleColor)
            ' Health is lowered so "Fix vehicle" has something to restore, up to MaxHealth.
            car.Health = 100
            Dim l As LorveTia = OpenDevTools(g)
            g.Choose(l, "Vehicle colors tool")
            g.Run(300, l)
            ' Right on the first item steps the primary color by one.
            g.Press(l, Keys.Right)
            Assert.Equal(6, CInt(car.PrimaryColor))
            ' Down moves to the secondary color item, whose label shows the new value after Right.
            g.Press(l, Keys.Down)
            g.Press(l, Keys.Right)
            Assert.Equal(11, CInt(car.SecondaryColor))
            Assert.Contains("Secondary color: 11", g.Highlighted())
            ' Choosing "Rim color" steps it by one as well.
            g.Choose(l, "Rim color")
            Assert.Equal(21, CInt(car.RimColor))
            g.Choose(l, "Fix vehicle")
            Assert.Equal(car.MaxHealth, car.Health)
            ' Fixing the vehicle keeps the color chosen before it: primary stays 6.
            Assert.Equal(6, CInt(car.PrimaryColor))
        End Using
    End Sub

    <Fact>
    Public Sub ShowsTheModelHashAndTheInfoOfTheTarget()
        Using g As New StandInGame()
            Dim car As Vehicle = World.CreateVehicle(New Model("adder"), Ahead(10))
            Dim l As LorveTia = OpenDevTools(g)
            ' The overlay names the hash of the car 10 units ahead of the camera.
            g.Choose(l, "Show entities model hash")
            g.Run(100, l)
            Assert.Contains("Model hash: " & car.Model.Hash, g.Screen())
            ' Holding Back across a run turns the overlay off; the run after release lets the
            ' screen be drawn without it.
            Runtime.HeldKeys.Add(Keys.Back)
            g.Run(50, l)
            Runtime.HeldKeys.Clear()
            g.Run(50, l)
            Assert.DoesNotContain("Model hash: " & car.Model.Hash, g.Screen())

            ' Ctrl+N goes back to the main menu, from which "Dev. tools" is chosen again after a
            ' half-second pause.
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
            ' A freight model is made 50 units ahead; "Delete all Trains" removes it and reports
            ' so in the subtitle.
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
            ' With no vehicle the tool only warns; the item stays highlighted, so after the player
            ' is seated, Return reruns it and reads the typed 2.
            g.Choose(l, "Set current vehicle engine power multi.")
            Assert.Equal("You need to be inside a vehicle...", Runtime.Subtitle)
            Dim car As Vehicle = CarWithPlayerIn()
            g.Typed.Enqueue("2")
            g.Press(l, Keys.Return)
            Assert.Equal(2.0F, car.EnginePowerMultiplier)
            g.Typed.Enqueue("3")
            g.Choose(l, "Set current vehicle engine torque multi.")
            Assert.Equal(3.0F, car.EngineTorqueMultiplier)
            ' The strong axles item reads no typed value.
            g.Choose(l, "Set current vehicle have strong axles")
            Assert.True(car.StrongAxles)
        End Using
    End Sub

    <Fact>
    Public Sub SetsThePowerTorqueAndAxlesOfAllVehicles()
        Using g As New StandInGame()
            ' Two cars, 10 and 40 units ahead, both get the settings.
            Dim cars As Vehicle() = {World.CreateVehicle(New Model("adder"), Ahead(10)), World.CreateVehicle(New Model("police"), Ahead(40))}
            Dim l As LorveTia = OpenDevTools(g)
            g.Typed.Enqueue("4")
            g.Choose(l, "Set all vehicles engine power multi.")
            g.Typed.Enqueue("5")
            g.Choose(l, "Set all vehicles engine torque multi.")
            g.Choose(l, "Set all vehicles have strong axles")
            Assert.Equal("All vehicles have strong axles: True", Runtime.Subtitle)
            ' The subtitle is checked at once, but the cars are checked only after RunUntil has
            ' ticked until both report strong axles, so the test does not need all of them set in
            ' the tick of the choice.
            g.RunUntil(Function() cars.All(Function(c) c.StrongAxles), l)
            Assert.All(cars, Sub(c) Assert.Equal({4.0F, 5.0F}, {c.EnginePowerMultiplier, c.EngineTorqueMultiplier}))
            Assert.All(cars, Sub(c) Assert.True(c.StrongAxles))
        End Using
    End Sub

    <Fact>
    Public Sub DeletesTheAimedEntityWithDel()
        Using g As New StandInGame()
            ' The barrel 10 units ahead is the aimed entity the tool marks as "Target to delete".
            Dim prop As Prop = World.CreateProp(New Model("prop_barrel_01a"), Ahead(10), False, False)
            Dim l As LorveTia = OpenDevTools(g)
            g.Choose(l, "Delete targeted entity")
            g.Run(100, l)
            Assert.Contains("Target to delete", g.Screen())
            ' Holding Delete while the tool runs deletes the marked prop.
            Runtime.HeldKeys.Add(Keys.Delete)
            g.Run(50, l)
            Runtime.HeldKeys.Clear()
            Assert.False(prop.Exists())
        End Using
    End Sub

    <Fact>
    Public Sub TheClothesHelperChangesValidatesAndSavesClothes()
        Using g As New StandInGame()
            Dim player As Ped = Game.Player.Character
            Dim l As LorveTia = OpenDevTools(g)
            g.Choose(l, "Clothes combination helper")
            ' Down then Right raises component 0 from {0, 0} to {1, 0}, and the item label shows
            ' "Variation: 1".
            g.Press(l, Keys.Down)
            g.Press(l, Keys.Right)
            Assert.Equal({1, 0}, player.Components(0))
            Assert.Contains("Variation: 1", g.Highlighted())
            ' Add steps the variation by one: 1 plus eight steps gives 9, and the ninth step tries
            ' 10, which is rejected as invalid, so 9 stays.
            For i As Integer = 1 To 9
                g.Press(l, Keys.Add)
            Next
            Assert.Equal("Combination invalid (c: 0, v: 10, t:0)", Runtime.Subtitle)
            Assert.Equal(9, player.Components(0)(0))
            ' The item label carries its current state, True; choosing it writes 0 to
            ' bCheckComponentValid in FenvoVia.ini.
            g.Choose(l, "Validate component variation: True")
            Assert.Equal("0", g.IniValue("FenvoVia.ini", "bCheckComponentValid", "general"))
            g.Choose(l, "Random clothes comb.")
            ' A random combination sets 12 components, and the default one clears them all.
            Assert.Equal(12, player.Components.Count)
            g.Choose(l, "Default clothes comb.")
            Assert.Empty(player.Components)
            g.Choose(l, "Save variation info")
            ' The saved info includes a line with the model hash of the ped being edited.
            Assert.Contains("Ped model hash: " & player.Model.Hash, File.ReadAllLines(g.ScriptFile("LorveTia_clothesprops_info.txt")))
        End Using
    End Sub

    <Fact>
    Public Sub ThePropsHelperSetsAndRemovesProps()
        Using g As New StandInGame()
            Dim player As Ped = Game.Player.Character
            Dim l As LorveTia = OpenDevTools(g)
            g.Choose(l, "Ped Props helper")
            ' The first Down and Right set a variation for prop 0; the next Down and Right step
            ' its second value from 0 to 1.
            g.Press(l, Keys.Down)
            g.Press(l, Keys.Right)
            Assert.Contains("Variation: " & player.Props(0)(0), g.Highlighted())
            g.Press(l, Keys.Down)
            g.Press(l, Keys.Right)
            Assert.Equal(1, player.Props(0)(1))
            ' Removing by ID takes prop 0 away entirely, not just its values.
            g.Choose(l, "Remove Prop by ID")
            Assert.Equal("Prop removed", Runtime.Subtitle)
            Assert.False(player.Props.ContainsKey(0))
            ' Gives the player a prop at index 1 directly, so "Remove all Props" has one to clear.
            Native.Function.Call(Hash.SET_PED_PROP_INDEX, player, 1, 2, 0, True)
            g.Choose(l, "Remove all Props")
            Assert.Empty(player.Props)
        End Using
    End Sub

    <Fact>
    Public Sub TheToolsWorkOnTheTargetPedUntilXIsPressed()
        Using g As New StandInGame()
            ' The other ped stands 1.2 units from the player along Y, close enough to be picked as
            ' the target.
            Dim other As Ped = World.CreatePed(New Model("a_m_y_business_01"), Game.Player.Character.Position + New Vector3(0, 1.2F, 0))
            Dim l As LorveTia = OpenDevTools(g)
            g.Choose(l, "Clothes combination helper")
            ' Queues X for the harness to press while the target is set, which ends target mode as
            ' the subtitle asks.
            g.KeysWhenShown.Enqueue(New KeyValuePair(Of String, Keys)("", Keys.X))
            g.Choose(l, "Set target ped")
            Assert.Equal("Target ped set. Press X to finish...", Runtime.Subtitle)
            g.Choose(l, "Variation")
            g.Press(l, Keys.Right)
            ' The change reaches the target ped only; the player's components stay empty.
            Assert.Equal({1, 0}, other.Components(0))
            Assert.Empty(Game.Player.Character.Components)
        End Using
    End Sub

    <Fact>
    Public Sub ChangesThePlayerModelAndGivesBackItsProps()
        Using g As New StandInGame()
            ' The player wears prop 0 as {3, 1} before any model change.
            Native.Function.Call(Hash.SET_PED_PROP_INDEX, Game.Player.Character, 0, 3, 1, True)
            Dim l As LorveTia = OpenDevTools(g)
            g.Choose(l, "Ped Props helper")
            g.Typed.Enqueue("player_one")
            ' The typed name becomes the model and is stored under mname in change_pl_model; the
            ' new model has no props.
            g.Choose(l, "Change player model to:")
            Assert.Equal(New Model("player_one").Hash, Game.Player.Character.Model.Hash)
            Assert.Empty(Game.Player.Character.Props)
            Assert.Equal("player_one", g.IniValue("FenvoVia.ini", "mname", "change_pl_model"))
            g.Typed.Enqueue("player_zero")
            ' Return reruns the same item; changing to player_zero gives prop 0 back as {3, 1}.
            g.Press(l, Keys.Return)
            Assert.Equal(New Model("player_zero").Hash, Game.Player.Character.Model.Hash)
            Assert.Equal({3, 1}, Game.Player.Character.Props(0))
            ' An unknown model name leaves the current model as it was.
            g.Typed.Enqueue("nosuchped")
            g.Press(l, Keys.Return)
            Assert.Equal(New Model("player_zero").Hash, Game.Player.Character.Model.Hash)
        End Using
    End Sub

    <Fact>
    Public Sub ShowsTheControlsPressedAndSavesThePlayerPosition()
        Using g As New StandInGame()
            Dim l As LorveTia = OpenDevTools(g)
            ' The item label carries the tool's state, False, before it is turned on.
            g.Choose(l, "Get button pressed: False")
            Runtime.HeldKeys.Add(Keys.Space)
            g.Run(50, l)
            Runtime.HeldKeys.Clear()
            ' Holding Space while the tool runs names the pressed control in the subtitle.
            Assert.Contains("INPUT_JUMP (22)", Runtime.Subtitle)

            ' An exact position makes the saved text predictable: it is written as a New Vector3
            ' literal.
            Game.Player.Character.Position = New Vector3(1.5F, 2, 0)
            g.Choose(l, "Get player pos. and heading: False")
            g.Run(50, l)
            Assert.Contains("Press Ctrl + C to save in log file", g.Screen())
            ' The typed text becomes the label of the saved entry; Ctrl and C held together
            ' trigger the save.
            g.Typed.Enqueue("home")
            Runtime.HeldKeys.Add(Keys.ControlKey)
            Runtime.HeldKeys.Add(Keys.C)
            g.Run(50, l)
            Runtime.HeldKeys.Clear()
            Dim saved As String = File.ReadAllText(g.ScriptFile("LorveTia_coordsaved.txt"))
            Assert.Contains("Player pos. and heading saved: home", saved)
            Assert.Contains("New Vector3(1.5, 2, 0)", saved)
        End Using
    End Sub

    <Fact>
    Public Sub TheAttachHelperAttachesStepsSavesAndLoadsOffsets()
        Using g As New StandInGame()
            Dim barrel As Prop = World.CreateProp(New Model("prop_barrel_01a"), Ahead(6), False, False)
            ' The car starts 30 units ahead and 20 along X, off the aim line, while the barrel
            ' starts on it.
            Dim car As Vehicle = World.CreateVehicle(New Model("adder"), Ahead(30) + New Vector3(20, 0, 0))
            Dim l As LorveTia = OpenDevTools(g)
            g.Choose(l, "Attach helper")
            g.Run(100, l)
            ' The helper freezes the player while it is open; Cancel releases it.
            Assert.True(Game.Player.Character.FreezePosition)
            g.Choose(l, "Set as ent to attach")
            ' Swapping places puts the car on the aim line before it is picked as the destination.
            barrel.Position = Ahead(6) + New Vector3(20, 0, 0)
            car.Position = Ahead(8)
            g.Run(100, l)
            g.Choose(l, "Set as ent to attach in")
            Assert.True(barrel.IsAttachedTo(car))

            ' MoveTo only highlights "Change offset", so the held keys below act on that item.
            g.MoveTo(l, "Change offset")
            ' Holding X, then Add, raises the X offset above 0.02; Y, Z and the rotation offset
            ' stay 0, as the saved line shows.
            Runtime.HeldKeys.Add(Keys.X)
            g.Run(30, l)
            Runtime.HeldKeys.Clear()
            Runtime.HeldKeys.Add(Keys.Add)
            g.Run(100, l)
            Runtime.HeldKeys.Clear()
            Dim offsetX As Single = barrel.AttachOffset.X
            Assert.True(offsetX > 0.02)
            Runtime.HeldKeys.Add(Keys.ControlKey)
            g.Press(l, Keys.C)
            Runtime.HeldKeys.Clear()
            Dim saved As String = File.ReadAllLines(g.ScriptFile("Lorvetia-Attach_info.txt")).Last()
            ' The invariant culture writes the offset with a dot as in the file, whatever the
            ' machine's culture.
            Assert.EndsWith("Offset " & offsetX.ToString(Globalization.CultureInfo.InvariantCulture) & ", 0, 0   Rotation offset: 0, 0, 0", saved)

            g.Choose(l, "Detach")
            Assert.False(barrel.IsAttachedTo(car))
            g.Choose(l, "Load attach info")
            ' Loaded entries start with "Off: "; choosing one attaches again with the saved
            ' offset, equal to three decimals.
            g.Choose(l, "Off: ")
            Assert.True(barrel.IsAttachedTo(car))
            Assert.Equal(System.Math.Round(offsetX, 3), System.Math.Round(barrel.AttachOffset.X, 3))

            ' Cancel leaves the helper for the Dev. tools menu, not the main menu, and unfreezes
            ' the player.
            g.Choose(l, "Cancel")
            g.Run(50, l)
            Assert.Contains("Developer tools by PelriRia", g.Highlighted())
            Assert.DoesNotContain("LorveTia Menu v2.0.8 by PelriRia", g.Highlighted())
            Assert.False(Game.Player.Character.FreezePosition)
        End Using
    End Sub

    <Fact>
    Public Sub TheAttachHelperSpawnsAPropAndPicksABone()
        Using g As New StandInGame()
            Dim l As LorveTia = OpenDevTools(g)
            g.Choose(l, "Attach helper")
            g.Run(100, l)
            ' The typed model name is spawned as the only prop of that model.
            g.Typed.Enqueue("prop_bench_01a")
            g.Choose(l, "Spawn prop")
            Assert.Equal("Prop created...", Runtime.Subtitle)
            Assert.Single(World.GetAllEntities().OfType(Of Prop), Function(p) p.Model.Hash = New Model("prop_bench_01a").Hash)
            g.Choose(l, "Set bone on dest. entity")
            ' Choosing a bone name from the list shows it in the item's label.
            g.Choose(l, "head")
            Assert.Contains("Set bone on dest. entity: head", g.Highlighted())
        End Using
    End Sub

    <Fact>
    Public Sub RunsTheDayTimeFlow()
        Using g As New StandInGame()
            ' Starting at noon gives a fixed base for the check that time has moved past 12:10.
            World.CurrentDayTime = New TimeSpan(12, 0, 0)
            Dim l As LorveTia = OpenDevTools(g)
            g.Choose(l, "Day time flow tool")
            ' The typed amount is stored as timeCoef in timeFlowControl in FenvoVia.ini.
            g.Typed.Enqueue("60")
            g.Choose(l, "Change amount in seconds")
            Assert.Equal("60", g.IniValue("FenvoVia.ini", "timeCoef", "timeFlowControl"))
            g.Choose(l, "Enabled")
            g.Run(300, l)
            Assert.True(World.CurrentDayTime > New TimeSpan(12, 10, 0))
        End Using
    End Sub

    <Fact>
    Public Sub StartsStopsAndSavesScreenEffects()
        Using g As New StandInGame()
            Dim l As LorveTia = OpenDevTools(g)
            g.Choose(l, "Screen FX tool")
            ' The lowercase filter still lists DeathFailOut, so the match ignores case.
            g.Typed.Enqueue("deathfail")
            g.Choose(l, "Filter")
            g.Choose(l, "DeathFailOut")
            Assert.Contains("DeathFailOut", Runtime.ScreenEffects)
            Runtime.HeldKeys.Add(Keys.ControlKey)
            ' Ctrl+C saves the running effect's name to the info file.
            g.Press(l, Keys.C)
            Runtime.HeldKeys.Clear()
            Assert.Contains("FX name: DeathFailOut", File.ReadAllText(g.ScriptFile("Screen FX info.txt")))
            g.Choose(l, "Stop actual screen FX")
            Assert.Empty(Runtime.ScreenEffects)
            ' Loop and Time are written to screenFXLoop and screenFXTime in FenvoVia.ini.
            g.Choose(l, "Loop")
            Assert.Equal("1", g.IniValue("FenvoVia.ini", "screenFXLoop", "general"))
            g.Typed.Enqueue("60000")
            g.Choose(l, "Time")
            Assert.Equal("60000", g.IniValue("FenvoVia.ini", "screenFXTime", "general"))
            ' The effect is started again so "Stop all screen FX" has one to stop.
            g.Choose(l, "DeathFailOut")
            g.Choose(l, "Stop all screen FX")
            Assert.Empty(Runtime.ScreenEffects)
        End Using
    End Sub

    <Fact>
    Public Sub ReportsANewErrorInTheHostLog()
        Using g As New StandInGame()
            Dim l As LorveTia = g.OpenLorveTiaMenu()
            ' Ctrl+N returns to the main menu; the error entry is written only after a run and a
            ' pause of 1.1 s.
            g.Press(l, Keys.N, ctrl:=True)
            g.Run(100, l)
            Threading.Thread.Sleep(1100)
            File.WriteAllText(Path.Combine(g.Folder, "ScriptHookVDotNet.log"), "[12:00:00] [ERROR] Caught unhandled exception in script Demo:" & vbCrLf & "System.Exception: boom" & vbCrLf)
            ' RunUntil ticks until the notice is among the texts the harness has seen.
            g.RunUntil(Function() g.Seen.Exists(Function(s) s.Contains("New error on SHDotNet log file")), l)
            Assert.Contains(g.Seen, Function(s) s.Contains("New error on SHDotNet log file"))
            g.Press(l, Keys.I)
            Assert.Contains("LorveTia menu detected a new ERROR on ScriptHookVDotNet log file:", g.Screen())
            Runtime.HeldKeys.Add(Keys.Back)
            g.Run(50, l)
            Runtime.HeldKeys.Clear()
            g.Run(50, l)
            Assert.DoesNotContain("LorveTia menu detected a new ERROR on ScriptHookVDotNet log file:", g.Screen())

            ' A copy of the assembly holding Browser is put in the game folder as notepad.exe; the
            ' last check expects opened.log there to end with the log's name after Ctrl+L.
            File.Copy(New Uri(GetType(Browser).Assembly.CodeBase).LocalPath, Path.Combine(g.Folder, "notepad.exe"))
            Runtime.HeldKeys.Add(Keys.ControlKey)
            Runtime.HeldKeys.Add(Keys.L)
            g.Run(50, l)
            Runtime.HeldKeys.Clear()
            Assert.Equal("Command to open Notepad sent...", Runtime.Subtitle)
            Threading.Thread.Sleep(2000)
            Assert.EndsWith("ScriptHookVDotNet.log", File.ReadAllText(Path.Combine(g.Folder, "opened.log")).Trim())
        End Using
    End Sub

    <Fact>
    Public Sub FadesTheScreenInAfterDeath()
        Using g As New StandInGame()
            Dim l As LorveTia = g.OpenLorveTiaMenu()
            ' After the player dies, the screen fades out; RunUntil waits for it to fade back in,
            ' with the player alive again.
            Game.Player.Character.Kill()
            g.Run(500, l)
            Assert.True(Runtime.ScreenFadedOut)
            g.RunUntil(Function() Not Runtime.ScreenFadedOut, l)
            Assert.True(Game.Player.Character.IsAlive)
            Assert.False(Runtime.ScreenFadedOut)
        End Using
    End Sub

    <Fact>
    Public Sub SavesTheWeaponHashWithANote()
        Using g As New StandInGame()
            Dim l As LorveTia = OpenDevTools(g)
            ' The prefix is the current weapon's hash followed by ", ".
            Dim prefix As String = Game.Player.Character.Weapons.Current.Hash & ", "
            ' Typing only the prefix saves nothing, so no file is made; adding a note, "fists",
            ' makes Return write one line ending in that text.
            g.Typed.Enqueue(prefix)
            g.Choose(l, "Save actual weapon hash code")
            Assert.False(File.Exists(g.ScriptFile("Lorvetia-GunHashInfo.txt")))
            g.Typed.Enqueue(prefix & "fists")
            g.Press(l, Keys.Return)
            Assert.EndsWith(" " & prefix & "fists", File.ReadAllLines(g.ScriptFile("Lorvetia-GunHashInfo.txt")).Single())
        End Using
    End Sub
End Class
