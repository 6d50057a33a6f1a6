Imports System.Windows.Forms
Imports GTA

Partial Public Class Oblivion
    ''' <summary>
    ''' Latch for the one-time setup in validForNormalRun; once True, every later call returns at
    ''' once without touching the ini files or menus.
    ''' </summary>
    Private bScriptReady As Boolean = False

    '-------------------------------------------------------------------------------------------------------------------------------------------------------------
    '   Readies the script once, 500 ms after it starts (as LorveTia's loadMod does): settings, hotkeys, models, effects and menus.
    '   Returns False until then, so the tick and the keys wait for it.
    '-------------------------------------------------------------------------------------------------------------------------------------------------------------
    Private Function validForNormalRun() As Boolean
        If bScriptReady Then
            Return True
        End If
        ' timerStart is compared with the clock on each call: a call 300 ms after it returns False
        ' with nothing loaded, and the first call at 500 ms or later does the whole setup.
        If Now.Subtract(timerStart).TotalMilliseconds < 500 Then
            Return False
        End If
        ' Raised before the setup steps rather than after them, so the setup is entered at most
        ' once even if a step below fails.
        bScriptReady = True

        rnd = New Random()
        ini = New CustomIniFile(".\scripts\Oblivion.ini")
        launcherIni = New CustomIniFile(".\scripts\FenvoVia.ini")     '   where LorveTia's launcher asks for this menu

        ' Each setting passes its current field value as the default, so a key missing from the
        ' ini leaves the value the field already held.
        bEnabled = ini.settingsGetBoolean("bEnabled", "general", bEnabled, True)
        bDisableShootSound = ini.settingsGetBoolean("bDisableShootSound", "general", bDisableShootSound, True)
        droneSeparationRangeCoef = getDoubleOption("droneSeparationRangeCoef", droneSeparationRangeCoef)
        droneAiCauseDamageCoef = getDoubleOption("droneAiCauseDamageCoef", droneAiCauseDamageCoef)
        droneAiReceiveDamageCoef = getDoubleOption("droneAiReceiveDamageCoef", droneAiReceiveDamageCoef)
        dronePlayerCauseDamageCoef = getDoubleOption("dronePlayerCauseDamageCoef", dronePlayerCauseDamageCoef)
        dronePlayerReceiveDamageCoef = getDoubleOption("dronePlayerReceiveDamageCoef", dronePlayerReceiveDamageCoef)

        mOpenMenu = ini.settingsGetKey("openMenu", "hotkeys", mOpenMenu, True)
        mOpenMenuAux = ini.settingsGetKey("openMenuAux", "hotkeys", mOpenMenuAux, True)
        mToggleControlDrone = ini.settingsGetKey("spawnAllyDrone", "hotkeys", mToggleControlDrone, True)
        mSpawnDroneEnemy = ini.settingsGetKey("spawnEnemyDrone", "hotkeys", mSpawnDroneEnemy, True)
        mSpawnKiller = ini.settingsGetKey("spawnKillerDrone", "hotkeys", mSpawnKiller, True)

        '   the drone is the game's buzzard2 helicopter, flown by an invisible pilot
        droneModel = New Model("buzzard2")
        pilotModel = New Model("s_m_y_pilot_01")
        ' Request only asks the game to stream the model in and returns without waiting for it to
        ' load.
        droneModel.Request()
        pilotModel.Request()
        loadPtfxAssets()

        mMenu = New TMenu(scriptName & scriptVersion)
        mMenu.addItem("controlDrone", "Control a new drone")
        mMenu.addItem("spawnA", "Spawn ally drone")
        mMenu.addItem("spawnE", "Spawn enemy drone")
        mMenu.addItem("spawnK", "Spawn killer drone")
        mMenu.addItem("bDroneInvasion", "Drone invasion: ", CStr(killerDroneInvasionOn))
        mMenu.addItem("removeAll", "Remove all drones")
        mMenu.addItem("options", "Options")
        mMenu.addItem("close", "Close")

        ' The option items use the same ids as their ini keys and display the values just read,
        ' which is why the menus are built after the settings.
        mOptMenu = New TMenu(scriptName & " options")
        mOptMenu.addItem("bEnabled", "Enabled: ", CStr(bEnabled))
        mOptMenu.addItem("bDisableShootSound", "Disable shoot sound: ", CStr(bDisableShootSound))
        mOptMenu.addItem("droneSeparationRangeCoef", "Drone separation range coef: ", CStr(droneSeparationRangeCoef))
        mOptMenu.addItem("droneAiCauseDamageCoef", "Drone AI cause damage coef: ", CStr(droneAiCauseDamageCoef))
        mOptMenu.addItem("droneAiReceiveDamageCoef", "Drone AI receive damage coef: ", CStr(droneAiReceiveDamageCoef))
        mOptMenu.addItem("dronePlayerCauseDamageCoef", "Drone player cause damage coef: ", CStr(dronePlayerCauseDamageCoef))
        mOptMenu.addItem("dronePlayerReceiveDamageCoef", "Drone player receive damage coef: ", CStr(dronePlayerReceiveDamageCoef))
        mOptMenu.addItem("close", "Close")
        Return True
    End Function

    '   Reads an option as setDoubleOptionValue writes it (CStr, in the current culture)
    Private Function getDoubleOption(ByVal pOptionName As String, ByVal pDefault As Double) As Double
        Dim value As Double
        ' CStr(pDefault) is handed to the ini as its fallback, so a missing key reads back as
        ' pDefault; a present but non-numeric entry such as abc fails TryParse and also yields
        ' pDefault.
        If Double.TryParse(ini.settingsGetString(pOptionName, "general", CStr(pDefault), True), value) Then
            Return value
        End If
        Return pDefault
    End Function
End Class
