Imports GTA
Imports GTA.Math
Imports GTA.Native
Imports System.Drawing
Imports System.Windows.Forms

Partial Public Class Oblivion
    Inherits Script

    Private scriptName As String = "Oblivion drones"
    Private scriptVersion As String = " v1.0.3"
    Private scriptInfo As String = ""
    Private scriptInfo2 As String = ""
    ''' <summary>
    ''' Shared random source used by the marker shuffle, the AI queue order, drone chatter, spark
    ''' effects, explosion damage rolls and orbit direction, so every drone draws from the same
    ''' sequence.
    ''' </summary>
    Private Shared rnd As Random

    '   The currently handled menu instances
    Public mMenu As TMenu = Nothing
    ''' <summary>
    ''' Options menu; processMainMenusKeys switches between it and mMenu so only one of the two is
    ''' shown, and both Backspace and its close item lead back to mMenu.
    ''' </summary>
    Public mOptMenu As TMenu = Nothing

    ''' <summary>
    ''' Settings file polled by updateBG: a menu/display entry equal to this script's name is a
    ''' request to reopen the main menu, and updateBG blanks it once the request is honored.
    ''' </summary>
    Private launcherIni As CustomIniFile
    Private bgUpdateTimer As Date = Now
    ''' <summary>
    ''' The default combination is N together with left Control; setting mOpenMenuAux to Keys.None
    ''' lets the open-menu key alone close both menus.
    ''' </summary>
    Private mOpenMenu As Keys = Keys.N                  '   assigned by the user
    Private mOpenMenuAux As Keys = Keys.LControlKey     '   assigned by the user as auxiliar menu button
    ''' <summary>
    ''' Script settings; toggles and numeric options are written back to its general section the
    ''' moment they change in the options menu.
    ''' </summary>
    Private ini As CustomIniFile
    ''' <summary>
    ''' Used both as the tick interval and as the step added to tickCounter each tick, so the modulo
    ''' gates on tickCounter count ticks in steps of 5 rather than measured time.
    ''' </summary>
    Private refreshTime As Short = 5                    '   In milliseconds !!
    Private customControlsScheme As Boolean = True
    Private timerStart As Date                          '   marks the "time zero" when the script starts
    ''' <summary>
    ''' When True, switching to the view from the drone (camMode 1) also applies the orange
    ''' time-cycle filter in setCamMode.
    ''' </summary>
    Private useCamFilter As Boolean = True
    ''' <summary>
    ''' Spawn hotkeys compared in processKeys: mToggleControlDrone spawns an ally drone,
    ''' mSpawnDroneEnemy an enemy and mSpawnKiller a killer. Keys.None never matches, because
    ''' processKeys returns before comparing a None key.
    ''' </summary>
    Private mToggleControlDrone As Keys = Keys.None
    Private mSpawnDroneEnemy As Keys = Keys.None
    Private mSpawnKiller As Keys = Keys.None
    Private mSpawnDrone As Keys = Keys.None
    ''' <summary>
    ''' While True, handleDroneInvasion tops the invasion back up to three killer drones, spawning
    ''' at most one every 9 seconds.
    ''' </summary>
    Friend killerDroneInvasionOn As Boolean = False
    Private killerDroneInvasionTimer As Date
    ''' <summary>
    ''' Killer drones spawned for the invasion; entries whose health fell to zero are dropped every
    ''' tick, and the list is emptied when the invasion is switched off.
    ''' </summary>
    Private droneInvasionDrones As List(Of TDrone) = New List(Of TDrone)
    ''' <summary>
    ''' Hack bar fill from 0 to 1. It grows 0.02 per tick while the hack key is held on an aimed
    ''' ally drone in AI mode, so control is taken on the 50th tick. It falls back to 0 on release
    ''' or when no drone is selected.
    ''' </summary>
    Private hackProgress As Double = 0
    ''' <summary>
    ''' Player position, heading and wanted level saved when the player is attached to the
    ''' controlled drone; toggleRemoteControl restores all three when control ends.
    ''' </summary>
    Private Shared playerPosBeforeControl As Vector3
    Private Shared playerHeadingBeforeControl As Double
    ''' <summary>
    ''' True once setCamMode has run for the current remote session; cleared, together with the
    ''' time-cycle filter and screen effect, when no drone is selected any more.
    ''' </summary>
    Private controlCamActive As Boolean = False
    Private hackKeyHeld As Boolean = False
    ''' <summary>
    ''' Last on-foot position and heading, saved every tick outside a vehicle; if the player climbs
    ''' into a drone that isn't an ally, handleDroneControl pulls them out and puts them back here.
    ''' </summary>
    Private lastPlayerPosOnFoot As Vector3
    Private lastPlayerHeadingOnFoot As Double
    ''' <summary>
    ''' Pushed to Now on every tick without the aim control, so aim counts as held only after 300 ms
    ''' of continuous press; a hold marks targets, a short press toggles them.
    ''' </summary>
    Private aimHoldStart As Date
    ''' <summary>
    ''' World point the crosshair is drawn at and remote shots are aimed at: the camera ray hit plus
    ''' the decaying crosshairShake offset computed in updateCrosshair.
    ''' </summary>
    Private crosshairTarget As Vector3
    Private crosshairSmoothPos As Vector3
    Private crosshairShake As Vector3
    Private crosshairShakeTimer As Date
    ''' <summary>
    ''' Direction used in camera mode 1; drawHud turns it by the mouse or stick change every frame
    ''' and hands it to both the forced camera direction and the drone's flight direction.
    ''' </summary>
    Private firstPersonDir As Vector3
    ''' <summary>
    ''' Angles of the two spinning HUD indicators, driven by horizontal and vertical speed and
    ''' wrapped back into the -170 to 170 range.
    ''' </summary>
    Private hudSpinH As Double = 0
    Private hudSpinV As Double = 0
    Private hudColor As Color = Color.FromArgb(200, 255, 255, 255)
    ''' <summary>
    ''' HUD background tint: this orange-brown in camera mode 1, switched by drawHud to a blue tint
    ''' in the other modes.
    ''' </summary>
    Private hudBgColor As Color = Color.FromArgb(200, 85, 32, 0)
    Private crosshairSpin As Double = 0
    Private crosshairSpinSpeed As Double = 1
    Private targetMarkersResetTimer As Date
    ''' <summary>
    ''' Draw index passed to the target icon textures; reset to 0 before the icon loop and raised
    ''' twice per icon, once for the black outline and once for the coloured icon.
    ''' </summary>
    Private hudTextureIndex As Integer = 0
    Private Shared droneModel As Model
    Private Shared pilotModel As Model
    Private auxDrone As TDrone = Nothing
    ''' <summary>
    ''' Set by spawnADrone; 500 ms after the last spawn, cleanupProps makes a single pass over
    ''' nearby props with the drone model.
    ''' </summary>
    Private propCleanupTimer As Date
    Private propCleanupPending As Boolean = False
    ''' <summary>
    ''' Shared throttle, so updateNearbyPeds queries the world at most once per second for all
    ''' drones together.
    ''' </summary>
    Private Shared nearbyPedsTimer As Date
    ''' <summary>
    ''' Timers shared by all drones: arrival sounds from any drone are at least 5 s apart, chatter
    ''' sounds at least 5 s apart and ragdoll beeps at least 5 s apart, while lookBehindTimer holds
    ''' the moment of the last look-behind press.
    ''' </summary>
    Private Shared arrivalSoundTimer As Date
    Private Shared droneChatterTimer As Date
    Private Shared beepTimer As Date
    Private Shared lookBehindTimer As Date
    ''' <summary>
    ''' Relative base folder for every sound and HUD texture path the script builds.
    ''' </summary>
    Private Shared MainDirectory As String = ".\scripts\Oblivion files\"
    ''' <summary>
    ''' Master switch saved by toggleEnabled; when False, onTick still runs both menus but skips all
    ''' drone, sound and control logic.
    ''' </summary>
    Private Shared bEnabled As Boolean = True
    ''' <summary>
    ''' Options-menu multipliers, also saved to the settings file. The AI pair applies while a drone
    ''' is in AI mode and the Player pair while it is remote controlled. Receive coefficients scale
    ''' damage taken in handleDamage and cause coefficients scale bullet damage in fireBullet;
    ''' droneSeparationRangeCoef scales the formation offsets in handleAiFlight.
    ''' </summary>
    Private Shared droneSeparationRangeCoef As Double = 1                      '   distance coef applied to the drones formation
    Private Shared droneAiCauseDamageCoef As Double = 1
    Private Shared droneAiReceiveDamageCoef As Double = 1
    Private Shared dronePlayerCauseDamageCoef As Double = 1
    Private Shared dronePlayerReceiveDamageCoef As Double = 1
    ''' <summary>
    ''' Tick count in steps of refreshTime, wrapped in onTick; the periodic work of drones, markers
    ''' and targeting is gated on its multiples of 100, 200 and 500.
    ''' </summary>
    Private Shared tickCounter As Short = 0
    ''' <summary>
    ''' Refreshed every tick; selects between controller and keyboard controls in the input helpers
    ''' and in the on-screen prompts.
    ''' </summary>
    Private Shared usingController As Boolean = False
    ''' <summary>
    ''' Player wanted level, sampled once per tickCounter cycle; AI drones escorting the player
    ''' attack cops only while it is above zero.
    ''' </summary>
    Private Shared playerWantedLevel As Short = 0
    ''' <summary>
    ''' Set by disintegrate when the player is its victim; onTick undoes the hiding, freezing and
    ''' collision change once the player is alive again.
    ''' </summary>
    Private Shared playerDisintegrated As Boolean = False
    ''' <summary>
    ''' The drone the player is looking at, hacking or flying. While it is in AI mode it is replaced
    ''' by whatever drone the camera ray hits each tick; once remote control starts it stays fixed
    ''' until toggleRemoteControl clears it.
    ''' </summary>
    Private Shared currentRCDrone As TDrone = Nothing
    Private Shared playerWantedBeforeControl As Short = 0
    ''' <summary>
    ''' Ped chosen from the controlled drone's possible targets; refreshed when tickCounter is a
    ''' multiple of 100, and on every tick while aim is held.
    ''' </summary>
    Private Shared aimedPed As Ped = Nothing
    ''' <summary>
    ''' Camera mode cycled 1, 2, 3 by the next-camera control; mode 1 is the view from the drone
    ''' itself and the HUD, crosshair, scan and look-behind logic all branch on it.
    ''' </summary>
    Private Shared camMode As Short = 1
    ''' <summary>
    ''' Red tint strength from 0 to 1; raised by changeHealth while remote controlled and lowered by
    ''' 0.005 on every getHudColor call.
    ''' </summary>
    Private Shared damageFlash As Double = 0
    Private Shared squareTextureIndex As Short = 0
    ''' <summary>
    ''' Square markers shown over possible targets; shuffledMarkers holds the same markers in a
    ''' random order that is rebuilt every 5 seconds.
    ''' </summary>
    Private Shared targetMarkers As List(Of TTargetMarker) = New List(Of TTargetMarker)
    Private Shared shuffledMarkers As List(Of TTargetMarker) = New List(Of TTargetMarker)
    ''' <summary>
    ''' Drones still waiting for their ai_findTargetTick turn in the current round; tickDrones
    ''' refills it in random order once it is empty.
    ''' </summary>
    Private Shared droneAiQueue As List(Of TDrone) = New List(Of TDrone)
    Private Shared bDisableShootSound As Boolean = True
    ''' <summary>
    ''' Alive human peds near the last search centre, at most 51, rebuilt at most once a second and
    ''' shared by every drone's targeting.
    ''' </summary>
    Private Shared nearbyPeds As List(Of Entity) = New List(Of Entity)
    ''' <summary>
    ''' Every drone whose vehicle was created: TDrone.New adds it and TDrone.remove takes it out.
    ''' Its order also decides formation slots in handleAiFlight.
    ''' </summary>
    Private Shared oblivionDrones As List(Of TDrone) = New List(Of TDrone)
    Private Shared bulletWeapon As Integer = -1
    Private Shared bulletWeaponCentral As Integer = -1

    '-------------------------------------------------------------------------------------------------------------------------------------------------------------
    '   Reopens the main menu when another script requests it, uses a timer so it wont update every frame
    '-------------------------------------------------------------------------------------------------------------------------------------------------------------
    Private Sub updateBG()
        ' Runs at most once every 1000 ms, with the timer reset before the settings file is read.
        If Now.Subtract(bgUpdateTimer).TotalMilliseconds > 1000 Then
            bgUpdateTimer = Now
            ' A request is a display entry equal to this script's name; blanking it straight away
            ' means each request reopens the menu only once.
            If launcherIni.settingsGetString("menu", "display", "", True) = THelper.getScriptname() Then
                launcherIni.WriteINI("menu", "display", "")
                ' The options menu is closed first, then the main menu is closed and shown, so it
                ' comes up whether or not it was already open and only one menu is visible.
                If mOptMenu IsNot Nothing Then
                    mOptMenu.closeMenu()
                End If
                If mMenu IsNot Nothing Then
                    mMenu.closeMenu()
                    mMenu.showMenu()
                End If
            End If
        End If
    End Sub

    '   constructor, sets the tick interval
    Public Sub New()
        '   tick interval is in milliseconds
        Me.Interval = refreshTime
        customControlsScheme = True
        timerStart = Now
    End Sub

    '   Preload ptFX assets requested by drones
    Private Sub loadPtfxAssets()
        ' Requests each particle dictionary that the drone effects name: core, the spark
        ' dictionaries used by changeHealth, the vault door set used by disintegrate, the tennis
        ' trail used by TBullet, the lightning used by drawScan and the turret muzzle flash used
        ' by fireBullet.
        THelper.ptfx_requestAsset("core")
        THelper.ptfx_requestAsset("des_car_show_room")
        THelper.ptfx_requestAsset("des_bigjobdrill")
        THelper.ptfx_requestAsset("scr_fbi3")
        THelper.ptfx_requestAsset("scr_minigametennis")
        THelper.ptfx_requestAsset("scr_bike_adversary")
        THelper.ptfx_requestAsset("des_vaultdoor")
        THelper.ptfx_requestAsset("veh_mounted_turrets_heli")
    End Sub

    Private Sub handleStopwatchDisplayedSize()

    End Sub

    '-------------------------------------------------------------------------------------------------------------------------------------------
    '   Closes main drone menu and options menu
    '-------------------------------------------------------------------------------------------------------------------------------------------
    Private Sub CloseMainMenu()
        ' Both menus are used without a null check, so they must exist before onTick or the key
        ' handler can reach this.
        mOptMenu.closeMenu()
        mMenu.closeMenu()
    End Sub

    '-------------------------------------------------------------------------------------------------------------------------------------------------------------
    '   Processes main and options menu keys
    '-------------------------------------------------------------------------------------------------------------------------------------------------------------
    Private Sub processMainMenusKeys(ByVal pKey As Keys)
        Dim aDrone As TDrone

        ' The open-menu key closes both menus only while the auxiliary key is held, or on its own
        ' when the auxiliary key is Keys.None; in either case nothing else happens for that key.
        If pKey = mOpenMenu Then
            If mOpenMenuAux = Keys.None OrElse THelper._iskeyPressed(mOpenMenuAux) Then
                Me.CloseMainMenu()
                Exit Sub
            End If
        End If

        ' While either menu is reading typed input, keys belong to that input and no item is acted
        ' on.
        If mMenu.userInputInProgress() OrElse mOptMenu.userInputInProgress() Then
            Exit Sub
        End If

        If pKey = Keys.Back Then
            '   Backspace key: hides option menu and returns to main menu
            If mOptMenu.bMenuOn = True Then
                mOptMenu.closeMenu()
                mMenu.showMenu()
                Exit Sub
            End If
        End If

        '   Handles main menu
        If mMenu.keyDown(pKey) = TMenu.menuResult.selectItem Then
            ' keyDown on the main menu runs first, and only a selectItem result dispatches on the
            ' item name; otherwise the same key is handed to the options menu, so a key reaches
            ' both menus unless the main one reported a selection.
            If mMenu.selectedItem().name = "close" Then

            ElseIf mMenu.selectedItem().name = "controlDrone" Then
                ' Spawns an ally drone; if it was created it becomes the current drone, is placed
                ' 25 m above the ground found below a point 200 m over the player, and goes
                ' straight into remote control without the hack bar.
                aDrone = Me.spawnADrone(False, True, False)

                If aDrone.bOk = True Then
                    currentRCDrone = aDrone
                    ' For a player standing on ground at height 30, the ground probe starts at 230
                    ' and the drone ends up at 55.
                    aDrone.drone.Position = THelper.getGroundPos(Game.Player.Character.Position + (Vector3.WorldUp * 200.0F)) + (Vector3.WorldUp * 25.0F)      '   places drone above ground, some metres
                    ' Ally drones have canBeControlled set, so this flips them out of AI mode; the
                    ' player is attached on the next handleDroneControl tick.
                    aDrone.toggleRemoteControl()
                End If

                Me.mMenu.closeMenu()
            ElseIf mMenu.selectedItem().name = "spawnA" Then
                Me.spawnADrone(False, True, False)

            ElseIf mMenu.selectedItem().name = "spawnE" Then
                Me.spawnADrone(True, False, False)

            ElseIf mMenu.selectedItem().name = "spawnK" Then
                Me.spawnKillerDrone()

            ElseIf mMenu.selectedItem().name = "bDroneInvasion" Then
                ' Switching on spawns three killer drones at once and handleDroneInvasion keeps
                ' the count at three afterwards; switching off brings every tracked invasion drone
                ' to zero health.
                killerDroneInvasionOn = Not killerDroneInvasionOn
                mMenu.selectedItem().value = CStr(killerDroneInvasionOn)

                If killerDroneInvasionOn = True Then
                    For i As Short = 1 To 3
                        spawnKillerDrone()
                    Next
                    GTA.UI.ShowSubtitle("Drone invasion started...")
                Else
                    '   each drone still in the world goes down as if shot: it falls, explodes and is removed
                    For Each invasionDrone As TDrone In droneInvasionDrones
                        If THelper.Exists(invasionDrone.drone) Then invasionDrone.changeHealth(-invasionDrone.droneHealth)
                    Next
                    ' changeHealth leaves the invasion list untouched, so clearing it here is what
                    ' ends the tracking; the drones themselves leave oblivionDrones when their
                    ' dying sequence calls remove.
                    droneInvasionDrones.Clear()
                    GTA.UI.ShowSubtitle("Drone invasion canceled...")
                End If

            ElseIf mMenu.selectedItem().name = "removeAll" Then
                Me.removeAllDrones()

            ElseIf mMenu.selectedItem().name = "options" Then
                ' The main menu is closed before the options menu is shown; the reverse happens on
                ' the options close item or Backspace.
                mMenu.closeMenu()
                mOptMenu.showMenu()

            End If
        ElseIf mOptMenu.keyDown(pKey) = TMenu.menuResult.selectItem Then
            '   Handles options menu
            If mOptMenu.selectedItem().name = "close" Then
                mOptMenu.closeMenu()
                mMenu.showMenu()
            ElseIf mOptMenu.selectedItem().name = "bEnabled" Then
                ' toggleEnabled flips and saves the master switch, and the item text mirrors the
                ' new value.
                toggleEnabled()
                mOptMenu.selectedItem().value = CStr(bEnabled)

            ElseIf mOptMenu.selectedItem().name = "bDisableShootSound" Then
                bDisableShootSound = Not bDisableShootSound
                ' Saved straight away under the general section; handleTargetsShooting and
                ' handleWeapons read the flag on their next shot.
                Me.ini.WriteINIBool("bDisableShootSound", "general", bDisableShootSound)
                mOptMenu.selectedItem().value = CStr(bDisableShootSound)

            ElseIf mOptMenu.selectedItem().name = "droneSeparationRangeCoef" Then
                ' The shared coefficient is passed ByRef, so the value typed into the prompt
                ' replaces it at once and affects the next damage or formation calculation.
                Me.setDoubleOptionValue(droneSeparationRangeCoef, "droneSeparationRangeCoef")
            ElseIf mOptMenu.selectedItem().name = "droneAiCauseDamageCoef" Then
                Me.setDoubleOptionValue(droneAiCauseDamageCoef, "droneAiCauseDamageCoef")
            ElseIf mOptMenu.selectedItem().name = "droneAiReceiveDamageCoef" Then
                Me.setDoubleOptionValue(droneAiReceiveDamageCoef, "droneAiReceiveDamageCoef")
            ElseIf mOptMenu.selectedItem().name = "dronePlayerCauseDamageCoef" Then
                Me.setDoubleOptionValue(dronePlayerCauseDamageCoef, "dronePlayerCauseDamageCoef")
            ElseIf mOptMenu.selectedItem().name = "dronePlayerReceiveDamageCoef" Then
                Me.setDoubleOptionValue(dronePlayerReceiveDamageCoef, "dronePlayerReceiveDamageCoef")

            End If
        End If

    End Sub

    ''' <summary>
    ''' Prompts for a number with the current value prefilled, stores it back through the ByRef
    ''' parameter, saves it under the general section and shows it on the selected options item.
    ''' </summary>
    Private Sub setDoubleOptionValue(ByRef pValue As Double, ByVal pOptionName As String)
        '   Shows gui on user screen, waiting for his free writing...
        pValue = mOptMenu.getUserInp_Float(pValue, "Set the new " & pOptionName & " value...", CStr(pValue), 10)
        Me.ini.WriteINI(pOptionName, "general", CStr(pValue))
        mOptMenu.selectedItem().value = CStr(pValue)
    End Sub

    ''' <summary>
    ''' Ends any remote control, removes every tracked drone, then sweeps the area for leftover
    ''' vehicles of the drone model and clears the script's 3D sounds.
    ''' </summary>
    Private Sub removeAllDrones()
        Dim pDrones() As Vehicle

        '   deactivates remote control in case user happens to be controlling a drone at the moment
        If currentRCDrone IsNot Nothing AndAlso Not currentRCDrone.bAIMode Then
            ' toggleRemoteControl restores the player's position, heading, visibility,
            ' vulnerability and wanted level before the drone goes away.
            currentRCDrone.toggleRemoteControl()
        End If

        ' Backwards, because each remove() takes its drone out of oblivionDrones, which would
        ' shift the entries not yet visited.
        For c As Integer = oblivionDrones.Count - 1 To 0 Step -1
            oblivionDrones(c).remove()
        Next
        ' Emptied so the next tickDrones call starts a fresh AI round.
        droneAiQueue.Clear()

        '   get all vehicles aswell in case drones are not linked
        pDrones = World.GetNearbyVehicles(GameplayCamera.Position, 1000.0F)
        Dim i As Integer = 0
        Dim aVehicle As Vehicle
        While i < pDrones.Length
            aVehicle = pDrones(i)
            Try
                If THelper.Exists(aVehicle) AndAlso aVehicle.Model.Hash = droneModel.Hash Then
                    ' Each match is moved to a random spot within 50 m of a point just below the
                    ' world origin, one frame is allowed to pass, and then it is deleted; a
                    ' vehicle that fails midway is skipped by the empty Catch.
                    aVehicle.Position = Vector3.WorldDown.Around(50.0F)
                    Wait(0)

                    aVehicle.Delete()
                End If
            Catch
            End Try
            i += 1
        End While

        THelper.clear3dSounds()

        GTA.UI.ShowSubtitle("Drones removed...")
    End Sub

    '-------------------------------------------------------------------------------------------------------------------------------------------------------------
    '   GENERAL input processing sub, any menu used by the script should be processed and handled by this sub
    '-------------------------------------------------------------------------------------------------------------------------------------------------------------
    Private Sub processKeys(ByVal pKey As Keys)
        ' Keys.None returns at once, so hotkeys left at Keys.None can never match.
        If pKey = Keys.None Then
            Return
        End If

        ' Hotkeys act first and the same key is then passed to the menus, so a key bound to both
        ' does both.
        If pKey = mToggleControlDrone Then
            Me.spawnADrone(False, True, False)
        ElseIf pKey = mSpawnDroneEnemy Then
            '   ENEMY drone
            Me.spawnADrone(True, False, False)
        ElseIf pKey = mSpawnKiller Then
            Me.spawnKillerDrone()
        End If

        Me.processMainMenusKeys(pKey)

        If bEnabled = False Then
            Return
        End If
    End Sub

    Private Sub toggleEnabled()
        ' Flips and persists the master switch; onTick reads it on the next tick.
        bEnabled = Not bEnabled

        Me.ini.WriteINIBool("bEnabled", "general", bEnabled)
        If bEnabled <> True Then
            Return
        End If
    End Sub

    Private Sub onKeyDown(sender As Object, e As KeyEventArgs) Handles MyBase.KeyDown
        Me.processKeys(e.KeyCode)
    End Sub

    '   Continuously launched every "refreshTime" milliseconds, handles drones per frame
    Private Sub onTick(sender As Object, e As EventArgs) Handles MyBase.Tick
        ' When validForNormalRun returns False the whole tick is skipped, menus included.
        If Not validForNormalRun() Then
            Return
        End If

        Me.updateBG()

        ' Read once per tick, so every input helper and prompt in this tick agrees on controller
        ' or keyboard.
        usingController = THelper.usingController()
        If usingController = True Then
            ' On a controller, the show-menu button closes both menus and the select button is fed
            ' through processKeys as a Return key.
            If THelper.control_showMenuPressed() = True Then
                CloseMainMenu()
            ElseIf THelper.control_selectMenuItemPressed() = True Then
                processKeys(Keys.Return)
            End If
        End If

        ' Both menus tick before the bEnabled check, so the options menu still works while drones
        ' are disabled.
        mMenu.menuTick()
        mOptMenu.menuTick()

        If bEnabled = False Then
            Return
        End If

        ' Prop cleanup, sound positions and helper work run before the drones so they act on this
        ' tick's state.
        cleanupProps()
        THelper.update3DSoundPos()
        THelper.helper_tick()

        ' tickCounter rises by 5 per tick and resets to 0 once it passes 1000, that is on reaching
        ' 1005. Mod 100 gates therefore fire at 100, 200 up to 1000 and again at the 0 right
        ' after, about every 20 ticks, and the wanted level is sampled once per 201-tick cycle.
        tickCounter += refreshTime
        If tickCounter > 1000 Then
            tickCounter = 0
            playerWantedLevel = CShort(Game.Player.WantedLevel)
        End If

        ' Drones tick before player control, so handleDroneControl reads health and positions
        ' updated this tick.
        tickDrones()
        handleDroneControl()

        ' Undoes the hiding, freezing and collision change made by disintegrate once the player is
        ' alive again.
        If playerDisintegrated AndAlso Game.Player.Character.IsAlive Then
            playerDisintegrated = False
            Game.Player.Character.IsVisible = True
            THelper.setCollision(Game.Player.Character, True, True)
            Game.Player.Character.FreezePosition = False
        End If

        handleDroneInvasion()
    End Sub

    '   Keeps three killer drones alive while the invasion is on
    Private Sub handleDroneInvasion()
        If killerDroneInvasionOn Then
            ' Below three drones, one replacement spawns at most every 9 seconds; the first check
            ' passes at once because the timer starts at its default date.
            If droneInvasionDrones.Count < 3 Then
                If Now.Subtract(killerDroneInvasionTimer).TotalSeconds > 9 Then
                    killerDroneInvasionTimer = Now
                    spawnKillerDrone()
                End If
            End If
            ' Backwards so RemoveAt doesn't skip entries; a drone at zero health leaves the list,
            ' which lowers the count and leads to a replacement.
            For i As Integer = droneInvasionDrones.Count - 1 To 0 Step -1
                Try
                    If droneInvasionDrones(i).droneHealth <= 0 Then droneInvasionDrones.RemoveAt(i)
                Catch
                End Try
            Next
        End If
    End Sub

    Private Sub spawnKillerDrone()
        ' A failed spawn still returns a TDrone with bOk False; only created drones are tracked.
        Dim aDrone As TDrone = spawnADrone(False, False, True)
        If aDrone.bOk Then droneInvasionDrones.Add(aDrone)
    End Sub

    '   Handles hacking, entering and remote control of drones
    Private Sub handleDroneControl()
        ' The outer Try swallows any failure, so an entity that disappears midway ends this tick's
        ' control logic without stopping the script.
        Try
            If usingController AndAlso currentRCDrone IsNot Nothing Then THelper.toggleControl(THelper.controls.INPUT_SELECT_WEAPON, False)
            ' The hack key counts only when the selected drone is an ally, so enemy and killer
            ' drones never start the hack bar.
            hackKeyHeld = hackPressed() AndAlso currentRCDrone IsNot Nothing AndAlso currentRCDrone.bAlly
            ' Unless the player is hacking, the selected drone is the one hit by a ray from 2 m to
            ' 30 m ahead of the gameplay camera, ignoring the player. It replaces currentRCDrone
            ' only while that is empty or in AI mode, so a flown drone is never swapped, and
            ' holding the hack key keeps the pick even if the aim drifts.
            If Not hackKeyHeld Then
                Dim aimedDrone As TDrone = Nothing
                Dim rayResult As RaycastResult = World.Raycast(GameplayCamera.Position + GameplayCamera.Direction * 2.0F, GameplayCamera.Position + GameplayCamera.Direction * 30.0F, IntersectOptions.Everything, Game.Player.Character)
                If rayResult.DitHitEntity Then
                    aimedDrone = getDroneByHandle(rayResult.HitEntity.Handle, rayResult.HitEntity)
                Else
                    aimedDrone = Nothing
                End If
                If currentRCDrone Is Nothing OrElse currentRCDrone.bAIMode Then currentRCDrone = aimedDrone
            End If

            Dim playerVehicle As Vehicle = Game.Player.Character.CurrentVehicle
            If THelper.Exists(playerVehicle) Then
                ' Getting into an ally drone starts remote control at once without hacking;
                ' getting into any other drone puts the player back at the last on-foot spot.
                Dim vehDrone As TDrone = getDroneByHandle(playerVehicle.Handle, playerVehicle)
                If vehDrone IsNot Nothing Then
                    If vehDrone.bAlly Then
                        If currentRCDrone Is Nothing OrElse currentRCDrone.bAIMode Then
                            currentRCDrone = vehDrone
                            takeControl()
                            [Function].Call(CType(12083797222263021272UL, Hash), Game.Player.Character, 1)
                            Return
                        End If
                    Else
                        Game.Player.Character.Task.ClearAllImmediately()
                        Game.Player.Character.Position = lastPlayerPosOnFoot
                        Game.Player.Character.Heading = CSng(lastPlayerHeadingOnFoot)
                    End If
                End If
            Else
                ' Updated every tick on foot, so the ejection above has a position from before the
                ' player entered.
                lastPlayerPosOnFoot = Game.Player.Character.Position
                lastPlayerHeadingOnFoot = Game.Player.Character.Heading
            End If

            ' Without a selected drone the hack bar resets, and a remote camera session that was
            ' active is closed once by clearing the time cycle and the screen effect.
            If currentRCDrone Is Nothing Then
                hackProgress = 0
                If controlCamActive Then
                    controlCamActive = False
                    THelper.clearTimeCycle()
                    [Function].Call(Hash._STOP_SCREEN_EFFECT, "HeistCelebPass")
                End If
            Else
                ' The camera helper gets the selected drone's position and facing every tick,
                ' whether or not it is flown.
                THelper.camInitialDir = THelper.RotationToDirection(currentRCDrone.drone.Rotation)
                THelper.camInitialPos = currentRCDrone.drone.Position
                ' For a drone in AI mode, a prompt is drawn 1 m above it (allies only) and a
                ' health label 1 m below it.
                If currentRCDrone.bAIMode Then
                    Dim screenPos As Vector2 = THelper.Convert3dTo2d(currentRCDrone.drone.Position + Vector3.WorldUp)
                    If currentRCDrone.bAlly Then
                        If Not usingController Then
                            ' Drawn 0.053 screen units left of the projected point.
                            THelper.drawTextWithRect("Hold E for remote control", screenPos.X - 0.053, screenPos.Y, 1, 0)
                        Else
                            THelper.drawTextWithRect("Hold Y for remote control", screenPos.X - 0.053, screenPos.Y, 1, 0)
                        End If
                    End If
                    screenPos = THelper.Convert3dTo2d(currentRCDrone.drone.Position + Vector3.WorldDown)
                    THelper.drawTextWithRect("Health: " & CStr(System.Math.Round(currentRCDrone.droneHealth, 0)), screenPos.X - 0.033, screenPos.Y, 1, 0)
                    ' While the hack key is held the bar fills 0.02 per tick: after 25 ticks it is
                    ' half full, with a white fill 0.05 wide inside a 0.1015-wide black frame, and
                    ' at 1 takeControl runs.
                    If hackKeyHeld Then
                        If Not currentRCDrone.canBeControlled Then
                            GTA.UI.ShowSubtitle("This drone can't be hacked...")
                        Else
                            hackProgress += 0.02
                            TMenu.drawRect(screenPos.X, screenPos.Y + 0.035, 0.1015, 0.015, Color.FromArgb(200, 0, 0, 0))
                            TMenu.drawRect(screenPos.X, screenPos.Y + 0.035, 0.1 * hackProgress, 0.01, Color.White)
                            If hackProgress >= 1 Then takeControl()
                        End If
                    Else
                        hackProgress = 0
                    End If
                Else
                    ' A flown drone at zero health ends remote control, plays the downed sound at
                    ' the player and stops this tick's control work.
                    If currentRCDrone.droneHealth <= 0 Then
                        If Not currentRCDrone.bAIMode Then
                            currentRCDrone.toggleRemoteControl()
                            THelper.play3DSound(MainDirectory & "Sounds\Drone injured down.wav", Game.Player.Character, False, 0.8, 150, False)
                        End If
                        Return
                    End If
                    ' setCamMode runs once per session, on the first flown tick.
                    If Not controlCamActive Then
                        controlCamActive = True
                        setCamMode()
                    End If
                    drawHud()
                    updateCrosshair()
                    ' On the first flown tick the player's position, heading and wanted level are
                    ' saved, then the player is hidden and attached 2 m behind the drone so the
                    ' body travels with it; toggleRemoteControl restores the saved values.
                    If Not Game.Player.Character.IsAttachedTo(currentRCDrone.drone) Then
                        playerPosBeforeControl = Game.Player.Character.Position
                        playerHeadingBeforeControl = Game.Player.Character.Heading
                        playerWantedBeforeControl = CShort(Game.Player.WantedLevel)
                        Game.Player.Character.IsVisible = False
                        Game.Player.Character.AttachTo(currentRCDrone.drone, 0, Vector3.RelativeBack * 2.0F, Vector3.Zero)
                    End If
                    ' Reapplied every flown tick, keeping the attached player hidden and
                    ' invincible.
                    Game.Player.Character.IsVisible = False
                    Game.Player.Character.IsInvincible = True
                    ' Input is read after the HUD and crosshair update, so shots aim at the
                    ' crosshairTarget computed this tick.
                    handleRemoteInput()
                    handleTargeting()
                End If
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Clears hack progress, the player's tasks and attachment, then flips the drone out of AI
    ''' mode; the next handleDroneControl tick attaches the player and saves the restore values.
    ''' </summary>
    Private Sub takeControl()
        hackProgress = 0
        Game.Player.Character.Task.ClearAllImmediately()
        Game.Player.Character.Detach()
        currentRCDrone.toggleRemoteControl()
    End Sub

    '   Marks, unmarks and scans targets while controlling a drone
    Private Sub handleTargeting()
        ' Maintains the flown drone's marked targets: drops those out of view, picks the aimed
        ' ped, marks or unmarks it from the aim control, and starts scans.
        Dim aimHeld As Boolean
        ' About every 40 ticks, marked targets outside the drone's forward cone are unmarked;
        ' backwards so RemoveAt doesn't skip entries.
        If tickCounter Mod 200 = 0 Then
            For c As Integer = currentRCDrone.targetsSet.Count - 1 To 0 Step -1
                If Not isTargetInView(currentRCDrone.targetsSet(c)) Then currentRCDrone.targetsSet.RemoveAt(c)
            Next
        End If
        aimHeld = False
        ' aimHoldStart moves with Now until aim is pressed, so aimHeld turns True only after 300
        ' ms of continuous press.
        If Not aimPressed() Then aimHoldStart = Now
        If Now.Subtract(aimHoldStart).TotalMilliseconds > 300 Then aimHeld = True
        ' The aimed ped is refreshed about every 20 ticks, and on every tick while aim is held.
        If tickCounter Mod 100 = 0 OrElse aimHeld Then
            ' The pick is cast to Ped; possibleTargets only ever receives peds from
            ' updatePossibleTargets.
            aimedPed = CType(THelper.getTargetedEntity(currentRCDrone.possibleTargets, 3, True, True, False, Nothing, camMode <> 1, THelper.getPlayerCamPos(), THelper.getPlayerCamDir(), True), Ped)
        End If
        ' These game controls are disabled on every flown tick; attack and aim are still read
        ' through the script's own input helpers.
        THelper.toggleControl(THelper.controls.INPUT_SELECT_WEAPON_UNARMED, False)
        THelper.toggleControl(THelper.controls.INPUT_ATTACK, False)
        THelper.toggleControl(THelper.controls.INPUT_ATTACK2, False)
        THelper.toggleControl(THelper.controls.INPUT_AIM, False)
        If THelper.Exists(aimedPed) Then
            ' Holding aim only adds peds, so sweeping the crosshair marks each ped it passes; a
            ' short press toggles the aimed ped on or off the list.
            If aimHeld Then
                If Not THelper.pedListContains(currentRCDrone.targetsSet, aimedPed.Handle) Then
                    currentRCDrone.targetsSet.Add(aimedPed)
                    THelper.play3DSound(MainDirectory & "Sounds\setTarget.wav", currentRCDrone.drone, False, 0.9, 150, False)
                End If
            Else
                If aimJustPressed() Then
                    If THelper.pedListContains(currentRCDrone.targetsSet, aimedPed.Handle) Then
                        currentRCDrone.targetsSet.Remove(aimedPed)
                        THelper.play3DSound(MainDirectory & "Sounds\removeTarget.wav", currentRCDrone.drone, False, 0.9, 150, False)
                    Else
                        currentRCDrone.targetsSet.Add(aimedPed)
                        THelper.play3DSound(MainDirectory & "Sounds\setTarget.wav", currentRCDrone.drone, False, 0.9, 150, False)
                    End If
                End If
            End If
            ' scan() has to be called every tick, since handleScan stops the beam 200 ms after the
            ' last call.
            If scanPressed() Then currentRCDrone.scan(aimedPed)
        End If
    End Sub

    ''' <summary>
    ''' Scan uses Reload on a controller and the unarmed weapon-select control on keyboard, read
    ''' every tick while held.
    ''' </summary>
    Private Function scanPressed() As Boolean
        If usingController Then
            Return THelper.isButtonPressed(THelper.controls.INPUT_RELOAD)
        Else
            Return THelper.isButtonPressed(THelper.controls.INPUT_SELECT_WEAPON_UNARMED)
        End If
    End Function

    Private Function aimJustPressed() As Boolean
        If usingController Then
            Return THelper.isButtonJustPressed(THelper.controls.INPUT_AIM, False)
        Else
            Return THelper.isButtonJustPressed(THelper.controls.INPUT_AIM, False)
        End If
    End Function

    Private Function aimPressed() As Boolean
        If usingController Then
            Return THelper.isButtonPressed(THelper.controls.INPUT_AIM)
        Else
            Return THelper.isButtonPressed(THelper.controls.INPUT_AIM)
        End If
    End Function

    ''' <summary>
    ''' For unit vectors |a - b| = 2 sin(θ/2), so a difference under 0.8 means the ped lies within
    ''' about 47 degrees of the drone's facing; a missing ped counts as out of view.
    ''' </summary>
    Private Function isTargetInView(ByVal pPed As Ped) As Boolean
        Dim dirDiff As Vector3
        If THelper.Exists(pPed) Then
            dirDiff = Vector3.Normalize(pPed.Position - currentRCDrone.drone.Position) - THelper.RotationToDirection(currentRCDrone.drone.Rotation)
            If dirDiff.Length() < 0.8 Then Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Moves the crosshair point along a camera ray with a springy shake; while looking behind,
    ''' crosshairTarget stays where it was.
    ''' </summary>
    Private Sub updateCrosshair()
        Dim targetPos As Vector3
        Dim dist As Double
        Dim rayResult As RaycastResult
        If isLookingBehind() Then Return

        ' Ray from 3 m to 100 m along the camera direction, ignoring the flown drone.
        rayResult = World.Raycast(THelper.getPlayerCamPos() + THelper.getPlayerCamDir() * 3.0F, THelper.getPlayerCamPos() + THelper.getPlayerCamDir() * 100.0F, IntersectOptions.Everything, currentRCDrone.drone)
        dist = 100
        If rayResult.DitHitAnything Then
            ' Hits on the drone's own damage-check vehicles are ignored and keep the 100 m
            ' default, and any other hit nearer than 10 m is pushed out to 10 m.
            If Not (rayResult.DitHitEntity AndAlso currentRCDrone.isDamageCheckDrone(rayResult.HitEntity)) Then
                dist = System.Math.Max(10.0F, rayResult.HitCoords.DistanceTo(THelper.getPlayerCamPos()))
            End If
        End If
        targetPos = THelper.getPlayerCamPos() + THelper.getPlayerCamDir() * CSng(dist)
        ' crosshairShake closes 65% of the gap between the smoothed point and the new target each
        ' tick while crosshairSmoothPos closes 70% of its own. When the target jumps 10 m from a
        ' settled point, shake becomes -6.5 m along the jump, so the crosshair first shows 3.5 m
        ' from the old point toward the new one, then swings and settles.
        crosshairShake += (crosshairSmoothPos - targetPos - crosshairShake) * 0.65F
        crosshairSmoothPos += (targetPos - crosshairSmoothPos) * 0.7F
        crosshairTarget = targetPos + crosshairShake
        ' The shake timer is refreshed while the offset exceeds 0.1 m; once it has stayed smaller
        ' for 100 ms the offset also shrinks 10% per tick.
        If crosshairShake.Length() > 0.1 Then crosshairShakeTimer = Now
        If Now.Subtract(crosshairShakeTimer).TotalMilliseconds > 100 Then crosshairShake *= 0.9F
    End Sub

    Private Sub handleRemoteInput()
        ' In the third-person modes the drone flies where the camera points; in mode 1 drawHud
        ' sets flightDir from firstPersonDir instead.
        If camMode <> 1 Then currentRCDrone.flightDir = THelper.getPlayerCamDir()
        ' Releasing attack clears bAvoidNextShootCalls, which shootAt sets when a marked-target
        ' volley starts, so one press starts one volley.
        If attackPressed() Then
            currentRCDrone.shootAt(crosshairTarget)
        Else
            currentRCDrone.bAvoidNextShootCalls = False
        End If
        ' Held controls only stamp timers; handleRemoteFlight treats each direction as active for
        ' 200 ms after its last stamp.
        If forwardPressed() Then currentRCDrone.timerMoveFwd = Now
        If backwardPressed() Then currentRCDrone.timerMoveBwd = Now
        If leftPressed() Then currentRCDrone.timerMoveLeft = Now
        If rightPressed() Then currentRCDrone.timerMoveRight = Now
        If upPressed() Then currentRCDrone.timerMoveUp = Now
        If downPressed() Then currentRCDrone.timerMoveDown = Now
        If brakePressed() Then currentRCDrone.timerBrake = Now
        ' The hack control also ends remote control while flying.
        If hackJustPressed() Then currentRCDrone.toggleRemoteControl()
    End Sub

    Private Function brakePressed() As Boolean
        If usingController Then
            Return THelper.isButtonPressed(THelper.controls.INPUT_JUMP)
        Else
            Return THelper.isButtonPressed(THelper.controls.INPUT_JUMP)
        End If
    End Function

    Private Function attackPressed() As Boolean
        If usingController Then
            Return THelper.isButtonPressed(THelper.controls.INPUT_ATTACK)
        Else
            Return THelper.isButtonPressed(THelper.controls.INPUT_ATTACK)
        End If
    End Function

    Private Function forwardPressed() As Boolean
        If usingController Then
            Return THelper.isButtonPressed(THelper.controls.INPUT_MOVE_UP_ONLY)
        Else
            Return THelper.isButtonPressed(THelper.controls.INPUT_MOVE_UP_ONLY)
        End If
    End Function

    Private Function backwardPressed() As Boolean
        If usingController Then
            Return THelper.isButtonPressed(THelper.controls.INPUT_MOVE_DOWN_ONLY)
        Else
            Return THelper.isButtonPressed(THelper.controls.INPUT_MOVE_DOWN_ONLY)
        End If
    End Function

    Private Function leftPressed() As Boolean
        If usingController Then
            Return THelper.isButtonPressed(THelper.controls.INPUT_MOVE_LEFT_ONLY)
        Else
            Return THelper.isButtonPressed(THelper.controls.INPUT_MOVE_LEFT_ONLY)
        End If
    End Function

    Private Function rightPressed() As Boolean
        If usingController Then
            Return THelper.isButtonPressed(THelper.controls.INPUT_MOVE_RIGHT_ONLY)
        Else
            Return THelper.isButtonPressed(THelper.controls.INPUT_MOVE_RIGHT_ONLY)
        End If
    End Function

    ''' <summary>
    ''' Climb and descend use the vehicle attack and aim triggers on a controller and sprint and
    ''' duck on keyboard; the other movement helpers read the same control for both.
    ''' </summary>
    Private Function upPressed() As Boolean
        If usingController Then
            Return THelper.isButtonPressed(THelper.controls.INPUT_VEH_ATTACK)
        Else
            Return THelper.isButtonPressed(THelper.controls.INPUT_SPRINT)
        End If
    End Function

    Private Function downPressed() As Boolean
        If usingController Then
            Return THelper.isButtonPressed(THelper.controls.INPUT_VEH_AIM)
        Else
            Return THelper.isButtonPressed(THelper.controls.INPUT_DUCK)
        End If
    End Function

    ''' <summary>
    ''' Held, it fills the hack bar in handleDroneControl; hackJustPressed reads the same control to
    ''' leave remote control.
    ''' </summary>
    Private Function hackPressed() As Boolean
        If usingController Then
            Return THelper.isButtonPressed(THelper.controls.INPUT_ENTER)
        Else
            Return THelper.isButtonPressed(THelper.controls.INPUT_CONTEXT)
        End If
    End Function

    Private Function hackJustPressed() As Boolean
        If usingController Then
            Return THelper.isButtonJustPressed(THelper.controls.INPUT_ENTER, False)
        Else
            Return THelper.isButtonJustPressed(THelper.controls.INPUT_CONTEXT, False)
        End If
    End Function

    ''' <summary>
    ''' Mode 1 zeroes the camera offsets and, if useCamFilter is on, applies the orange time cycle;
    ''' modes 2 and 3 set side, height and distance offsets, with distances of 3 and 5.5.
    ''' </summary>
    Private Sub setCamMode()
        If camMode = 1 Then
            THelper.camDistCoef = 0
            THelper.camZOff = 0
            THelper.camRightOff = 0
            If useCamFilter Then THelper.changeTimeCycle("glasses_orange", 1.32)
        ElseIf camMode = 2 Then
            THelper.camDistCoef = 1.5
            THelper.camRightOff = 2.2
            THelper.camZOff = 0.7
            THelper.camDist = 3
        ElseIf camMode = 3 Then
            THelper.camDistCoef = 1.55
            THelper.camRightOff = 2.5
            THelper.camZOff = 0.75
            THelper.camDist = 5.5
        End If
    End Sub

    '   HUD color, turns red for a while when the controlled drone gets damaged
    Private Function getHudColor() As Color
        ' Each call lowers the tint by 0.005, then blends it in: red rises to at least 255 × flash
        ' while green and blue scale by 1 - flash, so at flash 0.5 the white HUD becomes (255,
        ' 128, 128). The HUD calls this several times per frame, so the fade runs several steps
        ' per frame.
        If damageFlash > 0 Then
            damageFlash -= 0.005
            If damageFlash < 0 Then damageFlash = 0
        End If
        Return Color.FromArgb(hudColor.A, CInt(System.Math.Max(hudColor.R, 255 * damageFlash)), CInt(hudColor.G * (1 - damageFlash)), CInt(hudColor.B * (1 - damageFlash)))
    End Function

    ''' <summary>
    ''' Draws the remote-control overlay, handles camera mode switching and first-person steering,
    ''' and draws the crosshair, target icons and markers; any failure ends this frame's HUD
    ''' silently.
    ''' </summary>
    Private Sub drawHud()
        Dim emptyVector As Vector2
        Try
            ' The game's next-camera control is disabled, but its just-pressed state still cycles
            ' camMode through 1, 2, 3 and back to 1.
            THelper.toggleControl(THelper.controls.INPUT_NEXT_CAMERA, False)
            If THelper.isButtonJustPressed(THelper.controls.INPUT_NEXT_CAMERA, False) Then
                camMode += 1
                ' The previous mode's filter and screen effect are cleared before setCamMode
                ' applies the new mode.
                THelper.clearTimeCycle()
                [Function].Call(Hash._STOP_SCREEN_EFFECT, "HeistCelebPass")
                If camMode > 3 Then camMode = 1
                ' Leaving mode 1 restores the alpha of the drone and its damage-check vehicles,
                ' which mode 1 lowers every frame, frees the camera direction and switches to the
                ' blue HUD background.
                If camMode <> 1 Then
                    THelper.camForcedDir = Vector3.Zero
                    currentRCDrone.drone.ResetAlpha()
                    For Each checkDrone As Vehicle In currentRCDrone.damageCheckDrones
                        Try
                            checkDrone.ResetAlpha()
                        Catch
                        End Try
                    Next
                    hudBgColor = Color.FromArgb(200, 0, 32, 85)
                Else
                    hudBgColor = Color.FromArgb(200, 85, 32, 0)
                End If
                setCamMode()
            End If

            ' Altitude is the distance from the drone to the ground point found from 2 m above it.
            Dim groundPos As Vector3 = THelper.getGroundPos(currentRCDrone.drone.Position + Vector3.WorldUp * 2.0F)
            Dim altitude As Double = groundPos.DistanceTo(currentRCDrone.drone.Position)
            ' The HUD frame is drawn twice: a background-tinted layer offset by 0.001, then
            ' texture index 1 in the HUD colour on top.
            THelper.drawTextureAux(MainDirectory & "HUD\hud_bg2.png", New Vector2(0.001F, 0.001F), New Vector2(1.0F, 1.0F), 0, hudBgColor, 100, 0, 0, 1, emptyVector)
            THelper.drawTextureAux(MainDirectory & "HUD\hud_bg2.png", New Vector2(0.0F, 0.0F), New Vector2(1.0F, 1.0F), 0, getHudColor(), 100, 1, 0, 1, emptyVector)

            ' Display coordinates come from the world position: X maps to longitude at 0.000011
            ' per unit and Y to latitude at 0.000009 per unit, so moving 1000 units along X adds
            ' 0.011 to the shown longitude.
            Dim longitude As Double = currentRCDrone.drone.Position.X * 0.000011 + 118.2437
            Dim latitude As Double = currentRCDrone.drone.Position.Y * 0.000009 + 34.0522
            Dim latText As String = toDegMinSec(latitude)
            Dim lonText As String = toDegMinSec(longitude)
            TMenu.drawText(latText, 0.24, 0.199, getHudColor(), True, True, 0.45, 4)
            TMenu.drawText(lonText, 0.766, 0.199, getHudColor(), True, True, 0.45, 4)
            ' Health above 20 uses the HUD colour; lower values are drawn red.
            If currentRCDrone.droneHealth > 20 Then
                TMenu.drawText(CStr(System.Math.Round(currentRCDrone.droneHealth, 0)) & "%", 0.1336, 0.2788, getHudColor(), False, True, 0.3, 4)
            Else
                TMenu.drawText(CStr(System.Math.Round(currentRCDrone.droneHealth, 0)) & "%", 0.1336, 0.2788, Color.Red, False, True, 0.3, 4)
            End If
            TMenu.drawText(CStr(System.Math.Round(altitude, 0)) & "m", 0.1276, 0.3239, getHudColor(), False, True, 0.3, 4)
            ' Speed is the velocity length, rounded to whole units.
            TMenu.drawText(CStr(System.Math.Round(currentRCDrone.drone.Velocity.Length(), 0)) & "ms", 0.1206, 0.3679, getHudColor(), False, True, 0.3, 4)

            '   spinning indicators
            Dim aDroneVeh As Vehicle = currentRCDrone.drone
            ' Horizontal speed maps to a spin step of up to 20 degrees per frame, full at 200, so
            ' a speed of 20 gives 2 degrees. The step turns negative when the velocity tip lies
            ' farther from the flattened facing tip than from the drone, that is when the motion
            ' has little or negative forward component.
            Dim flatVelocity As Vector3 = aDroneVeh.Velocity
            flatVelocity.Z = 0
            Dim spinAmount As Double = System.Math.Min(1.0F, flatVelocity.Length() / 200.0F)
            Dim flatDir As Vector3 = THelper.RotationToDirection(aDroneVeh.Rotation)
            flatDir.Z = 0
            If (aDroneVeh.Position + flatVelocity).DistanceTo2D(aDroneVeh.Position + flatDir) > (aDroneVeh.Position + flatVelocity).DistanceTo2D(aDroneVeh.Position) Then spinAmount *= -1
            hudSpinH += 20 * spinAmount
            ' VB Mod keeps the sign, so 175 wraps to 5 and -175 to -5.
            If hudSpinH > 170 Then
                hudSpinH = hudSpinH Mod 170
            ElseIf hudSpinH < -170 Then
                hudSpinH = hudSpinH Mod 170
            End If
            ' Vertical speed drives the second indicator: climbing at 10 per second spins it 2
            ' degrees per frame, and descending spins it the other way.
            spinAmount = currentRCDrone.drone.Velocity.Z * 0.01
            hudSpinV += 20 * spinAmount
            If hudSpinV > 170 Then
                hudSpinV = hudSpinV Mod 170
            ElseIf hudSpinV < -170 Then
                hudSpinV = hudSpinV Mod 170
            End If
            THelper.drawTextureAuxSpin(MainDirectory & "HUD\spin1.png", New Vector2(0.01899F, 0.481F), New Vector2(0.0124F, 0.0124F), hudSpinH, getHudColor(), 100, 0, 0, 1, emptyVector)
            THelper.drawTextureAuxSpin(MainDirectory & "HUD\spin1.png", New Vector2(0.0406F, 0.4799F), New Vector2(0.0124F, 0.0124F), hudSpinV, getHudColor(), 100, 1, 0, 1, emptyVector)

            ' In mode 1 the damage-check vehicles are made fully transparent and the drone body is
            ' drawn at alpha 20; the first-person direction becomes both the camera and the flight
            ' direction.
            If camMode = 1 Then
                For Each checkDrone As Vehicle In currentRCDrone.damageCheckDrones
                    Try
                        checkDrone.Alpha = 0
                    Catch
                    End Try
                Next
                currentRCDrone.drone.Alpha = 20
                THelper.camForcedDir = firstPersonDir
                currentRCDrone.flightDir = firstPersonDir
                ' The direction is turned into a rotation, pitch and yaw are nudged by -0.1 times
                ' the mouse or stick change, and the result is stored for the next frame, so the
                ' input read here takes effect on the following frame.
                Dim camRot As Vector3 = THelper.directionToRotation(firstPersonDir, 0)
                camRot.X = CSng(camRot.X + THelper.getMouseChange_Y(usingController) * -0.1)
                camRot.Z = CSng(camRot.Z + THelper.getMouseChange_X(usingController) * -0.1)
                firstPersonDir = THelper.RotationToDirection(camRot)
            Else
                ' Outside mode 1 it follows the gameplay camera, so switching back to mode 1
                ' starts from the current view.
                firstPersonDir = THelper.getPlayerCamDir()
            End If

            ' Icons are drawn for every alive, on-screen possible target, 0.4 m above the head,
            ' with hudTextureIndex restarting at 0 each frame.
            drawCrosshair(crosshairTarget)
            hudTextureIndex = 0
            For Each aPed As Ped In currentRCDrone.possibleTargets
                Try
                    If THelper.Exists(aPed) AndAlso aPed.IsOnScreen AndAlso aPed.IsAlive Then drawTargetIcon(aPed, aPed.GetBoneCoord(Bone.SKEL_Head) + Vector3.WorldUp * 0.4F, THelper.pedListContains(currentRCDrone.targetsSet, aPed.Handle))
                Catch
                End Try
            Next
            drawTargetMarkers()
        Catch
        End Try
    End Sub

    Private Sub drawTargetMarkers()
        ' Assigns markers to possible targets in a shuffled order that is rebuilt every 5 seconds.
        squareTextureIndex = 0
        Dim idx As Short
        If Now.Subtract(targetMarkersResetTimer).TotalSeconds > 5 Then
            targetMarkersResetTimer = Now
            shuffledMarkers.Clear()
        End If
        ' Random indexes are drawn until every marker is in the shuffled list once; with no
        ' markers the loop doesn't run.
        If shuffledMarkers.Count <> targetMarkers.Count Then
            While shuffledMarkers.Count < targetMarkers.Count
                idx = CShort(rnd.Next(0, targetMarkers.Count))
                If Not shuffledMarkers.Contains(targetMarkers(idx)) Then shuffledMarkers.Add(targetMarkers(idx))
            End While
        End If
        ' Marker c follows possible target c; markers beyond the target count run hideTick, which
        ' fades them out.
        For c As Short = 0 To CShort(shuffledMarkers.Count - 1)
            If currentRCDrone.possibleTargets.Count > c Then
                shuffledMarkers(c).showTick(currentRCDrone.possibleTargets(c))
            Else
                shuffledMarkers(c).hideTick(Nothing)
            End If
        Next
    End Sub

    Private Sub drawTargetIcon(ByVal pEnt As Entity, ByVal pPos As Vector3, Optional ByVal pIsTarget As Boolean = False)
        Dim screenPos As Vector2 = THelper.Convert3dTo2d(pPos)
        ' Icon scale shrinks with distance from the camera as 0.8 - d/30, floored at 0.1 from 21 m
        ' on: at 15 m the scale is 0.3 and the icon measures about 0.020 by 0.036 screen units.
        Dim scale As Double = System.Math.Max(0.1, 0.8 - System.Math.Min(0.8, pPos.DistanceTo(THelper.getPlayerCamPos()) / 30.0F))
        Dim iconSize As Vector2
        Dim baseSize As Vector2 = New Vector2(0.266F, 0.474F)
        iconSize = baseSize * 0.25F * CSng(scale)
        Dim emptyVector As Vector2
        ' A black outline is drawn first at 1.005 times the size, then the coloured icon; each
        ' draw gets its own texture index.
        THelper.drawTextureAux(MainDirectory & "HUD\targets.png", screenPos - iconSize * 0.5F, iconSize * 1.005F, 0, Color.Black, 100, CShort(hudTextureIndex), 0, 1, emptyVector)
        hudTextureIndex += 1
        ' The aimed ped's icon is drawn 1.6 times larger.
        If THelper.entityIs(pEnt, aimedPed) Then iconSize *= 1.6F
        ' Red for marked targets, orange for the aimed ped, white for the rest.
        If pIsTarget Then
            THelper.drawTextureAux(MainDirectory & "HUD\targets.png", screenPos - iconSize * 0.5F, iconSize, 0, Color.Red, 100, CShort(hudTextureIndex), 0, 1, emptyVector)
        ElseIf THelper.entityIs(pEnt, aimedPed) Then
            THelper.drawTextureAux(MainDirectory & "HUD\targets.png", screenPos - iconSize * 0.5F, iconSize, 0, Color.Orange, 100, CShort(hudTextureIndex), 0, 1, emptyVector)
        Else
            THelper.drawTextureAux(MainDirectory & "HUD\targets.png", screenPos - iconSize * 0.5F, iconSize, 0, Color.White, 100, CShort(hudTextureIndex), 0, 1, emptyVector)
        End If
        hudTextureIndex += 1
    End Sub

    ''' <summary>
    ''' Draws the crosshair in two layers plus a spinner, and a second spinner layer for 1.5 s after
    ''' a shot request.
    ''' </summary>
    Private Sub drawCrosshair(ByVal pPos As Vector3)
        Dim screenPos As Vector2
        Dim spinOffsetCoef As Double
        Dim crosshairSize As Vector2
        Dim sizeCoef As Double
        Dim spinSize As Vector2
        Dim emptyVector As Vector2
        If isLookingBehind() Then Return

        screenPos = THelper.Convert3dTo2d(pPos)
        ' The spinner angle grows by crosshairSpinSpeed per frame and wraps above 170.
        crosshairSpin += crosshairSpinSpeed
        If crosshairSpin > 170 Then crosshairSpin = crosshairSpin Mod 170
        ' The spinner offset stays about the same in both modes, 0.85 × 0.18 × 1.09 ≈ 0.167 in
        ' mode 1 and 0.25 × 0.18 × 3.7038 ≈ 0.167 otherwise, while the crosshair itself shrinks to
        ' 0.25 of its mode-1 size.
        sizeCoef = 0.85
        spinOffsetCoef = 1.09
        If camMode <> 1 Then
            sizeCoef = 0.25
            spinOffsetCoef = 3.703799
        End If
        crosshairSize = New Vector2(0.266F, 0.474F) * CSng(sizeCoef)
        spinSize = New Vector2(0.18F, 0.18F) * CSng(sizeCoef)
        THelper.drawTextureAux(MainDirectory & "HUD\crosshair.png", screenPos - crosshairSize * 0.5F, crosshairSize, 0, hudBgColor, 100, 0, 0, 1, emptyVector)
        THelper.drawTextureAux(MainDirectory & "HUD\crosshair.png", screenPos - crosshairSize * 0.5F, crosshairSize, 0, getHudColor(), 100, 1, 0, 1, emptyVector)
        THelper.drawTextureAuxSpin(MainDirectory & "HUD\crosshair_s1.png", screenPos - spinSize * CSng(spinOffsetCoef), spinSize, crosshairSpin, getHudColor(), 100, 0, 0, 1, emptyVector)
        ' While timerShooting is under 1500 ms old, the second spinner layer is drawn and the spin
        ' speed is set to 2.
        If Now.Subtract(currentRCDrone.timerShooting).TotalMilliseconds < 1500 Then
            crosshairSpinSpeed = 2
            THelper.drawTextureAuxSpin(MainDirectory & "HUD\crosshair_s2.png", screenPos - spinSize * CSng(spinOffsetCoef), spinSize, crosshairSpin, getHudColor(), 100, 0, 0, 1, emptyVector)
        End If
    End Sub

    '   Formats a coordinate as degrees, minutes and seconds
    Private Function toDegMinSec(ByVal pValue As Double) As String
        ' Whole degrees, then the fraction × 60 split into whole minutes, and the remainder × 60
        ' as seconds. For 34.0522: 34 degrees, 3.132 gives 3 minutes, 0.132 × 60 = 7.92 seconds,
        ' shown as 34"3'7.92.
        Dim degrees As Short = CShort(System.Math.Floor(pValue))
        Dim minutes As Double
        Dim rest As Double = (pValue - degrees) * 60
        minutes = System.Math.Floor(rest)
        rest -= minutes
        Dim seconds As Double = rest * 60
        Return degrees & """" & System.Math.Round(minutes, 0) & "'" & System.Math.Round(seconds, 2)
    End Function

    ''' <summary>
    ''' Ticks every drone, then advances the AI target search by one drone per call.
    ''' </summary>
    Private Sub tickDrones()
        Dim aDrone As TDrone
        ' Backwards because a drone can call remove() during its own tick, taking itself out of
        ' the list; each drone's failure is caught so the others still tick.
        For b As Integer = oblivionDrones.Count - 1 To 0 Step -1
            Try
                ' Attacker records are cleared when tickCounter is 0, 500 or 1000.
                If tickCounter Mod 500 = 0 Then oblivionDrones(b).clearAttackers()
                oblivionDrones(b).tick()
            Catch
            End Try
        Next
        '   one drone per frame looks for targets
        Try
            ' Round-robin in random order. When the queue is empty it is refilled with every drone
            ' in random order, and that call runs no search; otherwise the head searches and is
            ' dropped. With four drones each one searches once every five calls, and an empty
            ' drone list leaves the queue empty.
            If droneAiQueue.Count = 0 Then
                While droneAiQueue.Count < oblivionDrones.Count
                    aDrone = oblivionDrones(rnd.Next(0, oblivionDrones.Count))
                    If Not droneAiQueue.Contains(aDrone) Then droneAiQueue.Add(aDrone)
                End While
            Else
                droneAiQueue(0).ai_findTargetTick()
                droneAiQueue.RemoveAt(0)
            End If
        Catch
        End Try
    End Sub

    '   Moves away leftover drone props a while after a drone is spawned
    Private Sub cleanupProps()
        Dim aProp As Prop
        Dim i As Integer
        Dim props() As Prop
        If propCleanupPending Then
            ' The flag stays True until 500 ms have passed since propCleanupTimer; the sweep runs
            ' once, on the first tick after that.
            propCleanupPending = Now.Subtract(propCleanupTimer).TotalMilliseconds < 500
            If Not propCleanupPending Then
                props = World.GetNearbyProps(GameplayCamera.Position, 500.0F)
                i = 0
                While i < props.Length
                    aProp = props(i)
                    Try
                        ' Props of the drone model with health above zero within 500 m of the
                        ' camera are moved to a random point far below and away from the world
                        ' origin and marked as no longer needed.
                        If THelper.Exists(aProp) AndAlso aProp.Model.Hash = droneModel.Hash AndAlso aProp.Health > 0 Then
                            aProp.Position = Vector3.WorldDown.Around(20.0F) * 100.0F
                            aProp.MarkAsNoLongerNeeded()
                        End If
                    Catch
                    End Try
                    i += 1
                End While
            End If
        End If
    End Sub

    Private Function spawnADrone(ByVal pEnemy As Boolean, ByVal pAlly As Boolean, ByVal pKiller As Boolean) As TDrone
        ' New TDrone(Nothing) creates a fresh vehicle; bOk reports success, and the object is
        ' returned either way, so callers check bOk.
        Dim aDrone As TDrone = New TDrone(Nothing)
        If aDrone.bOk Then
            Dim droneVeh As Vehicle
            ' Enemies are team 1 and get the player as ent_enemy; they appear within 300 m of the
            ' player, 100 m up.
            If pEnemy Then
                aDrone.ent_enemy = Game.Player.Character
                aDrone.team = 1
                aDrone.drone.Position = Game.Player.Character.Position.Around(300.0F) + Vector3.WorldUp * 100.0F
                If THelper.blipExists(aDrone.droneBlip) Then aDrone.droneBlip.Color = BlipColor.Red
                aDrone.bEnemy = True
                If mMenu.bMenuOn Then GTA.UI.ShowSubtitle("Enemy Drone 166 created...")
            End If
            ' Killers are team 0 with no vip or enemy; they appear within 100 m, 25 m up.
            If pKiller Then
                aDrone.team = 0
                aDrone.drone.Position = Game.Player.Character.Position.Around(100.0F) + Vector3.WorldUp * 25.0F
                If THelper.blipExists(aDrone.droneBlip) Then aDrone.droneBlip.Color = BlipColor.Yellow
                aDrone.bKiller = True
                If mMenu.bMenuOn Then GTA.UI.ShowSubtitle("Killer Drone 166 created...")
            End If
            ' Allies are team 2, escort the player as ent_vip and are the only drones marked
            ' controllable; they appear within 100 m, 100 m up.
            If pAlly Then
                aDrone.ent_vip = Game.Player.Character
                aDrone.team = 2
                aDrone.drone.Position = Game.Player.Character.Position.Around(100.0F) + Vector3.WorldUp * 100.0F
                If THelper.blipExists(aDrone.droneBlip) Then aDrone.droneBlip.Color = BlipColor.White
                aDrone.canBeControlled = True
                aDrone.bAlly = True
                If mMenu.bMenuOn Then GTA.UI.ShowSubtitle("Ally Drone 166 created...")
            End If
            droneVeh = aDrone.drone
            ' Every spawn is lifted a further 50 m, so an ally appears 150 m above the player's
            ' height; the prop sweep countdown starts here too.
            droneVeh.Position = droneVeh.Position + Vector3.WorldUp * 50.0F
            propCleanupPending = True
            propCleanupTimer = Now
        End If
        Return aDrone
    End Function

    ''' <summary>
    ''' Rebuilds the shared candidate list from peds within 100 m of pPos, keeping alive humans
    ''' only.
    ''' </summary>
    Private Shared Sub updateNearbyPeds(ByVal pPos As Vector3)
        Dim aPed As Ped
        Dim i As Integer
        Dim peds() As Ped
        ' The list is shared and refreshed at most once a second, so it is centred on whichever
        ' caller came first after the second elapsed: the camera for allies, the drone's position
        ' for others.
        If Now.Subtract(nearbyPedsTimer).TotalMilliseconds > 1000 Then
            nearbyPedsTimer = Now
            nearbyPeds.Clear()
            peds = World.GetNearbyPeds(pPos, 100.0F)
            i = 0
            While i < peds.Length
                aPed = peds(i)
                Try
                    If THelper.Exists(aPed) AndAlso aPed.IsAlive AndAlso aPed.IsHuman Then
                        nearbyPeds.Add(aPed)
                        ' Stops as soon as the list exceeds 50 entries, so it holds at most 51.
                        If nearbyPeds.Count > 50 Then
                            Return
                        End If
                    End If
                Catch
                End Try
                i += 1
            End While
        End If
    End Sub

    '   True if another drone of the same team already targets the entity
    Private Shared Function isTargetTaken(ByVal pEnt As Entity, ByVal pDrone As TDrone) As Boolean
        ' A target counts as taken only when another drone of the same team, with an existing
        ' vehicle, already has it as ent_tempTarget; drones of rival teams may share a target.
        For Each aDrone As TDrone In oblivionDrones
            Try
                If aDrone Is pDrone Then
                    Continue For
                End If
                If THelper.Exists(aDrone.drone) AndAlso THelper.Exists(aDrone.ent_tempTarget) AndAlso aDrone.ent_tempTarget.Handle = pEnt.Handle AndAlso aDrone.team = pDrone.team Then Return True
            Catch
            End Try
        Next
        Return False
    End Function

    ''' <summary>
    ''' Matches the drone vehicle handle, its pilot's handle or, when pEnt is given, one of its
    ''' damage-check vehicles; the first match in list order wins, and drones that throw during the
    ''' check are skipped.
    ''' </summary>
    Private Shared Function getDroneByHandle(ByVal pHandle As Integer, Optional ByVal pEnt As Entity = Nothing) As TDrone
        For Each aDrone As TDrone In oblivionDrones
            Try
                If THelper.Exists(aDrone.drone) AndAlso (aDrone.drone.Handle = pHandle OrElse aDrone.pilot.Handle = pHandle OrElse aDrone.isDamageCheckDrone(pEnt)) Then Return aDrone
            Catch
            End Try
        Next
        Return Nothing
    End Function

    Private Shared Function isLookingBehind() As Boolean
        ' Only in the third-person modes does a look-behind press stamp the timer; the result
        ' stays True for 200 ms after the last press, which freezes the crosshair and the flight
        ' direction.
        If camMode <> 1 AndAlso (THelper.isButtonPressed(THelper.controls.INPUT_LOOK_BEHIND) OrElse THelper.isButtonPressed(THelper.controls.INPUT_VEH_LOOK_BEHIND)) Then lookBehindTimer = Now
        Return Now.Subtract(lookBehindTimer).TotalMilliseconds < 200
    End Function

    '   Animated square marker drawn over a possible target
    Private Class TTargetMarker
        Private pos As Vector2
        Private alphaCoef As Double
        ''' <summary>
        ''' Fade level from 0 to 1.5; draw caps its alpha factor at 1, so values above 1 keep the
        ''' marker at full strength.
        ''' </summary>
        Private progress As Double
        Private progressDir As Short
        Private size As Vector2
        Private entTarget As Entity
        Private isAimed As Boolean
        Private isTarget As Boolean

        ''' <summary>
        ''' Advances progress by 0.015 × progressDir, reverses direction at 0 and at 1.5, then
        ''' draws.
        ''' </summary>
        Public Sub showTick(ByVal pEntTarget As Entity)
            entTarget = pEntTarget
            progress += progressDir * 0.015
            If progress > 1.5 Then
                progress = 1.5
                progressDir = -1
            ElseIf progress < 0 Then
                progress = 0
                progressDir = 1
            End If
            draw()
        End Sub

        ''' <summary>
        ''' Fades by 0.01 per tick and stops drawing once progress reaches 0.
        ''' </summary>
        Public Sub hideTick(ByVal pEntTarget As Entity)
            entTarget = pEntTarget
            If progress > 0 Then
                progress -= 0.01
                If progress < 0 Then progress = 0
                draw()
            End If
        End Sub

        Private Sub draw()
            Dim alpha As Double = 255 * alphaCoef * System.Math.Min(1, progress)
            Dim markerColor As Color = Color.White
            Dim emptyVector As Vector2
            ' The colour state is re-evaluated only when tickCounter is a multiple of 100, and in
            ' between a marker keeps its last state: red for marked by the flown drone, orange for
            ' aimed.
            If tickCounter Mod 100 = 0 Then
                isTarget = False
                isAimed = False
                If THelper.Exists(entTarget) Then
                    If THelper.pedListContains(currentRCDrone.targetsSet, entTarget.Handle) Then
                        isTarget = True
                    ElseIf THelper.entityIs(aimedPed, entTarget) Then
                        isAimed = True
                    End If
                End If
            End If
            If isTarget Then
                markerColor = Color.Red
            ElseIf isAimed Then
                markerColor = Color.Orange
            End If
            markerColor = Color.FromArgb(CInt(alpha), markerColor.R, markerColor.G, markerColor.B)
            THelper.drawTextureAux(MainDirectory & "HUD\square.png", pos - size * 0.5F, size, 0, markerColor, 100, squareTextureIndex, 0, 1, emptyVector)
            ' Each marker draw takes the next texture index; drawTargetMarkers resets it to 0 each
            ' frame.
            squareTextureIndex += 1
        End Sub
    End Class

    '   A drone: its vehicle, pilot, health data, AI and remote control logic
    Private Class TDrone
        ''' <summary>
        ''' Main drone vehicle; set to Nothing by remove.
        ''' </summary>
        Public drone As Vehicle = Nothing
        ''' <summary>
        ''' True once the constructor has a vehicle; spawn callers check it.
        ''' </summary>
        Public bOk As Boolean = False
        ''' <summary>
        ''' Entity the drone escorts: it is never targeted, its attackers become targets, and when
        ''' it is the wanted player, cops do too.
        ''' </summary>
        Public ent_vip As Entity = Nothing
        ''' <summary>
        ''' Fallback target used whenever no other target is found; dropped once dead.
        ''' </summary>
        Public ent_enemy As Entity = Nothing
        ''' <summary>
        ''' Current target chosen by ai_findTargetTick, followed by handleAiFlight and shot by
        ''' handleAiAttack.
        ''' </summary>
        Public ent_tempTarget As Entity = Nothing
        ''' <summary>
        ''' Target of the previous search, used to detect a change of target.
        ''' </summary>
        Public previousTarget As Entity = Nothing
        ''' <summary>
        ''' True while the AI flies the drone, False while the player controls it.
        ''' </summary>
        Public bAIMode As Boolean = True
        ''' <summary>
        ''' Last moment each control was pressed during remote control; a direction stays active for
        ''' 200 ms after its stamp.
        ''' </summary>
        Public timerMoveFwd As Date
        Public timerMoveBwd As Date
        Public timerMoveLeft As Date
        Public timerMoveRight As Date
        Public timerMoveUp As Date
        Public timerMoveDown As Date
        Public timerBrake As Date
        ''' <summary>
        ''' Direction the drone moves along: taken from the camera or the first-person view in
        ''' remote control, and blended toward the goal by handleAiFlight.
        ''' </summary>
        Public flightDir As Vector3
        Public droneBlip As Blip
        ''' <summary>
        ''' Ped credited with the drone's shots: the pilot in AI mode, the player in remote control.
        ''' </summary>
        Public user As Ped = Nothing
        ''' <summary>
        ''' Invisible ped created in the driver seat.
        ''' </summary>
        Public pilot As Ped = Nothing
        ''' <summary>
        ''' 0 for killers, 1 for enemies, 2 for allies, as assigned in spawnADrone; drones of the
        ''' same team never target each other.
        ''' </summary>
        Public team As Short = 0
        Private creationTime As Date
        ''' <summary>
        ''' Two hidden vehicles of the drone model attached 0.01 m in front of and behind the drone;
        ''' their health loss counts as damage to the drone, and they are deleted when it dies.
        ''' </summary>
        Public damageCheckDrones As List(Of Vehicle) = New List(Of Vehicle)
        Public bAlly As Boolean = False
        Public bEnemy As Boolean = False
        Public bKiller As Boolean = False
        ''' <summary>
        ''' Lets the death effects run only on the first dead tick.
        ''' </summary>
        Private wasAlive As Boolean = True
        Private aiTickTimer As Date
        ''' <summary>
        ''' Strengths of the rear exhaust and downward nozzle effects; zero switches them off.
        ''' </summary>
        Private exhaustPower As Double = 0
        Private nozzlePower As Double = 0
        Private exhaustFx As List(Of Integer) = New List(Of Integer)
        Private firstTick As Boolean = True
        Private allyChatterTimer As Date
        Private idleChatterTimer As Date
        Private ragdollBeepTimer As Date
        ''' <summary>
        ''' Random 0 to 1 value stretching the chatter intervals; redrawn when certain chatter
        ''' sounds play.
        ''' </summary>
        Private chatterRandom As Double = 1
        Private targetChatterTimer As Date
        ''' <summary>
        ''' On-screen peds near the drone, in the same room, excluding its pilot, its vip and
        ''' anything attached to it; refreshed about every 20 ticks.
        ''' </summary>
        Public possibleTargets As List(Of Entity) = New List(Of Entity)
        ''' <summary>
        ''' Peds marked by the player; handleTargetsShooting deals with them in order, one every 250
        ''' ms.
        ''' </summary>
        Public targetsSet As List(Of Ped) = New List(Of Ped)
        ''' <summary>
        ''' True only for ally drones; toggleRemoteControl keeps all other drones in AI mode.
        ''' </summary>
        Public canBeControlled As Boolean = False
        ''' <summary>
        ''' Remote-control throttles: forward from -0.15 to 1, sideways and vertical from -1 to 1,
        ''' scaled to velocities in handleRemoteFlight.
        ''' </summary>
        Private speedFwd As Double = 0
        Private speedSide As Double = 0
        Private speedUp As Double = 0
        ''' <summary>
        ''' Bank angle in degrees, up to ±45.
        ''' </summary>
        Private rollAngle As Double = 0
        Private lastHeading As Double = 0
        Private sideMoveTimer As Date
        Private upMoveTimer As Date
        ''' <summary>
        ''' Rotation and flight direction held while the player looks behind.
        ''' </summary>
        Private frozenRotation As Vector3
        Private frozenFlightDir As Vector3
        ''' <summary>
        ''' Bob of the scan target point, 0 to 1, and the direction it moves in.
        ''' </summary>
        Private scanWave As Double = 0
        Private scanWaveDir As Short = 1
        Private scanLastTick As Date
        Private scanStartSound As THelper.T3DSoundPlayer = Nothing
        Private scanLoopSound As THelper.T3DSoundPlayer = Nothing
        Private scanning As Boolean = False
        Private scanTimer As Date
        Private scanTarget As Entity = Nothing
        Private scanFx As Integer = -1
        ''' <summary>
        ''' Script-side health, starting at 100; at or below zero the dying sequence starts.
        ''' </summary>
        Public droneHealth As Double = 100
        ''' <summary>
        ''' Health after the previous change, used to spot losses for spark effects.
        ''' </summary>
        Private lastHealth As Double = 100
        ''' <summary>
        ''' Summed health of the drone and its damage-check vehicles at the last sample. It starts
        ''' at 1000 while the real sum is higher, so the first sample counts no loss and stores the
        ''' real sum.
        ''' </summary>
        Private lastTotalEntityHealth As Double = 1000
        Private deathTime As Date
        ''' <summary>
        ''' True from the first fatal hit until the drone explodes 1500 ms later.
        ''' </summary>
        Private dying As Boolean = False
        ''' <summary>
        ''' Spark effects attached by changeHealth, at most three at a time while alive.
        ''' </summary>
        Private damageFx As List(Of Integer) = New List(Of Integer)
        Private explosionCheckTimer As Date
        Private damageCheckTimer As Date
        Private collisionTimer As Date
        Private voiceSound As THelper.T3DSoundPlayer = Nothing
        ''' <summary>
        ''' Voice files played one at a time, at least 1.5 s apart, by playVoiceQueue.
        ''' </summary>
        Private voiceQueue As List(Of String) = New List(Of String)
        Private voiceTimer As Date
        Private alertVoiceTimer As Date
        Private preScanTimer As Date
        Private preScanning As Boolean = False
        Private preScanFirst As Boolean = False
        Private findTargetTimer As Date
        Private vipDamagedSoundTimer As Date
        Private vipAngry As Boolean = False
        Private vipAngryTimer As Date
        Private newTargetTimer As Date
        Private newTargetAlert As Boolean = False
        Private targetLostTimer As Date
        ''' <summary>
        ''' Armed when a target is lost; five seconds later it can trigger the area-cleared sound.
        ''' </summary>
        Private targetLostPending As Boolean = False
        Private hadTarget As Boolean = False
        ''' <summary>
        ''' Kills since the last area-cleared sound; more than four are needed to play it.
        ''' </summary>
        Private killCount As Integer = 0
        Private injuredVoiceTimer As Date
        Private clearedSound As THelper.T3DSoundPlayer = Nothing
        ''' <summary>
        ''' Smoothed aim point, eased toward the real aim point by aimLerp each tick.
        ''' </summary>
        Private aimPos As Vector3
        Private targetDirSmooth As Vector3
        Private targetSpeedSmooth As Double = 0
        Private aimLerp As Double = 0.5
        ''' <summary>
        ''' True while the gun doors are shut; decides when the weapons-on and weapons-off sounds
        ''' play.
        ''' </summary>
        Private weaponsClosed As Boolean = True
        Private loopSound As THelper.T3DSoundPlayer = Nothing
        ''' <summary>
        ''' Last request to shoot; handleWeapons fires while it is under 200 ms old and keeps the
        ''' doors open.
        ''' </summary>
        Public timerShooting As Date
        Private shootDir As Vector3
        Private shootDist As Double
        Private shotTimer As Date
        Private shotDelayTimer As Date
        Private burstPauseTimer As Date
        Private burstTimer As Date
        Private targetsShotTimer As Date
        ''' <summary>
        ''' True during a volley at marked targets.
        ''' </summary>
        Private shootingTargets As Boolean = False
        ''' <summary>
        ''' Set by shootAt when a player volley starts, so holding attack doesn't restart it;
        ''' cleared when attack is released.
        ''' </summary>
        Public bAvoidNextShootCalls As Boolean = False
        Private newTargetShot As Boolean = False
        Private targetsSound As THelper.T3DSoundPlayer = Nothing
        Private shotSoundId As Integer = -1
        Public wasShooting As Boolean = False
        Private targetIsDrone As Boolean = False
        Private doorsOpenTimer As Date
        Private doorsOpen As Boolean = False
        ''' <summary>
        ''' Which gun pair fires next, 1 or 2.
        ''' </summary>
        Private gunSide As Byte = 1
        Private shotSoundPlaying As Boolean = False
        Private shotSoundTimer As Date
        ''' <summary>
        ''' Orbit angle in degrees, its direction (0 when not orbiting) and the heading it is
        ''' measured from.
        ''' </summary>
        Private orbitAngle As Double = 0
        Private orbitDir As Short = 0
        Private orbitHeading As Double
        Private targetStillTimer As Date
        ''' <summary>
        ''' AI speed factor from 0 to 1 scaling the flight velocity.
        ''' </summary>
        Private aiSpeed As Double = 0
        Private wandering As Boolean = False
        Private wanderPos As Vector3
        Private takeOffSoundPending As Boolean = False
        Private arrivalSoundPending As Boolean = False
        ''' <summary>
        ''' Formation slot relative to the previous drone following the same entity, plus the extra
        ''' distance pushed along the away direction; slots cycle from offset 0 to 1 to 2.
        ''' </summary>
        Private formationOffset As Vector3
        Private followedEntity As Entity = Nothing
        Private formationDistance As Double = 0
        Private formationOffset1 As Vector3 = Vector3.RelativeLeft * 4.0F + Vector3.RelativeTop * 3.0F
        Private formationOffset2 As Vector3 = Vector3.RelativeRight * 8.0F
        Private formationOffset0 As Vector3 = Vector3.Zero
        ''' <summary>
        ''' Turn rate multiplier for the next turnTowards call; set to 5 while orbiting and back to
        ''' 1 after each turn.
        ''' </summary>
        Private turnSpeed As Double = 1
        ''' <summary>
        ''' Visible bullet trails owned by this drone.
        ''' </summary>
        Private bullets As List(Of TBullet) = New List(Of TBullet)

        Public Sub New(ByVal pDrone As Vehicle)
            Dim extraVeh As Vehicle
            ' Uses the given vehicle when it exists, otherwise creates a new one of the drone
            ' model at getCreationPos(15, 15).
            If THelper.Exists(pDrone) Then
                drone = pDrone
            Else
                drone = World.CreateVehicle(droneModel, THelper.getCreationPos(15, 15))
            End If
            ' Yields one frame before the new entity is checked.
            Script.Wait(0)
            If THelper.Exists(drone) Then
                drone.IsInvincible = True
                ' The pilot is created in the driver seat, blocks permanent events, waits
                ' indefinitely, keeps its task and is hidden.
                pilot = THelper.createPedInsideVeh(pilotModel.Hash, drone, THelper.pedType.Male, VehicleSeat.Driver)
                Script.Wait(0)
                If THelper.Exists(pilot) Then
                    pilot.BlockPermanentEvents = True
                    pilot.Task.Wait(-1)
                    pilot.AlwaysKeepTask = True
                    pilot.IsVisible = False
                End If
                ' The drone is registered as soon as its vehicle exists; bOk becomes True even if
                ' no pilot was created.
                oblivionDrones.Add(Me)
                bOk = True
                droneBlip = drone.AddBlip()
                THelper.setEntityProofs(drone, False, True, True, False, False, False, False, False)
                If THelper.blipExists(droneBlip) Then
                    droneBlip.Name = "Drone 166"
                    droneBlip.Scale = 0.8F
                End If
                ' Engine, body and tank health start at 1000, the level handleDamage restores
                ' every tick while droneHealth is high.
                drone.EngineHealth = 1000
                drone.Health = 1000
                drone.PetrolTankHealth = 1000

                '   invisible vehicles attached to the drone, used to detect damage
                extraVeh = World.CreateVehicle(droneModel, drone.Position + Vector3.WorldUp * 3.0F)
                Script.Wait(0)
                If THelper.Exists(extraVeh) Then
                    extraVeh.IsVisible = False
                    extraVeh.BreakDoor(VehicleDoor.BackLeftDoor)
                    extraVeh.BreakDoor(VehicleDoor.BackRightDoor)
                    extraVeh.AttachTo(drone, 0, Vector3.RelativeFront * 0.01F, Vector3.Zero)
                    extraVeh.IsVisible = True
                    damageCheckDrones.Add(extraVeh)
                End If
                extraVeh = World.CreateVehicle(droneModel, drone.Position + Vector3.WorldUp * 3.0F)
                Script.Wait(0)
                If THelper.Exists(extraVeh) Then
                    extraVeh.IsVisible = False
                    extraVeh.BreakDoor(VehicleDoor.BackLeftDoor)
                    extraVeh.BreakDoor(VehicleDoor.BackRightDoor)
                    extraVeh.AttachTo(drone, 0, Vector3.RelativeFront * -0.01F, Vector3.Zero)
                    extraVeh.IsVisible = True
                    damageCheckDrones.Add(extraVeh)
                End If
                ' Applies proofs, hides the pilot and sets the door state; aiTick repeats this
                ' periodically.
                setupEntities()
                ' Shots are credited to the pilot until remote control sets the player.
                user = pilot
                creationTime = Now
            End If
        End Sub

        ''' <summary>
        ''' Undoes everything the drone owns (control, trails, alpha, blip, sounds, pilot, effects,
        ''' scan) and takes it out of both shared lists; called on death and by removeAllDrones.
        ''' </summary>
        Public Sub remove()
            ' Ending control first restores the player.
            If Not bAIMode Then toggleRemoteControl()
            For Each aBullet As TBullet In bullets
                aBullet.stopFX()
            Next
            bullets.Clear()
            drone.ResetAlpha()
            For Each checkDrone As Vehicle In damageCheckDrones
                Try
                    checkDrone.ResetAlpha()
                Catch
                End Try
            Next
            If THelper.blipExists(droneBlip) Then droneBlip.Remove()
            If loopSound IsNot Nothing Then loopSound.stopPlay()
            If voiceSound IsNot Nothing Then voiceSound.stopPlay()
            If clearedSound IsNot Nothing Then clearedSound.stopPlay()
            voiceQueue.Clear()
            ' The pilot is cleared, detached, sent far below the world and handed to
            ' MarkAsNoLongerNeeded; failures, such as a missing pilot, are ignored.
            Try
                pilot.Task.ClearAllImmediately()
                pilot.Detach()
                pilot.Position = Vector3.WorldDown.Around(50.0F) * 100.0F
                THelper.MarkAsNoLongerNeeded(pilot, 1000)
            Catch
            End Try
            pilot = Nothing
            Try
                ' The drone vehicle is handed to MarkAsNoLongerNeeded rather than deleted.
                THelper.MarkAsNoLongerNeeded(drone, 10000)
            Catch
            End Try
            For Each fxId As Integer In damageFx
                THelper.ptfx_stop(fxId)
            Next
            damageFx.Clear()
            stopScan()
            If Not bAIMode Then THelper.deactivateCam()
            ent_tempTarget = Nothing
            ' Once unregistered from oblivionDrones and the AI queue, the object receives no
            ' further tick or search.
            drone = Nothing
            oblivionDrones.Remove(Me)
            droneAiQueue.Remove(Me)
        End Sub

        Public Sub tick()
            Dim emptyVector As Vector3
            ' In AI mode the logic runs at most every 15 ms; under remote control it runs on every
            ' script tick.
            If bAIMode Then
                If Now.Subtract(aiTickTimer).TotalMilliseconds > 15 Then
                    aiTickTimer = Now
                Else
                    Return
                End If
            End If
            If Not THelper.Exists(drone) Then Return

            ' The first tick arms the arrival sound played by handleAiFlight.
            If firstTick Then
                firstTick = False
                arrivalSoundPending = True
            End If
            ' Shooting, exhaust, damage and scan run even for a dead drone, so the dying sequence
            ' in handleDamage can finish.
            handleTargetsShooting()
            updateExhaustFx()
            handleDamage()
            handleScan()
            ' A dead drone drops its target, queues the downed voice at most every 9 s and stops
            ' its loop sound.
            If Not drone.IsAlive OrElse droneHealth <= 0 Then
                ent_tempTarget = Nothing
                If Now.Subtract(injuredVoiceTimer).TotalSeconds > 9 Then
                    injuredVoiceTimer = Now
                    voiceQueue.Add(MainDirectory & "Sounds\Drone injured down.wav")
                End If
                ' Only on the first dead tick: the damage-check vehicles are deleted and their
                ' list emptied, the scan stops and two spark effects are attached.
                If wasAlive Then
                    For Each checkDrone As Vehicle In damageCheckDrones
                        Try
                            checkDrone.Delete()
                        Catch
                        End Try
                    Next
                    stopScan()
                    damageFx.Add(THelper.ptfx_startOnEntity(drone, "ent_amb_sparking_wires", "core", THelper.around3D(Vector3.Zero, 0.8), emptyVector, 1.5, 1))
                    damageFx.Add(THelper.ptfx_startOnEntity(drone, "ent_amb_sparking_wires", "core", THelper.around3D(Vector3.Zero, 0.8), emptyVector, 1.5, 1))
                    damageCheckDrones.Clear()
                End If
                stopLoopSound()
                wasAlive = False
            Else
                ' A live drone runs AI, weapons, remote flight, target list and chatter; aiTick
                ' and handleRemoteFlight each return early in the mode they don't serve.
                wasAlive = True
                aiTick()
                handleWeapons()
                handleRemoteFlight()
                updatePossibleTargets()
                handleChatter()
            End If
        End Sub

        '   random drone sounds
        Private Sub handleChatter()
            ' Random ambience sounds. Each drone has its own intervals, and the shared
            ' droneChatterTimer keeps chatter from any two drones at least 5 s apart.
            Dim target As Entity
            Dim chance As Double
            ' Remote control keeps resetting the timers, so no chatter starts right after control
            ' ends.
            If Not bAIMode Then
                idleChatterTimer = Now
                allyChatterTimer = Now
            Else
                ' Idle sound every 20 to 30 s, depending on chatterRandom.
                If Now.Subtract(idleChatterTimer).TotalSeconds > 20 + 10 * chatterRandom Then
                    idleChatterTimer = Now
                    If Now.Subtract(droneChatterTimer).TotalSeconds > 5 Then
                        droneChatterTimer = Now
                        chatterRandom = rnd.NextDouble()
                        THelper.play3DSound(MainDirectory & "Sounds\Drone injured down.wav", drone, False, 0.5, 150, False)
                    End If
                End If
                ' With a target, a 50/50 pick of the damage or alert sound plays every 10 to 15 s;
                ' without one, the vip becomes the reference for the ragdoll check below.
                target = ent_tempTarget
                If Not THelper.Exists(target) Then
                    target = ent_vip
                Else
                    If Now.Subtract(targetChatterTimer).TotalSeconds > 10 + 5 * chatterRandom Then
                        targetChatterTimer = Now
                        If Now.Subtract(droneChatterTimer).TotalSeconds > 5 Then
                            droneChatterTimer = Now
                            chatterRandom = rnd.NextDouble()
                            If rnd.NextDouble() < 0.5 Then
                                THelper.play3DSound(MainDirectory & "Sounds\damage.wav", drone, False, 0.75, 150, False)
                            Else
                                THelper.play3DSound(MainDirectory & "Sounds\alert.wav", drone, False, 0.75, 150, False)
                            End If
                        End If
                    End If
                End If
                ' A ragdolled target, or vip, draws a beep at most every 10 s per drone and every
                ' 5 s across drones, and only while the drone isn't shooting.
                If Not wasShooting AndAlso THelper.Exists(target) AndAlso THelper.isPed(target) AndAlso CType(target, Ped).IsRagdoll AndAlso Now.Subtract(ragdollBeepTimer).TotalSeconds > 10 Then
                    ragdollBeepTimer = Now
                    If Now.Subtract(beepTimer).TotalSeconds > 5 Then
                        beepTimer = Now
                        If Now.Subtract(droneChatterTimer).TotalSeconds > 5 Then
                            droneChatterTimer = Now
                            THelper.play3DSound(MainDirectory & "Sounds\Drone Beepnhonk.wav", drone, False, 0.5, 150, False)
                        End If
                    End If
                End If
                ' Allies add a sound every 10 to 20 s: woompf for rolls under 0.3, removeTarget
                ' under 0.6, beeps otherwise.
                If bAlly AndAlso Now.Subtract(allyChatterTimer).TotalSeconds > 10 + 10 * chatterRandom Then
                    allyChatterTimer = Now
                    chatterRandom = rnd.NextDouble()
                    If Now.Subtract(droneChatterTimer).TotalSeconds > 5 Then
                        droneChatterTimer = Now
                        chance = rnd.NextDouble()
                        If chance < 0.3 Then
                            THelper.play3DSound(MainDirectory & "Sounds\woompf.wav", drone, False, 0.65, 150, False)
                        ElseIf chance < 0.6 Then
                            THelper.play3DSound(MainDirectory & "Sounds\removeTarget.wav", drone, False, 0.65, 150, False)
                        Else
                            THelper.play3DSound(MainDirectory & "Sounds\beeps.wav", drone, False, 0.65, 150, False)
                        End If
                    End If
                End If
            End If
        End Sub

        ''' <summary>
        ''' While exhaustPower is positive, backfire effects are triggered at both exhaust bones
        ''' every tick, scaled between 0.55 and 1.2; the nozzle effect is triggered 0.15 m below the
        ''' nozzles bone, rotated 90 degrees, at a scale of at least 1.5.
        ''' </summary>
        Private Sub updateExhaustFx()
            If exhaustPower > 0 Then
                THelper.ptfx_triggerOnEntity(drone, "veh_backfire", "core", drone.GetOffsetFromWorldCoords(THelper.getEntityBoneCoord(drone, "exhaust")), New Vector3(0, 0, 0), System.Math.Min(1.2, System.Math.Max(0.55, exhaustPower)), 1)
                THelper.ptfx_triggerOnEntity(drone, "veh_backfire", "core", drone.GetOffsetFromWorldCoords(THelper.getEntityBoneCoord(drone, "exhaust_2")), New Vector3(0, 0, 0), System.Math.Min(1.2, System.Math.Max(0.55, exhaustPower)), 1)
            ElseIf exhaustFx.Count > 0 Then
                For Each fxId As Integer In exhaustFx
                    THelper.ptfx_stop(fxId)
                Next
                exhaustFx.Clear()
            End If
            If nozzlePower > 0 Then
                THelper.ptfx_triggerOnEntity(drone, "veh_backfire", "core", drone.GetOffsetFromWorldCoords(THelper.getEntityBoneCoord(drone, "nozzles_r") + Vector3.WorldDown * 0.15F), New Vector3(90, 0, 0), 3 * System.Math.Max(0.5, nozzlePower), 1)
            End If
        End Sub

        ''' <summary>
        ''' Rebuilt about every 20 ticks from the shared nearbyPeds list; only peds whose room
        ''' matches the drone's own room are kept.
        ''' </summary>
        Private Sub updatePossibleTargets()
            If tickCounter Mod 100 = 0 Then
                possibleTargets.Clear()
                For Each aEnt As Entity In nearbyPeds
                    Try
                        If THelper.Exists(aEnt) AndAlso THelper.isPed(aEnt) AndAlso aEnt.IsOnScreen AndAlso Not THelper.entityIs(aEnt, pilot) AndAlso Not THelper.entityIs(aEnt, ent_vip) AndAlso Not aEnt.IsAttachedTo(drone) AndAlso THelper.getRoomOfEntity(drone) = THelper.getRoomOfEntity(aEnt) Then possibleTargets.Add(aEnt)
                    Catch
                    End Try
                Next
            End If
        End Sub

        '   flight while the player controls the drone
        Private Sub handleRemoteFlight()
            ' Turns the stamped controls into throttles and sets the drone's rotation and velocity
            ' directly each tick.
            Dim yawChange, rollTarget As Double
            Dim sideDir As Vector3
            Dim speedCoef As Double
            If bAIMode Then Return

            ' Forward throttle grows 0.0055 per tick below 0.35 and 0.0035 above, so from rest it
            ' takes about 64 ticks to reach 0.35 and about 186 more to reach 1; from reverse it
            ' recovers 0.0105 per tick.
            If Now.Subtract(timerMoveFwd).TotalMilliseconds < 200 Then
                If speedFwd < 1 Then
                    speedFwd += 0.0035
                    If speedFwd < 0.35 Then speedFwd += 0.002
                End If
                If speedFwd < 0 Then speedFwd += 0.005
            ElseIf Now.Subtract(timerMoveBwd).TotalMilliseconds < 200 Then
                ' Backward input lowers it 0.002 per tick down to -0.15, 0.007 per tick while
                ' positive and 0.017 per tick above 0.5, so slowing from full forward is quicker
                ' than speeding up.
                If speedFwd > -0.15 Then
                    speedFwd -= 0.002
                    If speedFwd > 0 Then
                        speedFwd -= 0.005
                        If speedFwd > 0.5 Then speedFwd -= 0.01
                    End If
                End If
            End If
            ' Exhaust and nozzle effects follow the forward and vertical throttle.
            exhaustPower = speedFwd * 2
            nozzlePower = speedUp
            ' Side input moves the throttle 0.025 per tick and banks 1 degree per tick up to 45;
            ' without it the bank decays 2% per tick and snaps to 0 below 0.1.
            If Now.Subtract(timerMoveLeft).TotalMilliseconds < 200 Then
                If speedSide < 1 Then speedSide += 0.025
                sideMoveTimer = Now
                If rollAngle < 45 Then rollAngle += 1
            ElseIf Now.Subtract(timerMoveRight).TotalMilliseconds < 200 Then
                If speedSide > -1 Then speedSide -= 0.025
                sideMoveTimer = Now
                If rollAngle > -45 Then rollAngle -= 1
            Else
                rollAngle *= 0.98
                If System.Math.Abs(rollAngle) < 0.1 Then rollAngle = 0
            End If
            ' Vertical throttle moves 0.025 per tick, reaching full in 40 ticks.
            If Now.Subtract(timerMoveUp).TotalMilliseconds < 200 Then
                If speedUp < 1 Then speedUp += 0.025
                upMoveTimer = Now
            ElseIf Now.Subtract(timerMoveDown).TotalMilliseconds < 200 Then
                If speedUp > -1 Then speedUp -= 0.025
                upMoveTimer = Now
            End If
            ' Braking shrinks every throttle 10% per tick and snaps it to 0 below 0.01.
            If Now.Subtract(timerBrake).TotalMilliseconds < 200 Then
                If System.Math.Abs(speedFwd) > 0.01 Then
                    speedFwd *= 0.9
                    If System.Math.Abs(speedFwd) < 0.01 Then speedFwd = 0
                End If
                If System.Math.Abs(speedUp) > 0.01 Then
                    speedUp *= 0.9
                    If System.Math.Abs(speedUp) < 0.01 Then speedUp = 0
                End If
                If System.Math.Abs(speedSide) > 0.01 Then
                    speedSide *= 0.9
                    If System.Math.Abs(speedSide) < 0.01 Then speedSide = 0
                End If
            End If
            yawChange = THelper.headingDiff(lastHeading, drone.Heading) * 10
            lastHeading = drone.Heading
            speedCoef = System.Math.Min(1.0F, drone.Velocity.Length() / 30.0F)
            rollTarget = rollAngle
            If rollTarget > 45 Then
                rollTarget = 45
            ElseIf rollTarget < -45 Then
                rollTarget = -45
            End If
            ' The drone's left axis with its vertical part removed.
            sideDir = Vector3.Normalize(drone.GetOffsetInWorldCoords(Vector3.RelativeLeft) - drone.Position)
            sideDir.Z = 0
            [Function].Call(CType(1028689870813569457UL, Hash), drone, 200.0)
            ' While looking behind, the last rotation and flight direction are held, so the drone
            ' keeps its course.
            If Not isLookingBehind() Then
                drone.Rotation = THelper.directionToRotation(flightDir, rollTarget)
                frozenRotation = drone.Rotation
                frozenFlightDir = flightDir
            Else
                drone.Rotation = frozenRotation
                flightDir = frozenFlightDir
            End If
            ' Velocity is set outright every tick: full forward throttle is 200 along flightDir,
            ' while strafing and climbing top out at 15. For speedFwd 0.5 and speedUp 0.2 that is
            ' 100 ahead plus 3 up.
            drone.Velocity = flightDir * 200.0F * CSng(speedFwd) + sideDir * 15.0F * CSng(speedSide) + Vector3.WorldUp * 15.0F * CSng(speedUp)
            ' Side and vertical throttles coast down 4% per tick once their controls have been
            ' idle for 200 ms, and snap to 0 below 0.1.
            If System.Math.Abs(speedSide) > 0 AndAlso Now.Subtract(sideMoveTimer).TotalMilliseconds > 200 Then
                speedSide *= 0.96
                If System.Math.Abs(speedSide) < 0.1 Then speedSide = 0
            End If
            If System.Math.Abs(speedUp) > 0 AndAlso Now.Subtract(upMoveTimer).TotalMilliseconds > 200 Then
                speedUp *= 0.96
                If System.Math.Abs(speedUp) < 0.1 Then speedUp = 0
            End If
            ' avoidCollisions runs after the velocity is set, so its throttle cuts take effect on
            ' the next tick.
            avoidCollisions()
            THelper.toggleControl(THelper.controls.INPUT_LOOK_BEHIND, False)
            THelper.toggleControl(THelper.controls.INPUT_VEH_LOOK_BEHIND, False)
            ' The drone camera updates last, after rotation and velocity.
            THelper.camTick(drone, 1)
        End Sub

        Public Sub toggleRemoteControl()
            ' Drones that can't be controlled are only ever put back into AI mode.
            If Not canBeControlled Then
                bAIMode = True
            Else
                ' The scan and loop sound stop and the drone camera is turned off on every switch.
                stopScan()
                stopLoopSound()
                bAIMode = Not bAIMode
                THelper.deactivateCam()
                ' Returning to AI restores the alpha of currentRCDrone and its check vehicles,
                ' puts the player back at the saved position, heading and wanted level, visible
                ' and vulnerable, and clears currentRCDrone so handleDroneControl picks again.
                If bAIMode AndAlso currentRCDrone IsNot Nothing Then
                    Try
                        currentRCDrone.drone.ResetAlpha()
                        For Each checkDrone As Vehicle In currentRCDrone.damageCheckDrones
                            Try
                                checkDrone.ResetAlpha()
                            Catch
                            End Try
                        Next
                    Catch
                    End Try
                    Game.Player.Character.Detach()
                    Game.Player.Character.Position = playerPosBeforeControl
                    Game.Player.Character.Heading = CSng(playerHeadingBeforeControl)
                    Game.Player.Character.IsVisible = True
                    Game.Player.Character.IsInvincible = False
                    Game.Player.WantedLevel = playerWantedBeforeControl
                    THelper.camForcedDir = Vector3.Zero
                    currentRCDrone = Nothing
                End If
                ' Entering control starts from zero throttle and zero AI speed.
                If Not bAIMode Then
                    THelper.play3DSound(MainDirectory & "Sounds\ok.wav", Game.Player.Character, False, 0.9, 150, False)
                    speedFwd = 0
                    speedSide = 0
                    speedUp = 0
                    aiSpeed = 0
                Else
                    THelper.play3DSound(MainDirectory & "Sounds\woompf.wav", Game.Player.Character, False, 0.9, 150, False)
                End If
            End If
        End Sub

        ''' <summary>
        ''' Map-only rays: ground within 1.5 m below stops descent, a hit 2 m ahead stops forward
        ''' throttle, and hits 1.5 m behind, left or right stop motion that way. Positive speedSide
        ''' means left, matching the sideDir used for velocity.
        ''' </summary>
        Private Sub avoidCollisions()
            Dim rayResult As RaycastResult = World.Raycast(drone.Position, drone.Position + Vector3.WorldDown * 1.5F, IntersectOptions.Map)
            If rayResult.DitHitAnything Then
                If speedUp < 0 Then speedUp = 0
            End If
            rayResult = World.Raycast(drone.Position, drone.GetOffsetInWorldCoords(Vector3.RelativeFront * 2.0F), IntersectOptions.Map)
            If rayResult.DitHitAnything Then
                If speedFwd > 0 Then speedFwd = 0
            End If
            rayResult = World.Raycast(drone.Position, drone.GetOffsetInWorldCoords(Vector3.RelativeBack * 1.5F), IntersectOptions.Map)
            If rayResult.DitHitAnything Then
                If speedFwd < 0 Then speedFwd = 0
            End If
            rayResult = World.Raycast(drone.Position, drone.GetOffsetInWorldCoords(Vector3.RelativeLeft * 1.5F), IntersectOptions.Map)
            If rayResult.DitHitAnything Then
                If speedSide > 0 Then speedSide = 0
            End If
            rayResult = World.Raycast(drone.Position, drone.GetOffsetInWorldCoords(Vector3.RelativeRight * 1.5F), IntersectOptions.Map)
            If rayResult.DitHitAnything Then
                If speedSide < 0 Then speedSide = 0
            End If
        End Sub

        ''' <summary>
        ''' Stops the scan sounds if a scan was running and the lightning effect if one was started;
        ''' calling it when nothing runs changes nothing.
        ''' </summary>
        Private Sub stopScan()
            If scanning Then
                scanning = False
                If scanStartSound IsNot Nothing Then
                    scanStartSound.stopPlay()
                    scanStartSound = Nothing
                End If
                If scanLoopSound IsNot Nothing Then
                    scanLoopSound.stopPlay()
                    scanLoopSound = Nothing
                End If
            End If
            If scanFx > -1 Then
                THelper.ptfx_stop(scanFx)
                scanFx = -1
            End If
        End Sub

        ''' <summary>
        ''' Records only the target and time; handleScan keeps drawing while calls arrive at least
        ''' every 200 ms.
        ''' </summary>
        Public Sub scan(ByVal eTarget As Entity)
            scanTarget = eTarget
            scanTimer = Now
        End Sub

        Private Sub handleScan()
            ' A scan lasts while scan() was called within 200 ms and its target still exists;
            ' otherwise everything is stopped.
            If Now.Subtract(scanTimer).TotalMilliseconds < 200 AndAlso THelper.Exists(scanTarget) Then
                drawScan(scanTarget.Position)
            Else
                stopScan()
            End If
        End Sub

        '   draws the scanning laser fan towards the position
        Private Sub drawScan(ByVal pPos As Vector3)
            ' Draws a fan of laser lines from the lens toward the target, with start and loop
            ' sounds and, seen from outside, a lightning effect.
            Dim lineAlpha As Short
            Dim flicker As Double
            Dim lineColor As Color
            Dim lineCounter As Short
            Dim dirToTarget, scanDir As Vector3
            Dim fanAngle, headingToTarget As Double
            Dim lightColor As Color
            Dim drawLight As Boolean
            Dim rayResult As RaycastResult
            Dim lensOffset, lensPos As Vector3

            ' A gap over 100 ms since the last draw marks a new session: if not already scanning,
            ' fresh start and loop sounds are played.
            If Now.Subtract(scanLastTick).TotalMilliseconds > 100 Then
                If Not scanning Then
                    scanning = True
                    If scanStartSound IsNot Nothing Then
                        scanStartSound.stopPlay()
                        scanStartSound = Nothing
                    End If
                    If scanLoopSound IsNot Nothing Then
                        scanLoopSound.stopPlay()
                        scanLoopSound = Nothing
                    End If
                    scanStartSound = THelper.play3DSound(MainDirectory & "Sounds\scan_start.wav", drone, False, 1, 150, False)
                    scanLoopSound = THelper.play3DSound(MainDirectory & "Sounds\scan_loop.wav", drone, True, 1, 150, False)
                End If
            End If
            scanLastTick = Now
            ' The aim point bobs with scanWave, from 1.5 m below the target at 0 to 0.5 m above at
            ' 1.
            pPos += Vector3.WorldUp * CSng(scanWave) * 2.0F + Vector3.WorldDown * 1.5F
            ' Lens offset in drone space, pulled 0.02 m further back when viewed from the mode-1
            ' remote camera.
            lensOffset = New Vector3(-0.28F, 1.03F, 0.165F)
            If Not bAIMode AndAlso camMode = 1 Then lensOffset += Vector3.RelativeBack * 0.02F
            lensPos = drone.GetOffsetInWorldCoords(lensOffset)
            dirToTarget = Vector3.Normalize(pPos - lensPos)
            headingToTarget = THelper.directionToHeading(dirToTarget)
            ' Fan half-width is 0.75 × distance in heading units, kept between 3 and 12; at 8 m it
            ' is 6.
            fanAngle = System.Math.Max(3, System.Math.Min(12, lensPos.DistanceTo(pPos) * 0.75))
            lineColor = Color.FromArgb(255, 200, 229, 237)
            lightColor = Color.FromArgb(255, 100, 180, 255)
            lineCounter = 0
            flicker = System.Math.Min(1, 0.35 + rnd.NextDouble())
            lineAlpha = 255
            drawLight = False
            ' The lightning effect shows only when the drone is seen from outside, in AI mode or
            ' in a third-person mode.
            If bAIMode OrElse camMode <> 1 Then
                If scanFx = -1 Then
                    scanFx = THelper.ptfx_startOnEntity(drone, "scr_adversary_wheel_lightning", "scr_bike_adversary", lensOffset, New Vector3(0, 0, 90), 0.35, 1)
                End If
            Else
                If scanFx > -1 Then
                    THelper.ptfx_stop(scanFx)
                    scanFx = -1
                End If
            End If
            ' Two rows, the second 0.35 higher at the target, each swept from -1 to 1 in 0.005
            ' steps.
            For rowIndex As Short = 0 To 1
                dirToTarget = Vector3.Normalize(pPos + Vector3.WorldUp * 0.35F * rowIndex - lensPos)
                For angleCoef As Double = -1 To 1 Step 0.005
                    scanDir = THelper.HeadingToDirection(headingToTarget + fanAngle * angleCoef)
                    scanDir.Z = dirToTarget.Z
                    ' Steps at the two edges and around the centre are raycast up to 50 m and
                    ' drawn solid to the hit point; every fifth of the other steps draws a faint
                    ' full-length line at alpha 35.
                    If angleCoef < -0.99 OrElse angleCoef > 0.99 OrElse (angleCoef > -0.01 AndAlso angleCoef < 0.01) Then
                        rayResult = World.Raycast(lensPos, lensPos + scanDir * 50.0F, IntersectOptions.Everything, drone)
                        If rayResult.DitHitAnything Then
                            If rayResult.DitHitEntity Then
                                ' Lights at hit points start only after the first inner step has
                                ' set drawLight, and flicker by the same factor as the lines.
                                If drawLight Then World.DrawLightWithRange(rayResult.HitCoords - dirToTarget * 0.025F, lightColor, 0.15F, CSng(50 * flicker))
                                THelper.draw3dLine(lensPos, rayResult.HitCoords + dirToTarget * 0.1F, lineColor.R, lineColor.G, lineColor.B, CShort(lineAlpha * flicker))
                            Else
                                If drawLight Then World.DrawLightWithRange(rayResult.HitCoords - dirToTarget * 0.1F, lightColor, 0.15F, CSng(50 * flicker))
                                THelper.draw3dLine(lensPos, rayResult.HitCoords, lineColor.R, lineColor.G, lineColor.B, CShort(lineAlpha * flicker))
                            End If
                        Else
                            THelper.draw3dLine(lensPos, lensPos + scanDir * 50.0F, lineColor.R, lineColor.G, lineColor.B, CShort(lineAlpha * flicker))
                        End If
                    Else
                        drawLight = True
                        lineCounter += 1
                        If lineCounter > 4 Then
                            lineCounter = 0
                            THelper.draw3dLine(lensPos, lensPos + scanDir * 50.0F, lineColor.R, lineColor.G, lineColor.B, CShort(35 * flicker))
                        End If
                    End If
                Next
            Next
            ' The bob moves 0.015 per call, so a full swing from 0 to 1 takes about 67 calls.
            scanWave += scanWaveDir * 0.015
            If scanWave > 1 Then
                scanWave = 1
                scanWaveDir = -1
            ElseIf scanWave < 0 Then
                scanWave = 0
                scanWaveDir = 1
            End If
        End Sub

        Private Sub drawLaserFan(ByVal pFrom As Vector3, ByVal pTo As Vector3, ByVal pR As Short, ByVal pG As Short, ByVal pB As Short, ByVal pAlpha As Double)
            Dim fade As Double
            Dim dir As Vector3 = Vector3.Normalize(pTo - pFrom)
            Dim dist As Double
            Dim heading As Double = THelper.directionToHeading(dir)
            dist = pFrom.DistanceTo(pTo)
            Dim lineDir As Vector3
            For angle As Double = -0.1 To 0.1 Step 0.02
                lineDir = THelper.HeadingToDirection(heading + angle)
                lineDir.Z = dir.Z
                fade = 1 - System.Math.Abs(angle) / 0.1
                THelper.draw3dLine(pFrom, pFrom + lineDir * CSng(dist), pR, pG, pB, CShort(pAlpha * fade))
            Next
        End Sub

        ''' <summary>
        ''' Applies a health change, adds spark effects on losses and starts the dying sequence at
        ''' zero; used by collisions, sampled damage, explosions and the invasion cancel.
        ''' </summary>
        Friend Sub changeHealth(ByVal pAmount As Double)
            Dim newHealth As Double = droneHealth + pAmount
            Dim fxType As Byte
            Dim emptyVector As Vector3
            ' Under remote control any loss of 1 or more gives a full red flash; smaller losses
            ' scale it, so a 0.4 loss gives 0.4.
            If Not bAIMode Then damageFlash = System.Math.Max(damageFlash, System.Math.Max(0, System.Math.Min(1, pAmount * -1 / 1)))
            If lastHealth > newHealth Then
                ' On a loss, a 75% chance adds one of five spark effects picked by rnd.Next(1, 6);
                ' once there are more than three, the oldest is stopped, keeping three.
                If rnd.NextDouble() < 0.75 Then
                    fxType = CByte(rnd.Next(1, 6))
                    If fxType = 1 Then
                        damageFx.Add(THelper.ptfx_startOnEntity(drone, "ent_amb_sparking_wires", "core", THelper.around3D(Vector3.Zero, 0.8), emptyVector, 1.5, 1))
                    ElseIf fxType = 2 Then
                        damageFx.Add(THelper.ptfx_startOnEntity(drone, "ent_brk_sparking_wires", "core", THelper.around3D(Vector3.Zero, 0.8), emptyVector, 1.5, 1))
                    ElseIf fxType = 3 Then
                        damageFx.Add(THelper.ptfx_startOnEntity(drone, "ent_ray_arm3_sparking_wires", "des_car_show_room", THelper.around3D(Vector3.Zero, 0.8), emptyVector, 1.5, 1))
                    ElseIf fxType = 4 Then
                        damageFx.Add(THelper.ptfx_startOnEntity(drone, "ent_ray_big_drill_start_sparks", "des_bigjobdrill", THelper.around3D(Vector3.Zero, 0.8), emptyVector, 1.5, 1))
                    ElseIf fxType = 5 Then
                        damageFx.Add(THelper.ptfx_startOnEntity(drone, "scr_fbi3_elec_sparks", "scr_fbi3", THelper.around3D(Vector3.Zero, 0.8), emptyVector, 1.5, 1))
                    End If
                    If damageFx.Count > 3 Then
                        THelper.ptfx_stop(damageFx(0))
                        damageFx.RemoveAt(0)
                    End If
                End If
            End If
            ' lastHealth follows droneHealth, so the next call compares against this result.
            droneHealth = newHealth
            lastHealth = droneHealth
            ' At zero or below, the vehicle's health values are forced negative on every call; the
            ' first such call starts dying with a small push, the crush effect and the death time.
            If droneHealth <= 0 Then
                drone.PetrolTankHealth = -100
                drone.Health = -100
                drone.EngineHealth = -100
                If Not dying Then
                    dying = True
                    drone.ApplyForce(Vector3.WorldUp * 1.0F, Vector3.WorldNorth + Vector3.WorldEast)
                    THelper.ptfx_startOnEntity(drone, "veh_sub_crush", "core", emptyVector, emptyVector, 1.5 + rnd.NextDouble() * 0.2, 1)
                    deathTime = Now
                End If
            End If
        End Sub

        ''' <summary>
        ''' Keeps the game vehicles in line with droneHealth, turns collisions, sampled health loss
        ''' and explosions into droneHealth loss, and finishes the dying sequence.
        ''' </summary>
        Private Sub handleDamage()
            Dim totalHealth, healthLoss As Double
            Dim explosionDamage As Double
            Dim emptyVector As Vector3
            If droneHealth > 0 Then
                ' Engine and tank states follow droneHealth bands: engine broken below 50, tank
                ' broken below 20, both restored to 1000 at 50 and above.
                If droneHealth < 50 Then
                    If drone.EngineHealth > 0 Then drone.EngineHealth = -100
                    If droneHealth < 20 Then
                        If drone.PetrolTankHealth > 0 Then drone.PetrolTankHealth = -100
                    End If
                Else
                    If drone.EngineHealth < 10 Then drone.EngineHealth = 1000
                    If drone.PetrolTankHealth < 10 Then drone.PetrolTankHealth = 1000
                End If
                ' The check vehicles are kept at full engine and tank health.
                For Each checkDrone As Vehicle In damageCheckDrones
                    Try
                        checkDrone.PetrolTankHealth = 1000
                        checkDrone.EngineHealth = 1000
                    Catch
                    End Try
                Next
                '   the damage state set above stays: tank below 20, engine below 50
                If droneHealth >= 20 Then drone.PetrolTankHealth = 1000
                If droneHealth >= 50 Then drone.EngineHealth = 1000
                ' Body health is reset each tick and the drone made invincible, so the game never
                ' destroys it before droneHealth reaches zero.
                drone.Health = 1000
                drone.IsInvincible = True
            End If
            ' Capsule checks across the front and rear, 1.85 m out and 2.5 m wide.
            checkCollision(drone.GetOffsetInWorldCoords(Vector3.RelativeFront * 1.85F + Vector3.RelativeLeft * 1.25F), drone.GetOffsetInWorldCoords(Vector3.RelativeFront * 1.85F + Vector3.RelativeRight * 1.25F))
            checkCollision(drone.GetOffsetInWorldCoords(Vector3.RelativeBack * 1.85F + Vector3.RelativeLeft * 1.25F), drone.GetOffsetInWorldCoords(Vector3.RelativeBack * 1.85F + Vector3.RelativeRight * 1.25F))
            ' About every 20 ticks the health of the drone and check vehicles is summed and
            ' compared with the last sum; live check vehicles are repaired back to 1000 so the
            ' next sample sees only new damage.
            If tickCounter Mod 100 = 0 Then
                totalHealth = 0
                For Each checkDrone As Vehicle In damageCheckDrones
                    Try
                        totalHealth += checkDrone.Health
                        If droneHealth > 0 Then
                            If Not checkDrone.IsAlive Then checkDrone.Repair()
                            checkDrone.Health = 1000
                        End If
                    Catch
                    End Try
                Next
                totalHealth += drone.Health
                healthLoss = lastTotalEntityHealth - totalHealth
                lastTotalEntityHealth = totalHealth
                ' A drop costs 0.2 droneHealth per point times the receive coefficient, so a
                ' 50-point drop in AI mode at coefficient 1 costs 10. If the 50 ms gate is closed,
                ' the sample still replaces the stored sum and its drop is not counted later.
                If Now.Subtract(damageCheckTimer).TotalMilliseconds > 50 Then
                    damageCheckTimer = Now
                    If healthLoss > 0 Then
                        If Not bAIMode Then
                            changeHealth(healthLoss * -0.2 * dronePlayerReceiveDamageCoef)
                        Else
                            changeHealth(healthLoss * -0.2 * droneAiReceiveDamageCoef)
                        End If
                    End If
                End If
            End If
            ' After an explosion has been counted, others are ignored for 2 s. Closer blasts weigh
            ' more: within 1.5 m ×1, 2.5 m ×0.5, 5 m ×0.35, otherwise within 10 m ×0.2, applied to
            ' a random loss of 20 to 30. A roll of 25 at 2 m costs 12.5 at coefficient 1.
            If Now.Subtract(explosionCheckTimer).TotalMilliseconds > 2000 Then
                If THelper.realExplosionInArea(drone.Position, 10) Then
                    explosionCheckTimer = Now
                    explosionDamage = 0.2
                    If THelper.realExplosionInArea(drone.Position, 1.5) Then
                        explosionDamage = 1
                    ElseIf THelper.realExplosionInArea(drone.Position, 2.5) Then
                        explosionDamage = 0.5
                    ElseIf THelper.realExplosionInArea(drone.Position, 5) Then
                        explosionDamage = 0.35
                    End If
                    If Not bAIMode Then
                        explosionDamage *= dronePlayerReceiveDamageCoef
                    Else
                        explosionDamage *= droneAiReceiveDamageCoef
                    End If
                    changeHealth(rnd.Next(20, 31) * -1 * explosionDamage)
                End If
            End If
            ' 1500 ms after the fatal hit the drone loses invincibility and regains gravity, its
            ' pilot is killed, it explodes, may lose its doors and is removed; until then it hangs
            ' without gravity with its tank broken.
            If dying Then
                If Now.Subtract(deathTime).TotalMilliseconds > 1500 Then
                    drone.IsInvincible = False
                    drone.HasGravity = True
                    pilot.Kill()
                    ent_tempTarget = Nothing
                    If Not bAIMode Then THelper.deactivateCam()
                    drone.Explode()
                    If rnd.NextDouble() < 0.5 Then drone.BreakDoor(VehicleDoor.BackLeftDoor)
                    If rnd.NextDouble() < 0.5 Then drone.BreakDoor(VehicleDoor.BackRightDoor)
                    THelper.ptfx_startOnEntity(drone, "veh_rotor_break", "core", emptyVector, emptyVector, 1.5 + rnd.NextDouble() * 0.2, 1)
                    remove()
                    Return
                End If
                drone.IsInvincible = False
                drone.HasGravity = False
                drone.PetrolTankHealth = -100
            End If
        End Sub

        ''' <summary>
        ''' Turns a capsule hit into damage, at most once per second of hits.
        ''' </summary>
        Private Sub checkCollision(ByVal pFrom As Vector3, ByVal pTo As Vector3)
            Dim damage As Double
            Dim rayResult As RaycastResult
            Dim headingA, headingB, targetHeading, droneHeading As Double
            ' The timer is stamped only on a hit, so checks run every tick until something is
            ' touched.
            If Now.Subtract(collisionTimer).TotalMilliseconds > 1000 Then
                rayResult = World.RaycastCapsule(pFrom, pTo, 0.2F, IntersectOptions.Everything, drone)
                damage = 0
                If rayResult.DitHitAnything Then
                    collisionTimer = Now
                    If rayResult.DitHitEntity Then
                        ' Hits on the drone's own vehicle, pilot, user or check vehicles are
                        ' ignored.
                        If THelper.entityIs(rayResult.HitEntity, drone) OrElse THelper.entityIs(rayResult.HitEntity, pilot) OrElse THelper.entityIs(rayResult.HitEntity, user) OrElse isDamageCheckDrone(rayResult.HitEntity) Then
                            Return
                        End If
                        ' Entity hits cost speed/200 × (360 - |heading difference|)/360; at speed
                        ' 40 with headings 90 apart that is 0.15, so 1.5 health.
                        targetHeading = THelper.directionToHeading(Vector3.Normalize(rayResult.HitEntity.Velocity))
                        droneHeading = THelper.directionToHeading(Vector3.Normalize(drone.Velocity))
                        headingA = targetHeading
                        headingB = droneHeading
                        damage = drone.Velocity.Length() / 200.0F * System.Math.Max(0, (360 - System.Math.Abs(headingA - headingB)) / 360)
                    Else
                        ' Map hits count only above speed 10; at 40 the factor is 0.2, so 2
                        ' health.
                        If drone.Velocity.Length() > 10.0F Then
                            damage = drone.Velocity.Length() / 200.0F
                        End If
                    End If
                End If
                ' The loss is 10 × the factor, capped at 10 health per hit.
                If damage > 0 Then changeHealth(-10 * System.Math.Min(1, damage))
            End If
        End Sub

        ''' <summary>
        ''' Plays the oldest queued voice at most every 1.5 s, stopping the previous one first.
        ''' </summary>
        Private Sub playVoiceQueue()
            If voiceQueue.Count > 0 Then
                If Now.Subtract(voiceTimer).TotalMilliseconds > 1500 Then
                    voiceTimer = Now
                    If voiceSound IsNot Nothing Then
                        Try
                            voiceSound.stopPlay()
                        Catch
                        End Try
                    End If
                    voiceSound = THelper.play3DSound(voiceQueue(0), drone, False, 0.65, 150, False)
                    voiceQueue.RemoveAt(0)
                End If
            End If
        End Sub

        ''' <summary>
        ''' Clears the last-damage records of the vip, the drone and its check vehicles, so later
        ''' damage checks only see new hits.
        ''' </summary>
        Public Sub clearAttackers()
            If THelper.Exists(ent_vip) Then THelper.clearEntityLastDamageEntity(ent_vip)
            THelper.clearEntityLastDamageEntity(drone)
            For Each checkDrone As Vehicle In damageCheckDrones
                THelper.clearEntityLastDamageEntity(checkDrone)
            Next
        End Sub

        '   AI: chooses the target of the drone
        Public Sub ai_findTargetTick()
            ' Chooses this drone's target in priority order: drones shooting at it or its vip,
            ' attackers of the vip, cops while the player vip is wanted, its own attackers, then
            ' the enemy, then any ped for killers; it also queues the target voice lines.
            Dim sortedPeds As List(Of Entity)
            Dim targetGone, vipExists As Boolean
            Dim closest As Entity
            Dim closestDist As Double
            Dim entDrone As TDrone
            Dim vipVehicle As Vehicle
            Dim vipDamagedDrone As Boolean
            Dim targetDrone As TDrone
            ' Dead or dying drones don't search.
            If droneHealth <= 0 Then Return

            ' At most one search every 200 ms, however often the queue reaches this drone.
            If Now.Subtract(findTargetTimer).TotalMilliseconds > 200 Then
                findTargetTimer = Now
                ' targetGone is set when the target died or a previously held target no longer
                ' exists.
                targetGone = (THelper.Exists(ent_tempTarget) AndAlso Not ent_tempTarget.IsAlive) OrElse (hadTarget AndAlso Not THelper.Exists(ent_tempTarget))
                ' A dead target, or a vehicle target with its tank broken, counts as a kill;
                ' killer drones then move on to the ped in the shared list nearest to where it
                ' fell.
                If THelper.Exists(ent_tempTarget) AndAlso (Not ent_tempTarget.IsAlive OrElse (THelper.isVehicle(ent_tempTarget) AndAlso CType(ent_tempTarget, Vehicle).PetrolTankHealth < 0)) Then
                    targetGone = True
                    killCount += 1
                    Dim lastTargetPos As Vector3 = ent_tempTarget.Position
                    ent_tempTarget = Nothing
                    If bKiller Then
                        closest = Nothing
                        closestDist = 1000
                        For Each aEnt As Entity In nearbyPeds
                            Try
                                If THelper.Exists(aEnt) AndAlso aEnt.Position.DistanceTo(lastTargetPos) < closestDist Then
                                    closest = aEnt
                                    closestDist = aEnt.Position.DistanceTo(lastTargetPos)
                                End If
                            Catch
                            End Try
                        Next
                        trySetTarget(closest)
                    End If
                End If

                '   helps other drones that are attacked
                For Each otherDrone As TDrone In oblivionDrones
                    Try
                        ' Another live drone that is shooting at this drone, its pilot or this
                        ' drone's vip becomes the target, overriding the current one; the first
                        ' match in list order wins and teams aren't compared.
                        If otherDrone IsNot Me AndAlso otherDrone.droneHealth > 0 AndAlso otherDrone.drone.IsAlive AndAlso otherDrone.wasShooting AndAlso (THelper.entityIs(otherDrone.ent_tempTarget, drone) OrElse THelper.entityIs(otherDrone.ent_tempTarget, pilot) OrElse THelper.entityIs(ent_vip, otherDrone.ent_tempTarget)) Then
                            ent_tempTarget = otherDrone.drone
                            targetIsDrone = True
                            Exit For
                        End If
                    Catch
                    End Try
                Next

                ' Within 500 ms of its last shot request the drone keeps its current target.
                If Now.Subtract(timerShooting).TotalMilliseconds < 500 Then
                    Return
                End If
                ' Allies search around the camera, nearest first; other drones use the list in the
                ' order it was built.
                If bAlly Then
                    updateNearbyPeds(GameplayCamera.Position)
                Else
                    updateNearbyPeds(drone.Position)
                End If
                sortedPeds = New List(Of Entity)
                sortedPeds.AddRange(nearbyPeds)
                If bAlly Then THelper.orderListByDistance(sortedPeds, GameplayCamera.Position, True)
                vipExists = THelper.Exists(ent_vip)
                ' A drone target that vanished clears the drone-target flag, which otherwise
                ' scales down bullet damage.
                If targetIsDrone AndAlso Not THelper.Exists(ent_tempTarget) Then targetIsDrone = False

                For Each aEnt As Entity In sortedPeds
                    Try
                        ' Candidates must exist, differ from the drone, vip and pilot, be alive
                        ' and be in line of sight of the pilot.
                        If THelper.Exists(aEnt) AndAlso aEnt.Handle <> drone.Handle AndAlso Not THelper.entityIs(aEnt, ent_vip) AndAlso Not THelper.entityIs(aEnt, pilot) AndAlso aEnt.IsAlive AndAlso THelper.hasEntClearLOSToEnt(pilot, aEnt, 17) Then
                            ' Skipped when more than 75 m from the drone, or when the drone or the
                            ' candidate is more than 100 m from the vip.
                            If aEnt.Position.DistanceTo(drone.Position) > 75 OrElse (THelper.Exists(ent_vip) AndAlso drone.Position.DistanceTo(ent_vip.Position) > 100) OrElse (THelper.Exists(ent_vip) AndAlso aEnt.Position.DistanceTo(ent_vip.Position) > 100) Then
                                Continue For
                            End If
                            ' Peds include other drones' pilots, which map to their drone here;
                            ' same-team and dead drones are skipped.
                            entDrone = getDroneByHandle(aEnt.Handle, Nothing)
                            If entDrone IsNot Nothing AndAlso (entDrone.team = team OrElse entDrone.droneHealth <= 0) Then
                                Continue For
                            End If
                            If isTargetTaken(aEnt, Me) Then
                                Continue For
                            End If
                            ' The vip's vehicle and anything attached to or carrying the vip are
                            ' never chosen.
                            If vipExists AndAlso THelper.Exists(CType(ent_vip, Ped).CurrentVehicle) AndAlso CType(ent_vip, Ped).CurrentVehicle.Handle = aEnt.Handle Then
                                Continue For
                            End If
                            If vipExists AndAlso (aEnt.IsAttachedTo(ent_vip) OrElse ent_vip.IsAttachedTo(aEnt)) Then
                                Continue For
                            End If
                            vipVehicle = Nothing
                            If THelper.isPed(ent_vip) Then vipVehicle = CType(ent_vip, Ped).CurrentVehicle
                            ' The first remaining candidate that damaged the vip or its vehicle,
                            ' is a cop while the player vip is wanted, or damaged the drone or a
                            ' check vehicle becomes the target.
                            If vipExists AndAlso (THelper.hasEntityBeenDamagedByEnt(ent_vip, aEnt, 1) OrElse (THelper.Exists(vipVehicle) AndAlso THelper.hasEntityBeenDamagedByEnt(vipVehicle, aEnt, 1))) Then
                                ent_tempTarget = aEnt
                                Exit For
                            End If
                            If vipExists AndAlso THelper.entityIs(ent_vip, Game.Player.Character) AndAlso playerWantedLevel > 0 AndAlso THelper.isCop(aEnt) Then
                                ent_tempTarget = aEnt
                                Exit For
                            End If
                            If THelper.hasEntityBeenDamagedByEnt(drone, aEnt, 1) Then
                                ent_tempTarget = aEnt
                                Exit For
                            End If
                            For Each checkDrone As Vehicle In damageCheckDrones
                                Try
                                    If THelper.hasEntityBeenDamagedByEnt(checkDrone, aEnt, 1) Then
                                        ent_tempTarget = aEnt
                                        Exit For
                                    End If
                                Catch
                                End Try
                            Next
                            ' The inner Exit For leaves only the check-vehicle loop, and this test
                            ' then ends the candidate loop. It also ends it after the first
                            ' filtered candidate when a target was already held, so a held target
                            ' is replaced only if that first candidate meets a rule.
                            If THelper.Exists(ent_tempTarget) Then
                                Exit For
                            End If
                        End If
                    Catch
                    End Try
                Next

                '   the vip hurt the drone
                If vipExists Then
                    ' Damage from the vip to the drone or a check vehicle clears the attacker
                    ' records and makes the drone angry, with the damage sound at most every 3 s;
                    ' 5 s after the last such hit the forgiven sound plays.
                    vipDamagedDrone = THelper.hasEntityBeenDamagedByEnt(drone, ent_vip, 1)
                    If Not vipDamagedDrone Then
                        For Each checkDrone As Vehicle In damageCheckDrones
                            Try
                                If THelper.hasEntityBeenDamagedByEnt(checkDrone, ent_vip, 1) Then
                                    vipDamagedDrone = True
                                    Exit For
                                End If
                            Catch
                            End Try
                        Next
                    End If
                    If vipDamagedDrone Then
                        clearAttackers()
                        vipAngry = True
                        vipAngryTimer = Now
                        If Now.Subtract(vipDamagedSoundTimer).TotalMilliseconds > 3000 Then
                            vipDamagedSoundTimer = Now
                            THelper.play3DSound(MainDirectory & "Sounds\damage.wav", drone, False, 0.9, 150, False)
                        End If
                    ElseIf vipAngry AndAlso Now.Subtract(vipAngryTimer).TotalMilliseconds > 5000 Then
                        vipAngry = False
                        THelper.play3DSound(MainDirectory & "Sounds\forgiven.wav", drone, False, 0.9, 150, False)
                    End If
                End If

                If THelper.Exists(ent_tempTarget) Then
                    ' A target that is a dead drone is dropped.
                    targetDrone = getDroneByHandle(ent_tempTarget.Handle, Nothing)
                    If targetDrone IsNot Nothing AndAlso targetDrone.droneHealth <= 0 Then
                        ent_tempTarget = Nothing
                        targetIsDrone = False
                    End If
                End If
                If THelper.Exists(ent_tempTarget) AndAlso (bKiller OrElse THelper.isCop(ent_tempTarget)) Then
                    [Function].Call(CType(17864695207840106278UL, Hash), drone, True)
                End If
                ' A dead enemy is forgotten; otherwise the enemy becomes the target when nothing
                ' else was chosen.
                If THelper.Exists(ent_enemy) AndAlso ent_enemy.IsDead Then ent_enemy = Nothing
                If Not THelper.Exists(ent_tempTarget) Then ent_tempTarget = ent_enemy
                ' Killers with nothing to do take the first ped in the shared list that
                ' trySetTarget accepts.
                If bKiller AndAlso Not THelper.Exists(ent_tempTarget) Then
                    For Each aEnt As Entity In nearbyPeds
                        Try
                            If trySetTarget(aEnt) Then
                                Exit For
                            End If
                        Catch
                        End Try
                    Next
                End If
                ' After more than four kills, the area-cleared sound plays when a target is gone
                ' with no new one, or five seconds after a target was lost.
                If (targetGone AndAlso Not THelper.Exists(ent_tempTarget)) OrElse (targetLostPending AndAlso Now.Subtract(targetLostTimer).TotalMilliseconds > 5000) Then
                    If killCount > 4 Then
                        clearedSound = THelper.play3DSound(MainDirectory & "Sounds\Drone area cleared sound.wav", drone, False, 0.65, 150, False)
                        killCount = 0
                    End If
                    targetLostPending = False
                End If
                ' On a new target: a 50% chance of the fire-mode voice at most every 20 s, the
                ' new-target alert for anything but another drone-model vehicle, and the injured
                ' voice when both gun doors are broken.
                If THelper.Exists(ent_tempTarget) AndAlso Not THelper.entityIs(ent_tempTarget, previousTarget) Then
                    If Now.Subtract(alertVoiceTimer).TotalSeconds > 20 Then
                        alertVoiceTimer = Now
                        If rnd.NextDouble() >= 0.5 Then
                            voiceQueue.Add(MainDirectory & "Sounds\Drone alert-fire mode2.wav")
                        End If
                    End If
                    If ent_tempTarget.Model.Hash <> droneModel.Hash Then
                        newTargetAlert = True
                        newTargetTimer = Now
                    End If
                    If drone.IsDoorBroken(VehicleDoor.BackLeftDoor) AndAlso drone.IsDoorBroken(VehicleDoor.BackRightDoor) Then
                        If Now.Subtract(injuredVoiceTimer).TotalSeconds > 9 Then
                            injuredVoiceTimer = Now
                            voiceQueue.Add(MainDirectory & "Sounds\Drone injured down.wav")
                        End If
                    End If
                End If
                previousTarget = ent_tempTarget
                ' Losing a target without gaining a new one starts the 5 s lost timer.
                If hadTarget AndAlso Not THelper.Exists(ent_tempTarget) Then
                    targetLostTimer = Now
                    targetLostPending = True
                    hadTarget = False
                End If
            End If
        End Sub

        ''' <summary>
        ''' Applies the search filters except distance and damage history and takes the entity as
        ''' target when they pass; returns whether it did.
        ''' </summary>
        Private Function trySetTarget(ByVal pEnt As Entity) As Boolean
            Dim entDrone As TDrone
            If THelper.Exists(pEnt) AndAlso pEnt.Handle <> drone.Handle AndAlso Not THelper.entityIs(pEnt, ent_vip) AndAlso pEnt.IsAlive AndAlso THelper.hasEntClearLOSToEnt(pilot, pEnt, 17) Then
                entDrone = getDroneByHandle(pEnt.Handle, Nothing)
                If entDrone IsNot Nothing AndAlso entDrone.team = team Then
                    Return False
                ElseIf isTargetTaken(pEnt, Me) Then
                    Return False
                ElseIf THelper.Exists(ent_vip) AndAlso THelper.Exists(CType(ent_vip, Ped).CurrentVehicle) AndAlso CType(ent_vip, Ped).CurrentVehicle.Handle = pEnt.Handle Then
                    Return False
                ElseIf THelper.Exists(ent_vip) AndAlso (pEnt.IsAttachedTo(ent_vip) OrElse ent_vip.IsAttachedTo(pEnt)) Then
                    Return False
                Else
                    ent_tempTarget = pEnt
                    Return True
                End If
            Else
                Return False
            End If
        End Function

        '   opens the weapon doors
        Private Sub openWeapons()
            ' Stamping the timer keeps the doors open for 2 s through handleWeapons; closed doors
            ' are opened and the weapons-on sound plays once per opening.
            doorsOpenTimer = Now
            If Not drone.IsDoorOpen(VehicleDoor.BackLeftDoor) Then
                drone.OpenDoor(VehicleDoor.BackLeftDoor, False, False)
                [Function].Call(CType(11937183589473234760UL, Hash), drone, 2, False)
            End If
            If Not drone.IsDoorOpen(VehicleDoor.BackRightDoor) Then
                drone.OpenDoor(VehicleDoor.BackRightDoor, False, False)
                [Function].Call(CType(11937183589473234760UL, Hash), drone, 3, False)
            End If
            If weaponsClosed Then
                weaponsClosed = False
                THelper.play3DSound(MainDirectory & "Sounds\weaponsOn.wav", drone, False, 1, 150, False)
            End If
        End Sub

        '   AI: scans and aims at the current target
        Private Sub handleAiAttack()
            ' Runs the AI attack sequence: alert and pre-scan on a new target, then aiming and
            ' shooting.
            Dim emptyVector As Vector3
            Dim targetDir, aimTarget As Vector3
            Dim targetSpeed As Double
            Dim targetVehicle As Vehicle
            Dim dirDiff As Vector3
            Dim vipInLine As Boolean
            ' For 500 ms after a new target the doors open and the pre-scan is re-armed every
            ' tick; the alert ends itself once the window passes.
            If newTargetAlert Then
                newTargetAlert = Now.Subtract(newTargetTimer).TotalMilliseconds < 500
                openWeapons()
                hadTarget = True
                preScanning = True
                preScanTimer = Now
                preScanFirst = True
            ElseIf preScanning Then
                ' The first scan waits until the target is within 30 m, pushing the timer forward
                ' meanwhile; from then the scan runs for 2 s, and a vanished target ends the
                ' pre-scan.
                If THelper.Exists(ent_tempTarget) Then
                    If Not preScanFirst OrElse drone.Position.DistanceTo(ent_tempTarget.Position) < 30 Then
                        preScanning = Now.Subtract(preScanTimer).TotalMilliseconds < 2000
                        scan(ent_tempTarget)
                        preScanFirst = False
                    Else
                        preScanTimer = Now
                    End If
                Else
                    preScanning = False
                End If
            Else
                ' A scan left running is stopped 300 ms after its last draw.
                If scanning AndAlso Now.Subtract(scanLastTick).TotalMilliseconds > 300 Then stopScan()
                If THelper.Exists(ent_tempTarget) Then
                    idleChatterTimer = Now
                    allyChatterTimer = Now
                    ' Having a target silences the area-cleared sound and holds off idle chatter.
                    If clearedSound IsNot Nothing Then
                        clearedSound.stopPlay()
                        clearedSound = Nothing
                    End If
                    ' Peds are aimed at bone 24817 and other entities at their position; a target
                    ' in or being a vehicle gets a lead of 0.15 × its velocity, jittered by 0.2.
                    targetVehicle = Nothing
                    aimTarget = ent_tempTarget.Position
                    If THelper.isVehicle(ent_tempTarget) Then
                        targetVehicle = CType(ent_tempTarget, Vehicle)
                    ElseIf THelper.isPed(ent_tempTarget) Then
                        targetVehicle = CType(ent_tempTarget, Ped).CurrentVehicle
                        aimTarget = THelper.getPedBonePos(ent_tempTarget, 24817, emptyVector)
                    End If
                    If THelper.Exists(targetVehicle) Then
                        aimTarget = aimTarget + targetVehicle.Velocity.Around(0.2F) * 0.15F
                    End If
                    targetDir = THelper.RotationToDirection(ent_tempTarget.Rotation)
                    targetSpeed = ent_tempTarget.Velocity.Length()
                    ' aimPos is first pulled to within 5 m of the aim point, then moved aimLerp of
                    ' the way: with aimLerp 0.5 and a 4 m gap it moves 2 m.
                    If aimPos.DistanceTo(aimTarget) > 5 Then aimPos = aimTarget - Vector3.Normalize(aimTarget - aimPos) * 5.0F
                    aimPos += (aimTarget - aimPos) * CSng(aimLerp)
                    ' aimLerp grows 0.01 per tick up to 1, and drops by 0.1, to no less than 0.1,
                    ' while the target turns or changes speed beyond the thresholds, so steady
                    ' targets are tracked tightly.
                    If aimLerp < 1 Then aimLerp += 0.01
                    If (targetDir - targetDirSmooth).Length() > 0.02 OrElse System.Math.Abs(targetSpeedSmooth - targetSpeed) > 0.3 Then
                        If aimLerp > 0.1 Then
                            aimLerp -= 0.1
                        Else
                            aimLerp = 0.1
                        End If
                    End If
                    targetDirSmooth += (targetDir - targetDirSmooth) * 0.15F
                    targetSpeedSmooth += (targetSpeed - targetSpeedSmooth) * 0.5
                    ' Fires only within 50 m and when the target is within about 14 degrees of the
                    ' facing (difference under 0.25), and holds fire if the vip is within about 17
                    ' degrees (under 0.3); shots go to aimPos jittered by 0.25.
                    If ent_tempTarget.Position.DistanceTo(drone.Position) < 50 Then
                        dirDiff = Vector3.Normalize(ent_tempTarget.Position - drone.Position) - THelper.RotationToDirection(drone.Rotation)
                        If dirDiff.Length() < 0.25 Then
                            vipInLine = False
                            If THelper.Exists(ent_vip) Then
                                dirDiff = Vector3.Normalize(ent_vip.Position - drone.Position) - THelper.RotationToDirection(drone.Rotation)
                                If dirDiff.Length() < 0.3 Then vipInLine = True
                            End If
                            If Not vipInLine Then shootAt(THelper.around3D(aimPos, 0.25))
                        End If
                    End If
                End If
            End If
        End Sub

        ''' <summary>
        ''' Requests fire toward pos; handleWeapons does the actual firing.
        ''' </summary>
        Public Sub shootAt(ByVal pos As Vector3)
            If bAvoidNextShootCalls Then Return

            ' handleWeapons shoots toward drone.Position + shootDir × shootDist, and fireBullet
            ' normalizes the direction from each muzzle, so this point mainly sets the aim
            ' direction.
            shootDir = pos - drone.Position
            If bAIMode Then
                shootDist = pos.DistanceTo(drone.Position) * 0.5
            Else
                shootDist = pos.DistanceTo(drone.Position)
            End If
            ' Shots are credited to the player during remote control and to the pilot otherwise.
            If Not bAIMode Then
                user = Game.Player.Character
            Else
                user = pilot
            End If
            ' With marked targets, the first call starts a volley for handleTargetsShooting and,
            ' in remote control, blocks further calls until attack is released; without marks it
            ' stamps timerShooting, which keeps handleWeapons firing for 200 ms.
            If targetsSet.Count > 0 Then
                If Not shootingTargets Then
                    shootingTargets = True
                    targetsShotTimer = Now
                    bAvoidNextShootCalls = Not bAIMode
                    newTargetShot = True
                End If
            Else
                timerShooting = Now
            End If
        End Sub

        '   shoots the marked targets one by one
        Private Sub handleTargetsShooting()
            ' Works through the marked targets one every 250 ms, aiming at the first and
            ' disintegrating it once it has been hit hard enough.
            Dim hitOk As Boolean
            Dim rayResult As RaycastResult
            If shootingTargets Then
                If Now.Subtract(targetsShotTimer).TotalMilliseconds > 250 AndAlso targetsSet.Count > 0 Then
                    targetsShotTimer = Now
                    ' A target is finished when dead or, unless it is the player, below 250
                    ' health; a hit is confirmed by damage from the pilot or user to the ped or
                    ' its vehicle, or else by a ray from 2 m ahead of the drone reaching any
                    ' entity.
                    If THelper.Exists(targetsSet(0)) AndAlso (Not targetsSet(0).IsAlive OrElse (targetsSet(0).Health < 250 AndAlso Not THelper.entityIs(targetsSet(0), Game.Player.Character))) Then
                        hitOk = THelper.hasEntityBeenDamagedByEnt(targetsSet(0), pilot, 1) OrElse THelper.hasEntityBeenDamagedByEnt(targetsSet(0), user, 1) OrElse THelper.hasEntityBeenDamagedByEnt(targetsSet(0).CurrentVehicle, pilot, 1) OrElse THelper.hasEntityBeenDamagedByEnt(targetsSet(0).CurrentVehicle, user, 1)
                        If Not hitOk Then
                            rayResult = World.Raycast(drone.GetOffsetInWorldCoords(Vector3.RelativeFront * 2.0F), targetsSet(0).Position, IntersectOptions.Everything)
                            hitOk = rayResult.DitHitEntity
                        End If
                        If hitOk Then disintegrate(targetsSet(0))
                    End If
                    ' The head is dropped each step whether or not it was finished, so a target
                    ' still healthy after 250 ms leaves the list without being disintegrated.
                    targetsSet.RemoveAt(0)
                    newTargetShot = True
                End If
                If targetsSet.Count > 0 Then
                    ' A new head restarts the volley sound, unless disabled, and clears its
                    ' attacker record, so the next confirmation counts only this volley.
                    If newTargetShot Then
                        newTargetShot = False
                        If targetsSound IsNot Nothing Then
                            targetsSound.stopPlay()
                            targetsSound = Nothing
                        End If
                        If Not bDisableShootSound Then targetsSound = THelper.play3DSound(MainDirectory & "Sounds\shootTargets.wav", drone, False, 0.65, 150, False)
                        THelper.clearEntityLastDamageEntity(targetsSet(0))
                    End If
                    ' Aiming at the head also stamps timerShooting, keeping the guns firing.
                    aimAtFirstTarget()
                Else
                    shootingTargets = False
                End If
            End If
        End Sub

        ''' <summary>
        ''' Points shootDir at the first target's Spine2 bone as a unit vector; shootDist then sets
        ''' how far along it the aim point lies.
        ''' </summary>
        Private Sub aimAtFirstTarget()
            Dim firstTarget As Ped = targetsSet(0)
            shootDir = Vector3.Normalize(firstTarget.GetBoneCoord(Bone.SKEL_Spine2) - drone.Position)
            timerShooting = Now
        End Sub

        ''' <summary>
        ''' Removes particle effects within 5 m, triggers sparks, debris and blood, burns three
        ''' decals on the ground below, then hides, freezes and kills the ped with collision off; a
        ''' ped in a vehicle also sets off a car explosion. The player is flagged for onTick to
        ''' restore; other peds go to MarkAsNoLongerNeeded.
        ''' </summary>
        Private Sub disintegrate(ByVal pPed As Ped)
            Dim pedPos As Vector3 = pPed.Position
            [Function].Call(Hash.REMOVE_PARTICLE_FX_IN_RANGE, pedPos.X, pedPos.Y, pedPos.Z, 5.0)
            THelper.ptfx_triggerOnEntity(pPed, "ent_brk_sparking_wires_sp", "core", Vector3.RelativeTop * 0.5F, Vector3.Zero, 1, 1)
            THelper.ptfx_triggerOnEntity(pPed, "ent_brk_sparking_wires_sp", "core", Vector3.Zero, Vector3.Zero, 2, 1)
            THelper.ptfx_setAlpha(-1, 10)
            THelper.ptfx_triggerOnEntity(pPed, "ent_brk_cactus", "core", Vector3.Zero, Vector3.Zero, 1, 1)
            THelper.ptfx_triggerOnEntity(pPed, "ent_ray_pro1_concrete_impacts", "des_vaultdoor", Vector3.RelativeBottom * 0.5F, Vector3.Zero, 1, 1)
            THelper.ptfx_triggerOnEntity(pPed, "ent_ray_pro1_concrete_impacts", "des_vaultdoor", Vector3.RelativeTop * 0.5F, Vector3.Zero, 1, 1)
            THelper.ptfx_triggerOnEntity(pPed, "bang_blood", "core", Vector3.RelativeBottom * 0.5F, Vector3.Zero, 3, 1)
            THelper.ptfx_setAlpha(-1, 10)
            THelper.addDecal(THelper.getGroundPos(pPed.Position + Vector3.WorldUp * 1.5F), THelper.TDecalTypes.burn1, 2, 2, 20, 1, 0.1, 0.1, 0.1)
            THelper.addDecal(THelper.getGroundPos(pPed.Position + Vector3.WorldUp * 1.5F), THelper.TDecalTypes.burn2, 2, 2, 20, 1, 0.1, 0.1, 0.1)
            THelper.addDecal(THelper.getGroundPos(pPed.Position + Vector3.WorldUp * 1.5F), THelper.TDecalTypes.burn3, 2, 2, 20, 1, 0.1, 0.1, 0.1)
            pPed.IsVisible = False
            pPed.FreezePosition = True
            THelper.setCollision(pPed, False, True)
            If THelper.Exists(pPed.CurrentVehicle) Then World.AddExplosion(pPed.Position, ExplosionType.Car, 1.0F, 0.0F)
            pPed.Kill()
            If pPed.Handle = Game.Player.Character.Handle Then
                playerDisintegrated = True
            Else
                THelper.MarkAsNoLongerNeeded(pPed, 3000)
            End If
        End Sub

        '   weapon doors, bursts and shots
        Private Sub handleWeapons()
            ' Doors are held open for 2 s after the last stamp, then closed once with the
            ' weapons-off sound.
            If Now.Subtract(doorsOpenTimer).TotalMilliseconds < 2000 Then
                [Function].Call(CType(17491875687605866443UL, Hash), drone, 2, 0, 1.0)
                [Function].Call(CType(17491875687605866443UL, Hash), drone, 3, 0, 1.0)
                doorsOpen = True
            ElseIf doorsOpen Then
                doorsOpen = False
                drone.CloseDoor(VehicleDoor.BackLeftDoor, False)
                drone.CloseDoor(VehicleDoor.BackRightDoor, False)
                If Not weaponsClosed Then
                    weaponsClosed = True
                    THelper.play3DSound(MainDirectory & "Sounds\weaponsOff.wav", drone, False, 0.65, 150, False)
                End If
            End If
            tickBullets()
            ' Fires while the last shot request is under 200 ms old, and each firing tick restamps
            ' the door timer.
            If Now.Subtract(timerShooting).TotalMilliseconds < 200 Then
                doorsOpenTimer = Now
                ' In AI mode a burst ends when burstTimer passes 3 s, followed by a 1.5 s pause.
                ' burstTimer restarts with the pause, so after a first 3 s burst of continuous
                ' fire the later bursts last 1.5 s. With both doors broken no shots are fired.
                If bAIMode AndAlso Now.Subtract(burstPauseTimer).TotalMilliseconds < 1500 Then
                    Return
                End If
                If (bAIMode AndAlso Now.Subtract(burstTimer).TotalMilliseconds > 3000) OrElse (drone.IsDoorBroken(VehicleDoor.BackLeftDoor) AndAlso drone.IsDoorBroken(VehicleDoor.BackRightDoor)) Then
                    burstPauseTimer = Now
                    burstTimer = Now
                    wasShooting = False
                    stopLoopSound()
                    Return
                End If
                If Not wasShooting Then wasShooting = True
                openWeapons()
                If Now.Subtract(shotDelayTimer).TotalMilliseconds < 125 Then
                    Return
                End If
                ' At most one shot every 85 ms, each playing the shot sounds.
                If Now.Subtract(shotTimer).TotalMilliseconds > 85 Then
                    shotTimer = Now
                    If Not bDisableShootSound Then THelper.play3DSound(MainDirectory & "Sounds\singleShot.wav", drone, False, 0.45, 150, False)
                    playShotSound("Pimp_Gunshot_Mic", "CAR_STEAL_2_SOUNDSET")
                    ' Gun pairs alternate: when gunSide is 1 the pair behind the back-left door
                    ' fires, otherwise the pair behind the back-right door; during a marked-target
                    ' volley both pairs fire every shot, and a broken door silences its pair.
                    Dim firstGunSide As Boolean = gunSide = 1
                    If firstGunSide OrElse shootingTargets Then
                        gunSide = 2
                        If Not drone.IsDoorBroken(VehicleDoor.BackLeftDoor) Then
                            fireWeapon1d(drone.Position + shootDir * CSng(shootDist))
                            fireWeapon1b(drone.Position + shootDir * CSng(shootDist))
                        End If
                    End If
                    If Not firstGunSide OrElse shootingTargets Then
                        gunSide = 1
                        If Not drone.IsDoorBroken(VehicleDoor.BackRightDoor) Then
                            fireWeapon1a(drone.Position + shootDir * CSng(shootDist))
                            fireWeapon1c(drone.Position + shootDir * CSng(shootDist))
                        End If
                    End If
                    ' A central bullet goes out with every shot.
                    fireBullet(Vector3.RelativeFront * 2.0F, drone.Position + shootDir * CSng(shootDist), True)
                    ' Restamping alertVoiceTimer holds the fire-mode voice off while shooting.
                    alertVoiceTimer = Now
                End If
            Else
                stopLoopSound()
                burstTimer = Now
                wasShooting = False
            End If
            ' The shot sound id is released 100 ms after the last play.
            If shotSoundPlaying AndAlso Now.Subtract(shotSoundTimer).TotalMilliseconds > 100 Then
                shotSoundPlaying = False
                If shotSoundId > 0 Then THelper.releaseSoundID(shotSoundId, True, False)
            End If
        End Sub

        ''' <summary>
        ''' Converts the named gun bone to a drone-local offset; fireBullet then forces its forward
        ''' component to 1.55.
        ''' </summary>
        Private Sub fireWeapon1d(ByVal pTarget As Vector3)
            Dim gunOffset As Vector3 = drone.GetOffsetFromWorldCoords(THelper.getEntityBoneCoord(drone, "weapon_1d"))
            fireBullet(gunOffset, pTarget, False)
        End Sub

        Private Sub fireWeapon1b(ByVal pTarget As Vector3)
            Dim gunOffset As Vector3 = drone.GetOffsetFromWorldCoords(THelper.getEntityBoneCoord(drone, "weapon_1b"))
            fireBullet(gunOffset, pTarget, False)
        End Sub

        Private Sub fireWeapon1a(ByVal pTarget As Vector3)
            Dim gunOffset As Vector3 = drone.GetOffsetFromWorldCoords(THelper.getEntityBoneCoord(drone, "weapon_1a"))
            fireBullet(gunOffset, pTarget, False)
        End Sub

        Private Sub fireWeapon1c(ByVal pTarget As Vector3)
            Dim gunOffset As Vector3 = drone.GetOffsetFromWorldCoords(THelper.getEntityBoneCoord(drone, "weapon_1c"))
            fireBullet(gunOffset, pTarget, False)
        End Sub

        ''' <summary>
        ''' The sound id is fetched once and reused for every shot.
        ''' </summary>
        Private Sub playShotSound(ByVal pSoundName As String, ByVal pSoundSet As String)
            If shotSoundId = -1 Then THelper.getSoundID(shotSoundId)
            THelper.playSoundFromEntity(shotSoundId, pSoundName, drone, pSoundSet)
            shotSoundPlaying = True
            shotSoundTimer = Now
        End Sub

        Private Sub stopLoopSound()
            If loopSound IsNot Nothing Then
                loopSound.stopPlay()
                loopSound = Nothing
            End If
        End Sub

        ''' <summary>
        ''' Backwards because a bullet removes itself from the list when it expires.
        ''' </summary>
        Private Sub tickBullets()
            For i As Integer = bullets.Count - 1 To 0 Step -1
                bullets(i).tick()
            Next
        End Sub

        Private Sub fireBullet(ByVal pOffset As Vector3, ByVal pTarget As Vector3, Optional ByVal pCentral As Boolean = False)
            Try
                ' Every muzzle, the central one included, fires from 1.55 forward of the drone
                ' centre.
                pOffset.Y = 1.55F
                ' The target point is jittered by 0.5.
                pTarget = THelper.around3D(pTarget, 0.5)
                Dim damage As Double
                Dim bulletDir As Vector3
                Dim localOffset As Vector3 = pOffset
                Dim worldPos As Vector3 = drone.GetOffsetInWorldCoords(localOffset)
                bulletDir = Vector3.Normalize(pTarget - worldPos)
                ' Damage is 25 without a target. Against the player it is 1.5% of max health, or 3
                ' when max health is under 500; against others it is 10% of max health, cut to 15%
                ' of that for drone targets. A 200-health ped takes 20 and a 1000-health player
                ' takes 15.
                damage = 25
                Dim rayResult As RaycastResult
                Dim aBullet As TBullet
                If THelper.Exists(ent_tempTarget) Then
                    If ent_tempTarget.Handle = Game.Player.Character.Handle Then
                        damage = Game.Player.Character.MaxHealth * 0.015
                        If Game.Player.Character.MaxHealth < 500 Then damage = 3
                    Else
                        damage = ent_tempTarget.MaxHealth * 0.1
                        If targetIsDrone Then damage *= 0.15
                    End If
                End If
                If Not bAIMode Then
                    damage *= dronePlayerCauseDamageCoef
                Else
                    damage *= droneAiCauseDamageCoef
                End If
                ' Side guns use bulletWeapon, show a muzzle flash 0.07 below the muzzle and, in
                ' remote control, a visible trail; the central bullet uses bulletWeaponCentral
                ' only.
                If Not pCentral Then
                    THelper.fireSingleBullet(worldPos, worldPos + bulletDir * 100.0F, user, CInt(damage), 1000, bulletWeapon, True, True, True, True)
                    If Not bAIMode Then aBullet = New TBullet(worldPos, bulletDir, Me)
                    THelper.ptfx_triggerOnEntity(drone, "muz_valkyrie_turret", "veh_mounted_turrets_heli", localOffset + New Vector3(0, 0, -0.07F), New Vector3(0, 0, 0), 2, 1)
                Else
                    THelper.fireSingleBullet(worldPos, worldPos + bulletDir * 100.0F, user, CInt(damage), 1000, bulletWeaponCentral, True, True, True, True)
                End If
                ' A light flashes 0.2 above wherever a ray along the bullet path hits within 100.
                rayResult = World.Raycast(worldPos + bulletDir * 2.0F, worldPos + bulletDir * 100.0F, IntersectOptions.Everything, drone)
                If rayResult.DitHitAnything Then World.DrawLightWithRange(rayResult.HitCoords + Vector3.WorldUp * 0.2F, Color.White, 3.0F, 50.0F)
            Catch
            End Try
        End Sub

        '   AI: flight towards the target, the vip or in formation
        Private Sub handleAiFlight()
            ' Chooses a goal around the followed entity or in formation, steers toward it around
            ' obstacles and the ground, and sets the velocity; with nothing to follow, the pilot
            ' wanders near the player.
            Dim targetPos As Vector3
            Dim followEnt As Entity
            Dim awayDir As Vector3
            Dim droneIndex As Integer
            Dim prevDrone As TDrone
            Dim distToTarget, speedCoef As Double
            Dim groundAvoid, groundAhead As Vector3
            Dim headingOffset, targetHeading As Double
            Dim rayResult As RaycastResult
            Dim rayEnd, rayStart As Vector3
            If dying Then Return

            ' Exhaust strength follows speed, full at 50.
            exhaustPower = System.Math.Min(1.0F, drone.Velocity.Length() / 50.0F)
            followEnt = Nothing
            targetPos = drone.Position
            ' Follow order is current target, then vip, then enemy. A target over 150 away, or any
            ' target while the drone is over 100 from its vip, is dropped unless it is the enemy.
            If THelper.Exists(ent_tempTarget) Then
                If ent_tempTarget.Position.DistanceTo(drone.Position) > 150 OrElse (THelper.Exists(ent_vip) AndAlso drone.Position.DistanceTo(ent_vip.Position) > 100) Then
                    If Not THelper.entityIs(ent_tempTarget, ent_enemy) Then ent_tempTarget = Nothing
                End If
                followEnt = ent_tempTarget
            ElseIf THelper.Exists(ent_vip) Then
                followEnt = ent_vip
            ElseIf THelper.Exists(ent_enemy) Then
                followEnt = ent_enemy
            End If
            followedEntity = followEnt
            If THelper.Exists(followEnt) Then
                ' The goal is 10 from the followed entity on the drone's side and 1 above it, with
                ' the vertical part of the direction clamped to ±0.2; while orbiting, the side
                ' comes from orbitHeading plus the orbit angle, with speed set to 0.5 and the turn
                ' rate to 5 for the next turn.
                awayDir = Vector3.Normalize(drone.Position - followEnt.Position)
                awayDir.Z = CSng(System.Math.Max(-0.2, System.Math.Min(0.2, awayDir.Z)))
                If orbitAngle = 0 Then
                    orbitHeading = THelper.directionToHeading(awayDir)
                Else
                    awayDir = THelper.HeadingToDirection(orbitHeading + orbitAngle * orbitDir)
                    aiSpeed = 0.5
                    turnSpeed = 5
                End If
                targetPos = followEnt.Position + Vector3.WorldUp + awayDir * 10.0F
                ' Drones after the first look back through oblivionDrones for the nearest earlier
                ' drone of the same team following the same entity.
                droneIndex = oblivionDrones.IndexOf(Me)
                If droneIndex > 0 Then
                    '   looks for the previous drone following the same entity to keep a formation
                    prevDrone = Nothing
                    While prevDrone Is Nothing AndAlso droneIndex > 0
                        droneIndex -= 1
                        prevDrone = oblivionDrones(droneIndex)
                        If Not (prevDrone.team = team AndAlso THelper.entityIs(prevDrone.followedEntity, followedEntity)) Then prevDrone = Nothing
                    End While
                    If prevDrone IsNot Nothing AndAlso THelper.Exists(prevDrone.drone) Then
                        ' This drone takes the slot after the previous one's: 0 to 1 (4 left, 3
                        ' up), 1 to 2 (8 right), 2 back to 0 with 5 more distance, relative to the
                        ' previous drone's axes and scaled by droneSeparationRangeCoef. Four such
                        ' drones take slots 0, 1, 2 and 0 pushed 5 further out.
                        If prevDrone.formationOffset = formationOffset0 Then
                            formationOffset = formationOffset1
                        ElseIf prevDrone.formationOffset = formationOffset1 Then
                            formationOffset = formationOffset2
                        ElseIf prevDrone.formationOffset = formationOffset2 Then
                            formationOffset = formationOffset0
                            formationDistance = prevDrone.formationDistance + 5
                        End If
                        targetPos = prevDrone.drone.GetOffsetInWorldCoords(formationOffset * CSng(droneSeparationRangeCoef)) + awayDir * CSng(formationDistance)
                    End If
                End If
                ' The drone faces the followed entity, not its goal.
                turnTowards(followEnt.Position)
            End If

            '   circles around a target that stands still
            If THelper.Exists(ent_tempTarget) Then
                ' A target slower than 2 for 2.5 s starts an orbit in a random direction, 1 degree
                ' per call; any faster movement resets it.
                If ent_tempTarget.Velocity.Length() < 2.0F Then
                    If Now.Subtract(targetStillTimer).TotalMilliseconds > 2500 Then
                        If orbitDir = 0 Then
                            If rnd.NextDouble() < 0.5 Then
                                orbitDir = 1
                            Else
                                orbitDir = -1
                            End If
                        End If
                        orbitAngle += 1
                        If orbitAngle > 360 Then orbitAngle = orbitAngle Mod 360
                    End If
                Else
                    targetStillTimer = Now
                    orbitDir = 0
                    orbitAngle = 0
                End If
            Else
                orbitDir = 0
                orbitAngle = 0
            End If

            ' The nozzle effect grows with the height still to climb, full at 10.
            nozzlePower = System.Math.Max(0.0F, System.Math.Min(1.0F, (targetPos.Z - drone.Position.Z) / 10.0F))
            ' The goal only stays at the drone's position when nothing is followed, which leads to
            ' wandering.
            If targetPos <> drone.Position Then
                If wandering Then
                    wandering = False
                    pilot.Task.ClearAll()
                End If
                distToTarget = drone.Position.DistanceTo(targetPos)
                ' Within 0.5 of the goal the drone brakes instead of steering.
                If distToTarget > 0.5 Then
                    ' The take-off sound plays once when the goal is far and the drone slow;
                    ' arriving re-arms it.
                    If (targetPos.Z - drone.Position.Z > 20.0F OrElse targetPos.DistanceTo(drone.Position) > 20.0F) AndAlso drone.Velocity.Length() < 10.0F Then
                        If takeOffSoundPending Then
                            takeOffSoundPending = False
                            THelper.play3DSound(MainDirectory & "Sounds\takeOff.wav", drone, False, 0.9, 150, False)
                        End If
                    End If
                    ' A ray from 1.5 ahead toward the goal, up to 20 long; a hit more than 3 from
                    ' the goal moves the goal to 5 above the hit.
                    rayStart = drone.Position + THelper.RotationToDirection(drone.Rotation) * 1.5F
                    rayEnd = rayStart + Vector3.Normalize(targetPos - rayStart) * System.Math.Min(20.0F, rayStart.DistanceTo(targetPos))
                    rayResult = World.Raycast(rayStart, rayEnd, IntersectOptions.Everything, drone)
                    If rayResult.DitHitAnything AndAlso Not isDamageCheckDrone(rayResult.HitEntity) AndAlso rayResult.HitCoords.DistanceTo(targetPos) > 3.0F Then
                        targetPos = rayResult.HitCoords + Vector3.WorldUp * 5.0F
                    End If
                    ' An entity within 2 of that point pushes the goal 1 away from it.
                    rayResult = World.RaycastCapsule(rayStart, rayStart, 2.0F, IntersectOptions.Everything, drone)
                    If rayResult.DitHitEntity AndAlso Not isDamageCheckDrone(rayResult.HitEntity) Then
                        targetPos += Vector3.Normalize(drone.Position - rayResult.HitCoords) * 1.0F
                    End If
                    ' The higher of the ground below and 3 ahead is taken; when it is within 3 of
                    ' the drone, a 10 upward bias is added to the goal.
                    groundAvoid = THelper.getGroundPos(drone.Position + Vector3.WorldUp * 3.0F)
                    groundAhead = THelper.getGroundPos(drone.Position + flightDir * 3.0F + Vector3.WorldUp * 10.0F)
                    If groundAvoid.Z < groundAhead.Z Then groundAvoid.Z = groundAhead.Z
                    If groundAvoid.DistanceTo(drone.Position) < 3.0F Then
                        groundAvoid.X = 0
                        groundAvoid.Y = 0
                        groundAvoid.Z = 10
                    Else
                        groundAvoid = Vector3.Zero
                    End If
                    ' The flight direction turns 10% per tick toward the goal.
                    flightDir += (Vector3.Normalize(targetPos + groundAvoid - drone.Position) - flightDir) * 0.1F
                    ' A wall within 1.5 reverses the direction slightly and points it up, or down
                    ' if the space 2 above is blocked.
                    rayResult = World.RaycastCapsule(drone.Position, drone.Position + flightDir * 1.5F, 1.0F, IntersectOptions.Map)
                    If rayResult.DitHitAnything Then
                        rayResult = World.RaycastCapsule(drone.Position, drone.Position + Vector3.WorldUp * 2.0F, 0.5F, IntersectOptions.Map)
                        If Not rayResult.DitHitAnything Then
                            flightDir = flightDir * -0.1F + Vector3.WorldUp
                        Else
                            flightDir = flightDir * -0.1F + Vector3.WorldDown
                        End If
                    End If
                    ' Velocity is flightDir × 100 × min(1, distance/50) × aiSpeed: 25 away at full
                    ' aiSpeed gives 50 along flightDir.
                    speedCoef = System.Math.Min(1.0F, drone.Position.DistanceTo(targetPos) / 50.0F)
                    drone.Velocity = flightDir * 100.0F * CSng(speedCoef) * CSng(aiSpeed)
                    targetHeading = THelper.directionToHeading(Vector3.Normalize(targetPos - drone.Position))
                    headingOffset = System.Math.Abs(THelper.headingDiff(targetHeading, drone.Heading))
                    ' When the drone is more than 6 from the followed entity horizontally and
                    ' faces more than 25 degrees off the goal, aiSpeed drops 20%; it regains 0.005
                    ' per tick up to 1.
                    If Not THelper.Exists(followEnt) OrElse drone.Position.DistanceTo2D(followEnt.Position) > 6.0F Then
                        If headingOffset > 25 Then
                            If aiSpeed > 0.015 Then aiSpeed *= 0.8
                        End If
                    End If
                    If aiSpeed < 1 Then aiSpeed += 0.005
                Else
                    ' Near the goal the velocity shrinks 25% per tick and aiSpeed 20%.
                    drone.Velocity = drone.Velocity * 0.75F
                    If aiSpeed > 0.015 Then aiSpeed *= 0.8
                    takeOffSoundPending = True
                End If
                ' The arrival sound plays once per arming when the drone arrives or shoots, at
                ' most every 5 s across drones: two sounds for allies, the honk for others.
                If distToTarget < 2 OrElse wasShooting Then
                    If arrivalSoundPending Then
                        arrivalSoundPending = False
                        If Now.Subtract(arrivalSoundTimer).TotalSeconds > 5 Then
                            arrivalSoundTimer = Now
                            If bAlly Then
                                THelper.play3DSound(MainDirectory & "Sounds\removeTarget.wav", drone, False, 0.9, 150, False)
                                THelper.play3DSound(MainDirectory & "Sounds\ok.wav", drone, False, 0.9, 150, False)
                            Else
                                THelper.play3DSound(MainDirectory & "Sounds\honk.wav", drone, False, 0.8, 150, False)
                            End If
                        End If
                    End If
                End If
            Else
                '   nothing to follow, wanders around the player
                If Not wandering Then
                    ' Wandering gives the pilot a task through a native call with the drone and
                    ' wanderPos, a point within 100 of the player that is renewed when the drone
                    ' gets within 30 of it; a new goal clears the task.
                    wandering = True
                    wanderPos = Game.Player.Character.Position.Around(100.0F)
                    pilot.AlwaysKeepTask = True
                    [Function].Call(CType(2553607858489408392UL, Hash), pilot, drone, 0, 0, wanderPos.X, wanderPos.Y, wanderPos.Z, 4, 30.0F, 50.0F, -1.0F, 25, 25)
                End If
                If drone.Position.DistanceTo(wanderPos) < 30.0F Then
                    wanderPos = Game.Player.Character.Position.Around(100.0F)
                    pilot.AlwaysKeepTask = True
                    [Function].Call(CType(2553607858489408392UL, Hash), pilot, drone, 0, 0, wanderPos.X, wanderPos.Y, wanderPos.Z, 4, 30.0F, 50.0F, -1.0F, 25, 25)
                End If
            End If
        End Sub

        ''' <summary>
        ''' True when the entity is one of this drone's check vehicles; False for a missing entity.
        ''' </summary>
        Public Function isDamageCheckDrone(ByVal ent As Entity) As Boolean
            If THelper.Exists(ent) Then
                For Each checkDrone As Vehicle In damageCheckDrones
                    Try
                        If ent.Handle = checkDrone.Handle Then Return True
                    Catch
                    End Try
                Next
            End If
            Return False
        End Function

        ''' <summary>
        ''' Runs only in AI mode: plays queued voices, attacks, flies, and reapplies the entity
        ''' setup about every 40 ticks.
        ''' </summary>
        Private Sub aiTick()
            If Not bAIMode Then Return

            playVoiceQueue()
            handleAiAttack()
            handleAiFlight()
            If tickCounter Mod 200 = 0 Then setupEntities()
        End Sub

        ''' <summary>
        ''' Reapplies proofs, keeps the pilot invincible, attached and hidden, and leaves the check
        ''' vehicles visible and colliding but fully transparent while the drone itself is fully
        ''' opaque.
        ''' </summary>
        Private Sub setupEntities()
            THelper.setEntityProofs(drone, False, True, True, False, False, False, False, False)
            THelper.setEntityProofs(pilot, True, True, True, True, True, False, False, False)
            pilot.IsInvincible = True
            If Not (pilot.IsInVehicle() OrElse pilot.IsAttachedTo(drone)) Then
                pilot.AttachTo(drone, 0)
                pilot.IsVisible = False
            End If
            [Function].Call(CType(3432081173349891800UL, Hash), drone, 2, False)
            [Function].Call(CType(3432081173349891800UL, Hash), drone, 3, False)
            [Function].Call(CType(5507947388011886209UL, Hash), drone, False)
            For Each checkDrone As Vehicle In damageCheckDrones
                Try
                    checkDrone.IsInvincible = False
                    checkDrone.IsVisible = True
                    checkDrone.Alpha = 0
                    THelper.setEntityProofs(checkDrone, False, True, True, False, False, False, False, False)
                    [Function].Call(CType(5507947388011886209UL, Hash), checkDrone, False)
                    THelper.setCollision(checkDrone, True, True)
                Catch
                End Try
            Next
            drone.ResetAlpha()
            drone.IsVisible = True
            pilot.IsVisible = False
        End Sub

        ''' <summary>
        ''' Blends the facing 10% × turnSpeed toward the point per call, with pitch clamped to ±45
        ''' and no roll; turnSpeed returns to 1, so an orbit boost lasts one call.
        ''' </summary>
        Private Sub turnTowards(ByVal pPos As Vector3)
            Dim dirToTarget As Vector3 = Vector3.Normalize(pPos - drone.Position)
            Dim currentDir As Vector3 = THelper.RotationToDirection(drone.Rotation)
            currentDir += (dirToTarget - currentDir) * 0.1F * CSng(turnSpeed)
            turnSpeed = 1
            Dim newRotation As Vector3 = THelper.directionToRotation(currentDir, 0)
            newRotation.X = System.Math.Max(-45.0F, System.Math.Min(45.0F, newRotation.X))
            drone.Rotation = newRotation
        End Sub

        '   visible bullet trail
        Private Class TBullet
            ''' <summary>
            ''' Trail effects attached to the owner drone and moved along a straight path for up to
            ''' 500 ms.
            ''' </summary>
            Private pos As Vector3
            Private dir As Vector3
            Private creationTime As Date
            Private fxList As List(Of Integer) = New List(Of Integer)
            Private ownerDrone As TDrone = Nothing

            Public Sub New(ByVal pPos As Vector3, ByVal pDir As Vector3, ByVal pDrone As TDrone)
                pos = pPos
                dir = pDir
                ownerDrone = pDrone
                ' Volley bullets get a bright two-effect trail, the second tinted (100, 200, 255);
                ' normal shots get a thin trail at scale 0.2.
                If ownerDrone.shootingTargets Then
                    fxList.Add(THelper.ptfx_startOnEntity(ownerDrone.drone, "veh_exhaust_spacecraft", "core", ownerDrone.drone.GetOffsetFromWorldCoords(pos), Vector3.Zero, 0.85, 5))
                    fxList.Add(THelper.ptfx_startOnEntity(ownerDrone.drone, "scr_tennis_ball_trail", "scr_minigametennis", ownerDrone.drone.GetOffsetFromWorldCoords(pos), Vector3.Zero, 1, 2))
                    THelper.ptfx_setColor(fxList(fxList.Count - 1), 100, 200, 255)
                Else
                    fxList.Add(THelper.ptfx_startOnEntity(ownerDrone.drone, "veh_exhaust_spacecraft", "core", ownerDrone.drone.GetOffsetFromWorldCoords(pos), Vector3.Zero, 0.2, 10))
                End If
                creationTime = Now
                ' Registers itself in the owner's list, which tickBullets and remove walk.
                ownerDrone.bullets.Add(Me)
            End Sub

            Public Sub tick()
                ' Expires after 500 ms or once 150 from the camera; otherwise it advances 7 per
                ' tick and re-expresses each effect's position in the drone's local space, each
                ' one 0.2 further along, because the effects are attached to the drone.
                Dim distCoef As Double = pos.DistanceTo(THelper.getPlayerCamPos()) / 150.0F
                If distCoef > 1 OrElse Now.Subtract(creationTime).TotalMilliseconds > 500 Then
                    stopFX()
                    ownerDrone.bullets.Remove(Me)
                Else
                    pos += dir * 7.0F
                    For c As Short = 0 To CShort(fxList.Count - 1)
                        THelper.ptfx_setOffset(fxList(c), ownerDrone.drone.GetOffsetFromWorldCoords(pos + dir * c * 0.2F), Vector3.Zero)
                    Next
                End If
            End Sub

            Public Sub stopFX()
                For Each fxId As Integer In fxList
                    ' Ids of -1 are skipped.
                    If fxId <> -1 Then THelper.ptfx_stop(fxId)
                Next
            End Sub
        End Class
    End Class

End Class
