' Builds a developer and utility menu for a game script host and routes the game's key presses and
' ticks through it. OnTick calls loadMod on every tick until 500 ms have passed since
' construction; loadMod then creates the settings file wrapper, every TMenu with its parent links,
' and the helper objects, and sets bScriptStarted. From then on, OnKeyDown hands each key to
' drawMenuKeyDown, which acts on the first open menu in a fixed ElseIf order. OnTick keeps the
' menus ticking and runs a chain of per-tick tools, paced by mRefCounter. Tools share state
' through fields: targetPed for clothes and props, the attach helper's entities and free camera,
' vehicle colour values, and the screen effect selection.
Imports System.Drawing
Imports System.IO
Imports System.Management
Imports System.Windows.Forms
Imports GTA
Imports GTA.Math
Imports GTA.Native

''' <summary>
''' The Script base raises Tick every Interval milliseconds and KeyDown for each key press. OnTick
''' and OnKeyDown below are bound to these events with Handles clauses.
''' </summary>
Public Class LorveTia : Inherits Script

#Region "General vars"
    ''' <summary>
    ''' The same text serves as the main menu title, as the caption of every message box, and as the
    ''' display name given to mCommAux.
    ''' </summary>
    Dim ver As String = "LorveTia Menu v2.0.8"
    Dim menuPassword As String = "lorvetia"
    Dim activationSurveyPassword As String = "xxxxxxxxxx"
    Dim activationAuxCode As String = ""
    Private Shared rnd As Random
#End Region

#Region "Menu vars"
    ''' <summary>
    ''' This is the root menu. Its menus collection holds the pages, and menuOnScreen is the page
    ''' being shown. OnTick records the page and item index, and drawMenusOnScreen restores them the
    ''' first time the menu opens.
    ''' </summary>
    Public mMenu As TMenu
#End Region

#Region "Refresh vars"
    ''' <summary>
    ''' This stays Nothing until loadMod runs. Every handler that reads or writes settings is
    ''' reached only after bScriptStarted is True.
    ''' </summary>
    Dim settingsIni As CustomIniFile
    ''' <summary>
    ''' The menu opens when this key goes down while hkShowMenuKeyTwo is held. If hkShowMenuKeyTwo
    ''' is Keys.None, this key alone is enough. Both keys are read from the [hotkeys] section, and
    ''' the values here are the fallbacks.
    ''' </summary>
    Dim hkShowMenu As Keys = Keys.N
    Dim hkShowMenuKeyTwo As Keys = Keys.LControlKey
    ''' <summary>
    ''' OnTick and drawMenuKeyDown both test this flag. Until loadMod sets it, ticks only retry
    ''' loading and keys are ignored.
    ''' </summary>
    Dim bScriptStarted As Boolean = False
    ''' <summary>
    ''' loadMod measures its 500 ms start delay from this time. The constructor sets it again.
    ''' </summary>
    Dim dtLoadMod As Date = Now
    ''' <summary>
    ''' The WMI completion handler sets this flag. The handler for each returned object fills
    ''' sysInfoObj and pcID.
    ''' </summary>
    Dim bModLoaded As Boolean = False
    Dim sysInfoObj As ManagementObject
    Dim pcID As String = ""
#End Region

#Region "Timeflow control"
    ''' <summary>
    ''' When True, handleTimeFlow advances the game clock by timeCoef seconds each time more than
    ''' timeFlowInterval milliseconds have passed since dtTimeFlowInfinity.
    ''' </summary>
    Dim bTimeFlowInfinity As Boolean = False
    ''' <summary>
    ''' Example: a value of 1 with an interval of 10 moves game time about one second for every 10
    ''' ms of real time, provided ticks come that often. Both values are loaded from and saved to
    ''' the [timeFlowControl] section.
    ''' </summary>
    Dim timeCoef As Integer = 1
    Dim timeFlowInterval As Integer = 10
    Dim dtTimeFlowInfinity As Date
#End Region

#Region "Dev tool vars"
    ''' <summary>
    ''' When these flags are True, the clothes and props tools ask the game whether a combination is
    ''' valid before applying it. When False, they apply values blindly.
    ''' </summary>
    Dim bCheckComponentValid As Boolean = True
    Dim bCheckPropValid As Boolean = True
    Dim bGetPlayerPos As Boolean = False
    ''' <summary>
    ''' OnTick rebuilds the main menu when more than 5000 ms have passed since this time and neither
    ''' the main menu nor the spawn menu is open.
    ''' </summary>
    Dim dtMenuReload As Date
    Dim tAuxLines As New List(Of String)
#End Region

#Region "Sub menus"
    Dim mSpawnMTMenu As TMenu
    Dim mDevMTMenu As TMenu
    Dim mClothesMTMenu As TMenu
    Dim mPedPropsMTMenu As TMenu
    Dim mTimeFlowMenu As TMenu
    Dim mScreenFXMenu As TMenu
    Dim mActivationMTMenu As TMenu
#End Region

#Region "Clothes and props vars"
    ''' <summary>
    ''' loadPedCompVarList fills these lazily from targetPed: 13 clothing components and 5 prop
    ''' slots. getTargetedPedClothesProps clears them so that the next fill reads the newly chosen
    ''' ped.
    ''' </summary>
    Dim clothes_comp_var_data As New List(Of TUserClothesVarTex_C)
    Dim Props_comp_var_data As New List(Of TUserClothesVarTex_C)
    ''' <summary>
    ''' These hold the selected component index into clothes_comp_var_data and the selected slot
    ''' index into Props_comp_var_data. The +/- handlers keep each within 0 to Count - 1 of its
    ''' list.
    ''' </summary>
    Dim sClothesValue As Integer = 0
    Dim sClothesPropsValue As Integer = 0
#End Region

#Region "Latest menu vars"
    ''' <summary>
    ''' These start at -1 so that the first check in OnTick always sees a change. bFirstScroll makes
    ''' drawMenusOnScreen restore the saved position only once.
    ''' </summary>
    Dim latestMenu As Integer = -1
    Dim latestMenuItem As Integer = -1
    Dim bFirstScroll As Boolean = True
    ''' <summary>
    ''' A change is written to the settings file only after 100 ms without a newer change. Fast
    ''' scrolling therefore causes one write, not one write per step.
    ''' </summary>
    Dim dtLatestMenuChanged As Date
    Dim bLatestMenuChanged As Boolean = False
    Dim mEvsaLin As TEvsaLin
#End Region

#Region "Dev tools state"
    Dim bHandleGetEntityPos As Boolean = False
    Dim bShowTargetInfo As Boolean = False
    Dim bHandleDeleteEntity As Boolean = False
    ''' <summary>
    ''' OnTick adds Interval (5) on each tick and sets the counter back to 0 once it passes 1000.
    ''' Several tools act when it is a multiple of 50, 500 or 1000. It counts ticks, not elapsed
    ''' milliseconds.
    ''' </summary>
    Dim mRefCounter As Integer = 0
    Dim bSetAllVehEnginePowerMulti As Boolean = False
    Dim bSetAllVehEngineTorqueMulti As Boolean = False
    Dim bSetAllVehStrongAxles As Boolean = False
    Dim bSetVehHasStrongAxles As Boolean = False
    ''' <summary>
    ''' These are the multipliers that handleAllVehModify applies to every vehicle while the
    ''' matching bSetAllVeh flag is on.
    ''' </summary>
    Dim allVehEngineTorque As Double = 1
    Dim allVehEnginePower As Double = 1
    Dim bSetAllVehHasStrAxles As Boolean = False
#End Region

#Region "Information box info vars"
    Dim bCheckForSHDNMonitor As Boolean = True
    ''' <summary>
    ''' This holds the log text last reported, so the same content is never reported twice. It is
    ''' stored only when a report is actually shown.
    ''' </summary>
    Dim sSHDNLogContent As String = ""
    Dim sSHDNLogFilename As String = ""
    ''' <summary>
    ''' Only log files written after this time are read. It starts at the first scan and moves
    ''' forward to each newer file's write time.
    ''' </summary>
    Dim dtSHDNLogFile As Date
    Dim bLoadingSHDNFiles As Boolean = True
    ''' <summary>
    ''' Info lines hold the full report shown after pressing I. Error lines hold the short notice,
    ''' which hides itself after 10 seconds. Backspace clears both lists.
    ''' </summary>
    Dim tInformationBoxInfo As New List(Of String)
    Dim tInformationBoxError As New List(Of String)
    Dim bInformationBoxOn As Boolean = False
    Dim dtInformationBoxError As Date
    Dim bGetButtonPressed As Boolean = False
    ''' <summary>
    ''' OnTick uses these to notice when the player ped's handle changes and to decide whether
    ''' targetPed should follow the new player ped.
    ''' </summary>
    Dim lastPlayerHandle As Integer = -1
    Dim bTargetPedIsPlayer As Boolean = False
    Dim bUsingController As Boolean = False
#End Region

#Region "Communication process vars"
    ''' <summary>
    ''' loadMod creates this helper, gives it the script's menus, and uses it for the activation and
    ''' connection steps in the activation menu.
    ''' </summary>
    Dim mCommAux As THelper.TAnimsTry = Nothing
    Dim sAuxText As String = ""
#End Region

#Region "Attach helper vars"
    ''' <summary>
    ''' mAttachHelper_target is whatever is under the helper camera on the current tick. The set_ent
    ''' items copy it into the entity to attach or the entity to attach to. Offsets, rotation and
    ''' bone are applied by mAttachHelper_DoAttachEntities.
    ''' </summary>
    Dim mAttachHelper_target As Entity = Nothing
    Dim mAttachHelper_ent_attach As Entity = Nothing
    Dim mAttachHelper_ent_attach_in As Entity = Nothing
    Dim mAttachHelper_BoneIndex As Bone = Bone.SKEL_ROOT
    ''' <summary>
    ''' handleAttachHelper creates this free camera while any attach helper menu is open, and
    ''' destroys it once all of them are closed.
    ''' </summary>
    Dim mAttachHelper_cam As Camera = Nothing
    Dim mAttachHelper_offset As Vector3
    Dim mAttachHelper_offsetrot As Vector3
    ''' <summary>
    ''' This holds "X", "Y" or "Z". It selects which component of the offset or rotation the +/-
    ''' keys and the typed inputs change.
    ''' </summary>
    Dim mAttachHelper_ChangeAxis As String = "X"
    Dim mAttachHelper As TMenu
    Dim mSelectBoneMenu As TMenu
    Dim mLoadEntityAttachInfoMenu As TMenu
#End Region

#Region "Vehicle color tool vars"
    Dim mVehColorToolMenu As TMenu
    ''' <summary>
    ''' These mirror the colours of the current target vehicle. handleVehColorTool reloads them when
    ''' the target changes, and changeVehColor steps them and writes them back to the vehicle.
    ''' </summary>
    Dim vehColorTool_pColor As VehicleColor = VehicleColor.MetallicBlack
    Dim vehColorTool_sColor As VehicleColor = VehicleColor.MetallicBlack
    Dim vehColorTool_cpColor As Color
    Dim vehColorTool_csColor As Color
    Dim vehColorTool_PEColor As VehicleColor = VehicleColor.MetallicBlack
    Dim vehColorTool_RimColor As VehicleColor = VehicleColor.MetallicBlack
    Dim vehColorTool_TrimColor As VehicleColor = VehicleColor.MetallicBlack
    Dim vehColorTool_TireSmokeColor As Color
    Dim vehColorTool_target As Vehicle = Nothing
    Dim vehColorTool_lastTarget As Vehicle = Nothing
#End Region

#Region "Screen FX vars"
    ''' <summary>
    ''' loadScreenFXList fills this list of effect names once. loadScreenFXMenu lists the names that
    ''' pass the lowercase filter.
    ''' </summary>
    Dim screenFXList_GTAV As New List(Of String)
    Dim screenFXListIndex As Integer = 0
    Dim sScreenFXFilter As String = ""
    ''' <summary>
    ''' sScreenFXActual is the effect now running, so it can be stopped before another starts.
    ''' sScreenFXSelected is the last effect item picked, and a restart reuses it.
    ''' </summary>
    Dim sScreenFXActual As String = ""
    Dim sScreenFXSelected As String = ""
    Dim screenFXTime As Integer = 1000
    Dim bScreenFXLoop As Boolean = False
    ''' <summary>
    ''' UpdateHoldTimeScreenFX stamps this time and sets the flag. handleScreenFX starts the effect
    ''' once 350 ms have passed without a new stamp.
    ''' </summary>
    Dim hold_screenFXTime As Date
    Dim hold_screenFXPending As Boolean = False
#End Region

    ''' <summary>
    ''' This is the ped the clothes and props tools read and change. It is shared and starts as the
    ''' player's character. getTargetedPedClothesProps changes it, and it follows the player across
    ''' handle changes only if it was the player.
    ''' </summary>
    Public Shared targetPed As Ped = Game.Player.Character

    ''' <summary>
    ''' An Interval of 5 asks the host to tick about every 5 ms. The load delay is measured from the
    ''' time stored here.
    ''' </summary>
    Public Sub New()
        Interval = 5
        dtLoadMod = Now
    End Sub

#Region "Refresh menu"
    ''' <summary>
    ''' WMI object handler. It keeps the returned management object and copies its processorID
    ''' property into pcID as text.
    ''' </summary>
    Private Sub bdwSysInfoGetData(sender As Object, e As ObjectReadyEventArgs)
        sysInfoObj = DirectCast(e.NewObject, ManagementObject)
        pcID = sysInfoObj.Properties("processorID").Value.ToString()
    End Sub
    Private Sub bdwSysInfoCompleted(sender As Object, e As CompletedEventArgs)
        bModLoaded = True
    End Sub

    ''' <summary>
    ''' Each call before 500 ms have passed since dtLoadMod returns False and does nothing, so
    ''' OnTick keeps calling it. After that, a single call builds every menu, links each submenu to
    ''' its parent through topMenu, loads settings and returns True. bScriptStarted is set first, so
    ''' later ticks go to the normal path.
    ''' </summary>
    Private Function loadMod() As Boolean

        Dim voaNow As Date = Now
        Dim voaSpan As TimeSpan = voaNow.Subtract(dtLoadMod)
        If voaSpan.TotalMilliseconds > 500 Then
            bScriptStarted = True
            ' settingsIni must exist first. Almost every handler after this reads or writes settings
            ' through it.
            settingsIni = New CustomIniFile(".\scripts\FenvoVia.ini")
            ' Each hotkey falls back to the field's current value when the setting is absent.
            hkShowMenu = settingsIni.settingsGetKey("hkShowMenu", "hotkeys", hkShowMenu, True)

            hkShowMenuKeyTwo = settingsIni.settingsGetKey("hkShowMenuKeyTwo", "hotkeys", hkShowMenuKeyTwo, True)

            mMenu = New TMenu(ver)
            dtMenuReload = Now

            ' loadMenu fills mMenu, so mMenu has to be constructed just before this call.
            loadMenu()

            mSpawnMTMenu = New TMenu("Recently spawned models")
            mSpawnMTMenu.topMenu = mMenu

            ' Each line of the spawn list file has the form "model|display name". For example,
            ' "adder|Fast car" adds an item named adder with the caption Fast car. Lines that do
            ' not split into exactly two parts are skipped. If the file is missing, the menu holds
            ' only the fixed items added next.
            Try
                Dim voaFile As StreamReader
                voaFile = New StreamReader(".\scripts\lorvetia.spawn.txt")

                While voaFile.EndOfStream = False
                    Dim voaLine As String = voaFile.ReadLine.Trim
                    Try
                        If voaLine.Length > 0 Then

                            Dim voaSplit() As String = voaLine.Split("|"c)
                            If voaSplit.Length = 2 Then
                                mSpawnMTMenu.addItem(voaSplit(0), voaSplit(1), "", -1)
                            End If
                        End If
                    Catch
                    End Try

                End While

                voaFile.Close()
                voaFile.Dispose()

            Catch
            End Try

            ' These three fixed items always come after the saved models. addModeltoSpawnListMenu
            ' relies on that when it computes its index.
            mSpawnMTMenu.addItem("new", "New model", "", -1)
            mSpawnMTMenu.addItem("toggleRoof", "Toggle convertible roof", "", -1)
            mSpawnMTMenu.addItem("close", "Close", "", -1)
            mSpawnMTMenu.menuDescription.Add("Press Del to delete a item.")
            mSpawnMTMenu.bSearchOnKeypress = True

            ' Only the exact text "1" turns the log monitor on. Any other stored value turns it
            ' off.
            bCheckForSHDNMonitor = (settingsIni.settingsGetString("bCheckSHDotNetLogErrors", "general", "1", True) = "1")

            'new menu
            mDevMTMenu = New TMenu("Developer tools")
            mDevMTMenu.topMenu = mMenu

            mDevMTMenu.addItem("clearAreaPeds", "Clear peds of area", "", -1)
            mDevMTMenu.addItem("clearAreaVehs", "Clear vehicles of area", "", -1)
            mDevMTMenu.addItem("clearAreaProps", "Clear props of area", "", -1)

            mDevMTMenu.addItem("clearAreaFX", "Clear FX of area", "", -1)
            mDevMTMenu.addItem("vehColorTool", "Vehicle colors tool", "", -1)
            mDevMTMenu.addItem("showModelHash", "Show entities model hash", "", -1)
            mDevMTMenu.addItem("showTargetInfo", "Show target info", "", -1).description.Add("Show Target info like model hash, dimensions, etc.")
            mDevMTMenu.addItem("deletetrains", "Delete all Trains", "", -1)
            mDevMTMenu.addItem("setvehpower", "Set current vehicle engine power multi.", "", -1)
            mDevMTMenu.addItem("setvehtorque", "Set current vehicle engine torque multi.", "", -1)
            mDevMTMenu.addItem("setallvehpower", "Set all vehicles engine power multi.", "", -1)
            mDevMTMenu.addItem("setallvehtorque", "Set all vehicles engine torque multi.", "", -1)
            mDevMTMenu.addItem("bSetVehStrongAxles", "Set current vehicle have strong axles", "", -1)
            mDevMTMenu.addItem("bSetAllVehStrongAxles", "Set all vehicles have strong axles", "", -1)
            mDevMTMenu.addItem("deleteentity", "Delete targeted entity", "", -1)
            mDevMTMenu.addItem("pickgunhash", "Save actual weapon hash code", "", -1)
            mDevMTMenu.addItem("changeClothes", "Clothes combination helper", "", -1).description.Add("Tool to help change and save info about ped clothes")
            mDevMTMenu.addItem("changePedProps", "Ped Props helper", "", -1).description.Add("Tool to help change and save info about ped props")

            ' Items created with a value show the current state of a boolean. Their toggle
            ' handlers later rewrite that value.
            mDevMTMenu.addItem("bGetButtonPressed", "Get button pressed: ", CStr(bGetButtonPressed), -1).description.Add("Show controls pressed")
            mDevMTMenu.addItem("bGetPlayerPos", "Get player pos. and heading: ", CStr(bGetPlayerPos), -1)
            mDevMTMenu.addItem("attachHelper", "Attach helper", "", -1).description.Add("Tool to help find good attach rotation and offset values")
            mDevMTMenu.addItem("timeFlow", "Day time flow tool", "", -1)
            mDevMTMenu.addItem("screenFXTool", "Screen FX tool", "", -1)
            mDevMTMenu.addItem("bCheckSHDotNetLogErrors", "Monitor SHDotNet log file Errors: ", CStr(bCheckForSHDNMonitor), -1)
            mDevMTMenu.addItem("getpccode", "Get code aux", "", -1)
            mDevMTMenu.addItem("close", "Close", "", -1)

            'Vehicle color tool menu

            mVehColorToolMenu = New TMenu("Vehicle colors tool (W.I.P.)")
            mVehColorToolMenu.topMenu = mDevMTMenu

            ' These items answer with value steps instead of a selection. drawMenuKeyDown turns
            ' valuesInc and valuesDec into changeSelectedVehColor(1) and
            ' changeSelectedVehColor(-1).
            mVehColorToolMenu.addItem("veCTool_pColor", "Primary color: ", CStr(CInt(vehColorTool_pColor)), -1).answerMode = TMenu.menuResult.valuesInc
            mVehColorToolMenu.addItem("veCTool_sColor", "Secondary color: ", CStr(CInt(vehColorTool_sColor)), -1).answerMode = TMenu.menuResult.valuesInc
            mVehColorToolMenu.addItem("clearcpColor", "Clear Custom Primary color", "", -1)
            mVehColorToolMenu.addItem("clearcsColor", "Clear Custom Secondary color", "", -1)

            mVehColorToolMenu.addItem("veCTool_PearlescentColor", "Pearlescent color: ", CStr(CInt(vehColorTool_PEColor)), -1).answerMode = TMenu.menuResult.valuesInc
            mVehColorToolMenu.addItem("veCTool_RimColor", "Rim color: ", CStr(CInt(vehColorTool_RimColor)), -1).answerMode = TMenu.menuResult.valuesInc
            mVehColorToolMenu.addItem("veCTool_TrimColor", "Trim color: ", CStr(CInt(vehColorTool_TrimColor)), -1).answerMode = TMenu.menuResult.valuesInc

            mVehColorToolMenu.addItem("fix", "Fix vehicle", "", -1)
            mVehColorToolMenu.addItem("close", "Close", "", -1)

            'Clothes tool menu
            bCheckComponentValid = (settingsIni.settingsGetString("bCheckComponentValid", "general", "1", True) = "1")
            bCheckPropValid = (settingsIni.settingsGetString("bCheckPropValid", "general", "1", True) = "1")
            mClothesMTMenu = New TMenu("Clothes combination")
            ' The clothes menu starts on component 0, matching sClothesValue = 0.
            mClothesMTMenu.addItem("clothes_component", "Component: ", THelper.getDrawableName(0), -1)
            mClothesMTMenu.addItem("clothes_var", "Variation: ", "0", -1)
            mClothesMTMenu.addItem("clothes_tex", "Texture: ", "0", -1)
            mClothesMTMenu.addItem("default", "Default clothes comb.", "", -1)
            mClothesMTMenu.addItem("random", "Random clothes comb.", "", -1)
            mClothesMTMenu.addItem("bCheckComponentValid", "Validate component variation: ", CStr(bCheckComponentValid), -1)
            mClothesMTMenu.addItem("setTarget", "Set target ped", "", -1)
            mClothesMTMenu.addItem("changePlModel", "Change player model to: ", "", -1)
            mClothesMTMenu.addItem("save", "Save variation info", "", -1)
            mClothesMTMenu.menuDescription.Add("Use +/- to change values")
            mClothesMTMenu.topMenu = mDevMTMenu

            'Ped Props
            mPedPropsMTMenu = New TMenu("Ped Props combination")
            mPedPropsMTMenu.addItem("prop_component", "Component: ", "0", -1)
            mPedPropsMTMenu.addItem("prop_var", "Variation: ", "0", -1)
            mPedPropsMTMenu.addItem("prop_tex", "Texture: ", "0", -1)
            mPedPropsMTMenu.addItem("prop_remove", "Remove Prop by ID", "", -1)
            mPedPropsMTMenu.addItem("prop_remove_all", "Remove all Props", "", -1)
            mPedPropsMTMenu.addItem("bCheckPropValid", "Validate prop variation: ", CStr(bCheckPropValid), -1)
            mPedPropsMTMenu.addItem("setTarget", "Set target ped", "", -1)
            mPedPropsMTMenu.addItem("changePlModel", "Change player model to: ", "", -1)
            mPedPropsMTMenu.addItem("save", "Save variation info", "", -1)
            mPedPropsMTMenu.menuDescription.Add("Use +/- to change values")
            mPedPropsMTMenu.topMenu = mDevMTMenu

            'Attach Helper
            mAttachHelper = New TMenu("Attach Helper")
            mAttachHelper.addItem("set_ent1", "Set as ent to attach", "", -1)
            mAttachHelper.addItem("set_ent2", "Set as ent to attach in", "", -1)
            mAttachHelper.addItem("move", "Move", "", -1)
            mAttachHelper.addItem("attach", "Attach", "", -1)
            mAttachHelper.addItem("detach", "Detach", "", -1)
            ' These descriptions appear under the items while they are selected. The axis and +/-
            ' keys themselves are read in handleAttachHelper.
            mAttachHelper.addItem("spawn", "Spawn prop", "", -1).description.Add("Press X, Y or Z to change the axis" & vbCrLf &
                                                               "Press numpad +/- to change value")
            mAttachHelper.addItem("offset", "Change offset: ", "", -1).description.Add("Press X, Y or Z to change the axis" & vbCrLf &
                                                                  "Press numpad +/- to change value")
            mAttachHelper.addItem("offsetrot", "Change rotation offset: ", "", -1)
            mAttachHelper.addItem("loadAttachInfo", "Load attach info", "", -1)
            mAttachHelper.addItem("ent_attach_CurrentAxis", "Current axis: ", mAttachHelper_ChangeAxis, -1)
            mAttachHelper.addItem("setbone", "Set bone on dest. entity: ", THelper.getBoneName(CInt(mAttachHelper_BoneIndex)), -1)

            mAttachHelper.addItem("save", "Save info (Ctrl + C)", "", -1)
            mAttachHelper.addItem("close", "Cancel", "", -1)
            mAttachHelper.topMenu = mDevMTMenu

            mLoadEntityAttachInfoMenu = New TMenu("Load entity attach info")
            mLoadEntityAttachInfoMenu.topMenu = mAttachHelper

            'Select Bone
            mSelectBoneMenu = New TMenu("Select Bone")
            ' Each item's name is the bone ID as text and its obj holds the bone value. Selecting
            ' an item copies obj into mAttachHelper_BoneIndex, which
            ' mAttachHelper_DoAttachEntities passes on when the destination is a ped.
            mSelectBoneMenu.addItem("0", THelper.getBoneName(0), "", -1).obj = THelper.bones.root
            mSelectBoneMenu.addItem("31086", THelper.getBoneName(31086), "", -1).obj = THelper.bones.head
            mSelectBoneMenu.addItem("39317", THelper.getBoneName(39317), "", -1).obj = THelper.bones.neck
            mSelectBoneMenu.addItem("11816", THelper.getBoneName(11816), "", -1).obj = THelper.bones.spine
            mSelectBoneMenu.addItem("23553", THelper.getBoneName(23553), "", -1).obj = THelper.bones.spine0
            mSelectBoneMenu.addItem("24816", THelper.getBoneName(24816), "", -1).obj = THelper.bones.spine1
            mSelectBoneMenu.addItem("24817", THelper.getBoneName(24817), "", -1).obj = THelper.bones.spine2
            mSelectBoneMenu.addItem("24818", THelper.getBoneName(24818), "", -1).obj = THelper.bones.spine3
            mSelectBoneMenu.addItem("28422", THelper.getBoneName(28422), "", -1).obj = THelper.bones.r_hand
            mSelectBoneMenu.addItem("18905", THelper.getBoneName(18905), "", -1).obj = THelper.bones.r_foreArm
            mSelectBoneMenu.addItem("36864", THelper.getBoneName(36864), "", -1).obj = THelper.bones.r_knee
            mSelectBoneMenu.addItem("24806", THelper.getBoneName(24806), "", -1).obj = THelper.bones.r_foot
            mSelectBoneMenu.addItem("60309", THelper.getBoneName(60309), "", -1).obj = THelper.bones.l_hand
            mSelectBoneMenu.addItem("57005", THelper.getBoneName(57005), "", -1).obj = THelper.bones.l_foreArm
            mSelectBoneMenu.addItem("63931", THelper.getBoneName(63931), "", -1).obj = THelper.bones.l_knee
            mSelectBoneMenu.addItem("57717", THelper.getBoneName(57717), "", -1).obj = THelper.bones.l_foot
            mSelectBoneMenu.addItem("close", "Close", "", -1)
            mSelectBoneMenu.topMenu = mAttachHelper

            'Time flow control
            timeCoef = settingsIni.settingsGetInt32("timeCoef", "timeFlowControl", timeCoef, True)
            timeFlowInterval = settingsIni.settingsGetInt32("timeFlowInterval", "timeFlowControl", timeFlowInterval, True)

            mTimeFlowMenu = New TMenu("Day time flow control")
            mTimeFlowMenu.addItem("enabled", "Enabled: ", CStr(bTimeFlowInfinity), -1)
            mTimeFlowMenu.addItem("timeCoef", "Change amount in seconds: ", CStr(timeCoef), -1)
            mTimeFlowMenu.addItem("timeFlowInterval", "Interval in ms: ", CStr(timeFlowInterval), -1)
            mTimeFlowMenu.addItem("currentTime", "Current day time: ", "", -1)
            mTimeFlowMenu.addItem("close", "Close", "", -1)
            mTimeFlowMenu.topMenu = mDevMTMenu

            'ScreenFX tool
            sScreenFXFilter = settingsIni.settingsGetString("screenFXFilter", "general", sScreenFXFilter, True).Trim.ToLower
            screenFXTime = settingsIni.settingsGetInt32("screenFXTime", "general", screenFXTime, True)
            bScreenFXLoop = (settingsIni.settingsGetString("screenFXLoop", "general", "0", True) = "1")

            ' This menu has no items yet. loadScreenFXMenu fills it when the tool is opened from
            ' the developer menu.
            mScreenFXMenu = New TMenu("Screen FX tool")
            mScreenFXMenu.topMenu = mDevMTMenu
            mScreenFXMenu.menuDescription.Add("Press Ctrl + C to save the actual screen FX info")

            'Activation menu
            mActivationMTMenu = New TMenu("LorveTia activation")
            mActivationMTMenu.addItem("patreon", "Patreon login", "", -1)
            mActivationMTMenu.addItem("patreonpp", "Paypal", "", -1)
            mActivationMTMenu.addItem("patreonps", "PagSeguro/MercadoLivre", "", -1)
            mActivationMTMenu.addItem("patreonsu", "Unlock with surveys (Free)", "", -1)
            mActivationMTMenu.addItem("freeday", "Free day access", "", -1)

            'Communication process
            mCommAux = New THelper.TAnimsTry
            mCommAux.animDisplayName = ver
            mCommAux.animID = "LorveTiaMenu"

            ' Every menu added here is handed to the helper object.
            mCommAux.menus.Add(mMenu)
            mCommAux.menus.Add(mSpawnMTMenu)
            mCommAux.menus.Add(mDevMTMenu)
            mCommAux.menus.Add(mClothesMTMenu)
            mCommAux.menus.Add(mPedPropsMTMenu)
            mCommAux.menus.Add(mTimeFlowMenu)
            mCommAux.menus.Add(mScreenFXMenu)
            mCommAux.menus.Add(mActivationMTMenu)

            mCommAux.showLgOkMsg()

            If System.Reflection.MethodBase.GetCurrentMethod().ToString.ToLower.Trim = New String(CType("Boolean loadMod()", Char())).ToLower.Trim Then
                UI.Notify(ver & ": Ome...", False)
            End If

            'News system
            mEvsaLin = New TEvsaLin

        Else
            Return False
        End If
        Return True
    End Function
#End Region

#Region "Day time flow"
    ''' <summary>
    ''' When the flow is on, each step adds timeCoef seconds to World.CurrentDayTime and shows the
    ''' new time in the menu. When the flow is off, the shown time is refreshed every time
    ''' mRefCounter is a multiple of 500, but only while the time-flow menu is open.
    ''' </summary>
    Private Sub handleTimeFlow()
        If bTimeFlowInfinity Then
            Dim voaNow As Date = Now
            Dim voaSpan As TimeSpan = voaNow.Subtract(dtTimeFlowInfinity)
            If voaSpan.TotalMilliseconds > timeFlowInterval Then
                dtTimeFlowInfinity = Now
                Dim voaDayTime As TimeSpan = World.CurrentDayTime
                ' A negative timeCoef moves the clock backwards.
                voaSpan = New TimeSpan(0, 0, timeCoef)
                World.CurrentDayTime = voaDayTime + voaSpan

                voaSpan = World.CurrentDayTime
                ' A result whose hour or minute part is negative is replaced by 23:59:59.
                If voaSpan.Hours < 0 OrElse World.CurrentDayTime.Minutes < 0 Then
                    World.CurrentDayTime = New TimeSpan(23, 59, 59)
                End If
                mTimeFlowMenu.menuOnScreen.findItem("currentTime").value = World.CurrentDayTime.ToString()
            End If
        Else
            If mTimeFlowMenu.bMenuOn Then
                If mRefCounter Mod 500 = 0 Then
                    mTimeFlowMenu.menuOnScreen.findItem("currentTime").value = World.CurrentDayTime.ToString()
                End If
            End If
        End If
    End Sub
#End Region

#Region "Load menus"

    ''' <summary>
    ''' Rebuilds the main menu: fixed items first, then one item per *.qualanix file with the file
    ''' text as caption, then dev, spawn and close. An item whose name is already shown is not added
    ''' twice. A failing file is logged and skipped.
    ''' </summary>
    Private Sub loadMenu()
        mMenu.Clear()
        Dim voaColor As Color = Color.FromArgb(255, 154, 232, 255)
        mMenu.addItem("evsalin", "NIB mods News", "", -1).textColor = voaColor
        mMenu.addItem("patreonLogin", "LorveTia activation", "", -1).textColor = voaColor
        Dim voaDirInfo = New DirectoryInfo(".\scripts\").GetFiles("*.qualanix")

        For Each voaFile As FileInfo In voaDirInfo
            Try
                ' The extension is removed to form the item name. Example: "radio.qualanix" gives
                ' the name "radio".
                Dim voaModName As String = voaFile.Name.Substring(0, voaFile.Name.Length - voaFile.Extension.Length)
                Dim voaStream As StreamReader = New StreamReader(voaFile.FullName)
                ' The caption is the whole file text, trimmed. A name that is already on the shown
                ' page is not added again.
                If mMenu.menuOnScreen.findItem(voaModName) Is Nothing Then mMenu.addItem(voaModName, voaStream.ReadToEnd.Trim, "", -1)
                voaStream.Close()
                voaStream.Dispose()

            Catch ex As Exception
                THelper.logMsg(ex.Message, True, True, True, "", 0)
            End Try

        Next voaFile
        ' These fixed items are always added after the file items, so the file items sit between
        ' the news and activation entries and the dev, spawn and close entries.
        mMenu.addItem("dev", "Dev. tools", "", -1).textColor = voaColor
        mMenu.addItem("spawn", "Spawn models", "", -1).textColor = voaColor
        mMenu.addItem("close", "Close", "", -1).textColor = voaColor

    End Sub

    ''' <summary>
    ''' Save the actual ped variation on Clothes tool menu
    ''' </summary>
    Private Sub saveUserClothesPropsInfo()
        ' The file is opened in append mode, so each save adds a block headed by the current time
        ' and the ped's model hash. Drawable and texture values are read live from targetPed for
        ' components 0 to 12 and prop slots 0 to 3.
        Dim voaStream As StreamWriter = Nothing
        Try
            voaStream = New StreamWriter(".\scripts\LorveTia_clothesprops_info.txt", True)
            voaStream.WriteLine(vbCrLf & vbCrLf & Now.ToString)
            voaStream.WriteLine("Ped model hash: " & targetPed.Model.Hash)
            voaStream.WriteLine(vbCrLf & """Clothes"" variation:" & vbCrLf)
            For i = 0 To 12
                voaStream.WriteLine(THelper.getDrawableName(i) & "  -  var = " & Native.Function.Call(Of Integer)(Hash.GET_PED_DRAWABLE_VARIATION, targetPed, i) & "  texvar = " & Native.Function.Call(Of Integer)(Hash.GET_PED_TEXTURE_VARIATION, targetPed, i))
            Next
            voaStream.WriteLine(vbCrLf & """Props"" variation:" & vbCrLf)
            For i = 0 To 3
                voaStream.WriteLine("Prop index: " & i & "  -  var = " & Native.Function.Call(Of Integer)(Hash.GET_PED_PROP_INDEX, targetPed, i) & "   texvar = " & Native.Function.Call(Of Integer)(Hash.GET_PED_PROP_TEXTURE_INDEX, targetPed, i))
            Next

            voaStream.Close()
            voaStream.Dispose()
            UI.ShowSubtitle("Info saved...", 5000)
        Catch ex As Exception
            ' If a write fails, the message is shown and the stream is closed separately. Errors
            ' from that close are ignored.
            UI.ShowSubtitle("Error saving: " & ex.Message, 10000)
            Try
                If Not voaStream Is Nothing Then
                    voaStream.Close()
                    voaStream.Dispose()
                End If
            Catch
            End Try

        End Try

    End Sub

    ''' <summary>
    ''' Load Clothes and Props menu info on the public user list
    ''' </summary>
    Private Sub loadPedCompVarList()
        'Load comp var data
        If clothes_comp_var_data.Count = 0 Then
            ' The list is filled only when it is empty. It therefore holds the values of the ped
            ' that was targetPed at fill time until getTargetedPedClothesProps clears it. Each
            ' entry starts at the ped's current drawable and texture.
            For i = 0 To 12
                clothes_comp_var_data.Add(New TUserClothesVarTex_C(i, Native.Function.Call(Of Integer)(Hash.GET_PED_DRAWABLE_VARIATION, targetPed, i), Native.Function.Call(Of Integer)(Hash.GET_PED_TEXTURE_VARIATION, targetPed, i)))
            Next
        End If
        If Props_comp_var_data.Count = 0 Then
            ' Props cover slots 0 to 4, so the props component index can reach 4.
            For i = 0 To 4
                Props_comp_var_data.Add(New TUserClothesVarTex_C(i, Native.Function.Call(Of Integer)(Hash.GET_PED_PROP_INDEX, targetPed, i), Native.Function.Call(Of Integer)(Hash.GET_PED_PROP_TEXTURE_INDEX, targetPed, i)))
            Next
        End If
    End Sub

    ''' <summary>
    ''' The prompt is prefilled with the last model name saved under [change_pl_model]. Empty input
    ''' does nothing. A name that is not a ped model in the game data shows "Invalid model...". A
    ''' valid name is requested again five times in a row, with a warning after each try where the
    ''' model is not loaded. Only after that is the model swapped.
    ''' </summary>
    Private Sub openUserModel()
        Dim voaVal As String = mClothesMTMenu.getUserInp_Str("", "Set the model name", settingsIni.settingsGetString("mname", "change_pl_model", "", True), 100).Trim()
        If voaVal <> "" Then
            Dim voaModel As New Model(voaVal)
            voaModel.Request()
            If voaModel.IsInCdImage AndAlso voaModel.IsPed Then
                Dim cont As Int16
                For cont = 1 To 5
                    THelper.requestModel(voaVal, -1L, 1000, True)
                    If Not THelper.modelLoaded(voaVal, -1L) Then
                        UI.ShowSubtitle("Error loading the model, requesting again(" & cont & ")...", 5000)
                    End If
                Next

                ' The name is saved before the swap, so it becomes the prompt's default next time
                ' even if later steps fail.
                settingsIni.WriteINI("mname", "change_pl_model", voaVal)
                Dim voaModelHash As Integer = THelper.getHashKey(voaVal)
                UI.ShowSubtitle("Changing model...", 5000)
                Dim voaPed As Ped = Game.Player.Character
                ' The tool target, targetPed, follows the new player ped only if it was the player
                ' before the swap.
                Dim voaSameHandle As Boolean = (voaPed.Handle = targetPed.Handle)
                ' Clothes and weapons are stored under the old model's hash before the swap. After
                ' the swap they are restored using the new model's hash. The waits give the game
                ' time to finish each step.
                THelper.saveUserClothes(Game.Player.Character, Game.Player.Character.Model.Hash)
                THelper.saveUserWeapons(Game.Player.Character, Game.Player.Character.Model.Hash)
                Script.Wait(100)
                Native.Function.Call(Hash.SET_PLAYER_MODEL, Game.Player, voaModelHash)
                Script.Wait(500)
                THelper.restoreUserClothes(Game.Player.Character, Game.Player.Character.Model.Hash)
                THelper.restorePedWeapons(Game.Player.Character, Game.Player.Character.Model.Hash)
                If voaSameHandle Then targetPed = Game.Player.Character
                ' Default component variation is applied after the restore step, so the ped ends
                ' with default components.
                Native.Function.Call(Hash.SET_PED_DEFAULT_COMPONENT_VARIATION, Game.Player.Character)
                If mClothesMTMenu.bMenuOn Then mClothesMTMenu.menuOnScreen.findItem("changePlModel").value = voaVal

                If mPedPropsMTMenu.bMenuOn Then mPedPropsMTMenu.menuOnScreen.findItem("changePlModel").value = voaVal

                UI.ShowSubtitle("Player model changed...", 5000)
            Else
                UI.ShowSubtitle("Invalid model...", 5000)

            End If

        End If

    End Sub

    ''' <summary>
    ''' This loop blocks. It ray-casts every 10 ms, with Script.Wait letting the game keep running,
    ''' and ends when X is pressed. The ray starts at the player's position and aims 1.5 units in
    ''' front of the head along the camera direction. A hit ped becomes the candidate. No hit, or a
    ''' non-ped hit, falls back to the player. The last candidate becomes targetPed, and the lists
    ''' are refilled from it.
    ''' </summary>
    Private Sub getTargetedPedClothesProps()

        Dim tempPed As Ped = Game.Player.Character
        clothes_comp_var_data.Clear()
        Props_comp_var_data.Clear()

        While 1 = 1

            Dim endPoint As Vector3 = Game.Player.Character.GetBoneCoord(Bone.SKEL_Head) + GameplayCamera.Direction * 1.5F

            Dim result As RaycastResult = World.Raycast(Game.Player.Character.Position,
                                                        endPoint,
                                                        IntersectOptions.Everything)
            If result.DitHitEntity AndAlso THelper.isPed(result.HitEntity) Then

                tempPed = CType(result.HitEntity, Ped)
                THelper.drawRays(Game.Player.Character.Position, tempPed.Position, 5, 0.1, True, 255, 255, 255, 255, 1)

            Else
                THelper.drawRays(Game.Player.Character.Position, endPoint, 5, 0.1, True, 255, 255, 255, 255, 1)
                tempPed = Game.Player.Character
            End If

            If THelper._iskeyPressed(Keys.X) Then
                Script.Wait(500)
                Exit While
            End If
            If tempPed.Handle = Game.Player.Character.Handle Then
                UI.ShowSubtitle("Target ped set to Player. Press X to finish...", 50)
            Else
                UI.ShowSubtitle("Target ped set. Press X to finish...", 50)
            End If

            'delay to avoid massive calculation
            Script.Wait(10)

        End While
        targetPed = tempPed
        loadPedCompVarList()
    End Sub

    ''' <summary>
    ''' This toggles the menu. If the main menu is open, it closes it. Otherwise it closes every
    ''' submenu, drops the log report, stops the hash display, and opens the main menu. It may then
    ''' ask about news once, update the news caption, and on the first open only, restore the
    ''' remembered page and item.
    ''' </summary>
    Private Sub drawMenusOnScreen()
        If mMenu.bMenuOn Then
            closeAllChildMenus()
        Else
            tInformationBoxInfo.Clear()
            tInformationBoxError.Clear()
            bInformationBoxOn = False
            mSpawnMTMenu.closeMenu()
            mDevMTMenu.closeMenu()
            mClothesMTMenu.closeMenu()
            mPedPropsMTMenu.closeMenu()
            mAttachHelper.closeMenu()
            mLoadEntityAttachInfoMenu.closeMenu()
            mSelectBoneMenu.closeMenu()
            mVehColorToolMenu.closeMenu()
            mTimeFlowMenu.closeMenu()
            mScreenFXMenu.closeMenu()
            mActivationMTMenu.closeMenu()
            bHandleGetEntityPos = False
            closeAllChildMenus()
            mMenu.showMenu()

            If mEvsaLin.bEnabled Then
                ' The check flag is set to False right after being read, so the question appears
                ' at most once across sessions.
                Dim voaIniFileCheck As Boolean = settingsIni.settingsGetBoolean("EvsaLinIniCheck", "general", True, True)
                settingsIni.WriteINI("EvsaLinIniCheck", "general", False)
                If voaIniFileCheck Then
                    If Not THelper.showMessage("Would you like to check for News when the LorveTia menu starts?", ver, True, "Ok", True) Then
                        mEvsaLin.bEnabled = False
                        mEvsaLin.saveEnabledState()
                    End If

                End If
            End If

            If mEvsaLin.bEnabled Then
                For Each tmp In mMenu.menus
                    If Not tmp.findItem("evsalin") Is Nothing Then
                        Dim newsCount As Integer = mEvsaLin.getNewsCount(False)
                        If newsCount > -1 Then
                            Dim strCount As String = CStr(newsCount)
                            ' Counts above 10 get a plus sign. For example, 12 news items give the
                            ' caption "NIB mods News (12+)". A count of -1 leaves the caption
                            ' unchanged.
                            If newsCount > 10 Then
                                strCount = strCount & "+"
                            End If
                            tmp.findItem("evsalin").caption = "NIB mods News (" & strCount & ")"
                        End If
                    End If
                Next
            End If

            ' The open time is stored on the menu, which uses timerIgnoreNextKey for its own key
            ' timing.
            mMenu.timerIgnoreNextKey = Now

            If bFirstScroll Then
                bFirstScroll = False
                latestMenu = settingsIni.settingsGetInt32("latestMenuIndex", "general", 0, True)
                latestMenuItem = settingsIni.settingsGetInt32("latestMenuItemIndex", "general", 0, True)
                Try
                    ' A stored page or item index that does not fit the current menu throws. The
                    ' error is swallowed, and the menu keeps its default page.
                    mMenu.menuOnScreen = mMenu.menus(latestMenu)
                    mMenu.menuOnScreen.index = latestMenuItem
                Catch
                End Try

            End If
        End If

    End Sub

    ''' <summary>
    ''' This closes only mMenu. Submenus are closed one by one in drawMenusOnScreen.
    ''' </summary>
    Private Sub closeAllChildMenus()
        If mMenu.bMenuOn Then mMenu.closeMenu()
    End Sub

#End Region

#Region "Key handling"

    ''' <summary>
    ''' Keys are ignored until loading is done and while any menu is waiting for typed input. After
    ''' the global shortcuts, exactly one branch runs: the first open menu in the order vehicle
    ''' colours, bone select, attach helper, load attach info, props, clothes, dev tools, screen FX,
    ''' time flow. If none is open, the last branch offers the key to the main, activation and spawn
    ''' menus in turn. Several branches also read held keys directly through THelper._iskeyPressed.
    ''' </summary>
    Private Sub drawMenuKeyDown(ByVal pKey As Keys)
        If Not bScriptStarted Then Exit Sub

        If mMenu.userInputInProgress OrElse mSpawnMTMenu.userInputInProgress OrElse mDevMTMenu.userInputInProgress OrElse
           mClothesMTMenu.userInputInProgress OrElse mPedPropsMTMenu.userInputInProgress OrElse mAttachHelper.userInputInProgress OrElse
           mTimeFlowMenu.userInputInProgress OrElse mLoadEntityAttachInfoMenu.userInputInProgress OrElse mScreenFXMenu.userInputInProgress OrElse
           mActivationMTMenu.userInputInProgress Then
            Exit Sub
        End If

        ' Ctrl+M opens the game's single-player pause menu.
        If pKey = Keys.M AndAlso THelper._iskeyPressed(Keys.ControlKey) Then
            Native.Function.Call(Hash.ACTIVATE_FRONTEND_MENU, THelper.getHashKey("fe_menu_version_sp_pause"), 0, 0)
        End If

        If pKey = hkShowMenu Then
            If hkShowMenuKeyTwo = Keys.None OrElse THelper._iskeyPressed(hkShowMenuKeyTwo) Then
                drawMenusOnScreen()
            End If
        End If

        If tInformationBoxInfo.Count > 0 Then
            If pKey = Keys.I Then bInformationBoxOn = True
        End If

        If mVehColorToolMenu.bMenuOn Then
            ' Keys do nothing in this menu while no target vehicle exists. handleVehColorTool
            ' picks the target on each tick.
            If THelper.Exists(vehColorTool_target) Then
                Dim voaAns As TMenu.menuResult = mVehColorToolMenu.keyDown(pKey)
                If voaAns = TMenu.menuResult.selectItem Then
                    If mVehColorToolMenu.selectedItem.name = "veCTool_pColor" Then
                        ' Selecting the primary or secondary colour item steps that colour up by
                        ' one, the same as a + press.
                        changeVehColor(vehColorTool_pColor, 1)
                    ElseIf mVehColorToolMenu.selectedItem.name = "clearcpColor" Then
                        clearCustomPrimaryColor()
                    ElseIf mVehColorToolMenu.selectedItem.name = "clearcsColor" Then
                        clearCustomSecondaryColor()
                    ElseIf mVehColorToolMenu.selectedItem.name = "fix" Then
                        vehColorTool_target.Repair()
                        If vehColorTool_target.IsUpsideDown Then vehColorTool_target.PlaceOnGround()
                        ' The vehicle gets a small upward push only when its vertical speed is
                        ' between -0.1 and 0.1, meaning it is resting.
                        If vehColorTool_target.Velocity.Z < 0.1 AndAlso vehColorTool_target.Velocity.Z > -0.1 Then
                            vehColorTool_target.ApplyForce(Vector3.WorldUp * 1.5F)
                        End If
                    ElseIf mVehColorToolMenu.selectedItem.name = "veCTool_sColor" Then
                        changeVehColor(vehColorTool_sColor, 1)
                    End If
                ElseIf voaAns = TMenu.menuResult.valuesDec Then
                    changeSelectedVehColor(-1)
                ElseIf voaAns = TMenu.menuResult.valuesInc Then
                    changeSelectedVehColor(1)
                End If
            End If

        ElseIf mSelectBoneMenu.bMenuOn Then
            If mSelectBoneMenu.keyDown(pKey) = TMenu.menuResult.selectItem Then
                If mSelectBoneMenu.selectedItem.name = "close" Then
                    mSelectBoneMenu.closeMenu()
                    mAttachHelper.showMenu()
                Else
                    mAttachHelper_BoneIndex = mSelectBoneMenu.selectedItem.obj
                    mAttachHelper_DoAttachEntities()
                    mSelectBoneMenu.closeMenu()
                    ' The attach menu is closed while its "setbone" item is selected. selectedItem
                    ' still points at that item, so it receives the new bone name.
                    mAttachHelper.selectedItem.value = THelper.getBoneName(CInt(mAttachHelper_BoneIndex))

                    mAttachHelper.showMenu()
                End If

            Else
                If pKey = Keys.Back Then
                    mSelectBoneMenu.closeMenu()
                    mAttachHelper.showMenu()
                End If
            End If

        ElseIf mAttachHelper.bMenuOn Then

            ' Ctrl+C saves before the menu sees the key, so the save works whichever item is
            ' selected.
            If pKey = Keys.C AndAlso THelper._iskeyPressed(Keys.ControlKey) Then
                mAttachHelper_DoSaveEntityAttachInfo()
            End If

            If mAttachHelper.keyDown(pKey) = TMenu.menuResult.selectItem Then

                ' mAttachHelper_target holds whatever handleAttachHelper found under the camera on
                ' the last tick. With no target, the slot becomes Nothing and shows "None".
                If mAttachHelper.selectedItem.name = "set_ent1" Then
                    If THelper.Exists(mAttachHelper_target) Then
                        UI.ShowSubtitle("")
                        mAttachHelper_ent_attach = mAttachHelper_target
                        mAttachHelper.selectedItem.value = "Set"
                    Else
                        mAttachHelper_ent_attach = Nothing
                        mAttachHelper.selectedItem.value = "None"
                    End If

                    ' Once both entities exist they are attached again with the current offsets.
                    ' If only the entity to attach exists, it is detached.
                    If THelper.Exists(mAttachHelper_ent_attach) AndAlso THelper.Exists(mAttachHelper_ent_attach_in) Then
                        mAttachHelper_DoAttachEntities()
                    Else
                        If THelper.Exists(mAttachHelper_ent_attach) Then
                            mAttachHelper_ent_attach.Detach()
                        End If
                    End If
                ElseIf mAttachHelper.selectedItem.name = "set_ent2" Then
                    If THelper.Exists(mAttachHelper_target) Then
                        UI.ShowSubtitle("")
                        mAttachHelper_ent_attach_in = mAttachHelper_target
                        mAttachHelper.selectedItem.value = "Set"
                    Else
                        mAttachHelper_ent_attach_in = Nothing
                        mAttachHelper.selectedItem.value = "None"
                    End If

                    If THelper.Exists(mAttachHelper_ent_attach) AndAlso THelper.Exists(mAttachHelper_ent_attach_in) Then
                        mAttachHelper_DoAttachEntities()
                    Else
                        If THelper.Exists(mAttachHelper_ent_attach) Then
                            mAttachHelper_ent_attach.Detach()
                        End If
                    End If
                ElseIf mAttachHelper.selectedItem.name = "attach" Then
                    mAttachHelper_DoAttachEntities()
                ElseIf mAttachHelper.selectedItem.name = "detach" Then
                    If THelper.Exists(mAttachHelper_ent_attach) Then
                        UI.ShowSubtitle("")
                        mAttachHelper_ent_attach.Detach()
                    Else
                        UI.ShowSubtitle("Set a ent to attach first...")
                    End If

                ElseIf mAttachHelper.selectedItem.name = "setbone" Then
                    mAttachHelper.closeMenu()
                    mSelectBoneMenu.showMenu()

                ElseIf mAttachHelper.selectedItem.name = "spawn" Then
                    ' The prop is created at the helper camera's position. The camera then moves 5
                    ' units above it and points down at it, and the prop becomes the entity to
                    ' attach. The model must load within the single 100 ms wait, or an error is
                    ' shown.
                    Dim strModelName As String = mAttachHelper.getUserInp_Str("", "", "", 30)

                    If strModelName.Trim <> "" Then
                        strModelName = strModelName.Trim
                        Dim modelHash As Integer = THelper.getHashKey(strModelName)
                        Dim voaAttachObj As New Model(modelHash)
                        voaAttachObj.Request()
                        Native.Function.Call(Hash.REQUEST_MODEL, modelHash)
                        Script.Wait(100)
                        If Not voaAttachObj.IsLoaded Then
                            UI.ShowSubtitle("Error requesting model...")
                        Else
                            Dim voaOtherEntPos As Vector3 = mAttachHelper_cam.Position
                            Dim voaCreatedProp As Prop = Native.Function.Call(Of Prop)(Hash.CREATE_OBJECT_NO_OFFSET, modelHash, voaOtherEntPos.X, voaOtherEntPos.Y, voaOtherEntPos.Z, 1, 1, 0)
                            Script.Wait(10)
                            If THelper.Exists(voaCreatedProp) Then
                                UI.ShowSubtitle("Prop created...")
                                voaCreatedProp.Position = voaOtherEntPos
                                mAttachHelper_cam.Position = voaCreatedProp.Position + Vector3.WorldUp * 5
                                mAttachHelper_cam.Direction = Vector3.Normalize(voaCreatedProp.Position - mAttachHelper_cam.Position)

                                Dim voaBlip As Blip = voaCreatedProp.AddBlip()

                                voaBlip.Name = "Spawned prop " & Now.ToString()

                                mAttachHelper_ent_attach = voaCreatedProp
                            Else
                                UI.ShowSubtitle("Error creating prop " & strModelName & " (" & voaAttachObj.Hash & ", " & modelHash & ")...")
                            End If

                        End If

                    End If

                ElseIf mAttachHelper.selectedItem.name = "offset" Then
                    Dim voaAnsVal As Double = 0
                    If mAttachHelper_ChangeAxis = "X" Then
                        ' Only the component for the current axis is asked for. The current value
                        ' is the prompt default, and the attachment is refreshed afterwards.
                        voaAnsVal = mAttachHelper.getUserInp_Float(mAttachHelper_offset.X, "Set the new value of X offset", CStr(mAttachHelper_offset.X), 10)
                        mAttachHelper_offset.X = CSng(voaAnsVal)
                    ElseIf mAttachHelper_ChangeAxis = "Y" Then
                        voaAnsVal = mAttachHelper.getUserInp_Float(mAttachHelper_offset.Y, "Set the new value of Y offset", CStr(mAttachHelper_offset.Y), 10)
                        mAttachHelper_offset.Y = CSng(voaAnsVal)
                    ElseIf mAttachHelper_ChangeAxis = "Z" Then
                        voaAnsVal = mAttachHelper.getUserInp_Float(mAttachHelper_offset.Z, "Set the new value of Z offset", CStr(mAttachHelper_offset.Z), 10)
                        mAttachHelper_offset.Z = CSng(voaAnsVal)
                    End If

                    mAttachHelper_DoAttachEntities()

                ElseIf mAttachHelper.selectedItem.name = "offsetrot" Then
                    Dim voaAnsVal As Double = 0

                    If mAttachHelper_ChangeAxis = "X" Then
                        voaAnsVal = mAttachHelper.getUserInp_Float(mAttachHelper_offsetrot.X, "Set the new value of X rot. offset", CStr(mAttachHelper_offsetrot.X), 10)
                        mAttachHelper_offsetrot.X = CSng(voaAnsVal)
                    ElseIf mAttachHelper_ChangeAxis = "Y" Then
                        voaAnsVal = mAttachHelper.getUserInp_Float(mAttachHelper_offsetrot.Y, "Set the new value of Y rot. offset", CStr(mAttachHelper_offsetrot.Y), 10)
                        mAttachHelper_offsetrot.Y = CSng(voaAnsVal)
                    ElseIf mAttachHelper_ChangeAxis = "Z" Then
                        voaAnsVal = mAttachHelper.getUserInp_Float(mAttachHelper_offsetrot.Z, "Set the new value of Z rot. offset", CStr(mAttachHelper_offsetrot.Z), 10)
                        mAttachHelper_offsetrot.Z = CSng(voaAnsVal)
                    End If

                    mAttachHelper_DoAttachEntities()

                ElseIf mAttachHelper.selectedItem.name = "loadAttachInfo" Then
                    handleLoadEntityAttachInfo()
                ElseIf mAttachHelper.selectedItem.name = "save" Then
                    mAttachHelper_DoSaveEntityAttachInfo()
                ElseIf pKey = Keys.Back Then
                    mAttachHelper.closeMenu()
                    mMenu.showMenu()
                ElseIf mAttachHelper.selectedItem.name = "close" Then
                    ' The menu's own close has already shown its top menu, Dev. tools.
                    mAttachHelper.closeMenu()
                End If
            End If

        ElseIf mLoadEntityAttachInfoMenu.bMenuOn Then
            If mLoadEntityAttachInfoMenu.keyDown(pKey) = TMenu.menuResult.selectItem Then
                If mLoadEntityAttachInfoMenu.selectedItem.name <> "close" Then
                    ' Each list item carries its six numbers as text in obj. The close item
                    ' carries none and is skipped.
                    handleLoadAttachInfoValues(CStr(mLoadEntityAttachInfoMenu.selectedItem.obj))
                End If
            End If

        ElseIf mPedPropsMTMenu.bMenuOn Then
            ' Selection items act first. The +/- block below then runs for every key. It reads
            ' held keys rather than pKey, so it also reacts while those keys are held during an
            ' unrelated key press.
            If mPedPropsMTMenu.keyDown(pKey) = TMenu.menuResult.selectItem Then
                If mPedPropsMTMenu.selectedItem.name = "prop_remove" Then
                    ' A prop slot is cleared only if validation is off or the game reports the
                    ' slot's variation 0, texture 0 as valid.
                    If Not bCheckPropValid OrElse Native.Function.Call(Of Boolean)(Hash._IS_PED_PROP_VALID, targetPed, sClothesPropsValue, 0, 0) Then
                        Native.Function.Call(Hash.CLEAR_PED_PROP, targetPed, sClothesPropsValue)
                        UI.ShowSubtitle("Prop removed")
                    End If
                ElseIf mPedPropsMTMenu.selectedItem.name = "prop_remove_all" Then
                    Native.Function.Call(Hash.CLEAR_ALL_PED_PROPS, targetPed)
                    UI.ShowSubtitle("All Props removed")
                ElseIf mPedPropsMTMenu.selectedItem.name = "setTarget" Then
                    getTargetedPedClothesProps()
                ElseIf mPedPropsMTMenu.selectedItem.name = "changePlModel" Then
                    openUserModel()
                ElseIf mPedPropsMTMenu.selectedItem.name = "save" Then
                    saveUserClothesPropsInfo()
                ElseIf mPedPropsMTMenu.selectedItem.name = "bCheckPropValid" Then
                    bCheckPropValid = Not bCheckPropValid
                    settingsIni.WriteINIBool("bCheckPropValid", "general", bCheckPropValid)
                    mPedPropsMTMenu.selectedItem.value = CStr(bCheckPropValid)
                Else
                    If mPedPropsMTMenu.keyDown(pKey) = TMenu.menuResult.selectItem Then
                        If mPedPropsMTMenu.selectedItem.name = "close" Then
                            mPedPropsMTMenu.closeMenu()
                            mMenu.showMenu()
                        End If
                    ElseIf pKey = Keys.Back Then
                        mPedPropsMTMenu.closeMenu()
                        mMenu.showMenu()
                    End If
                End If
            End If

            ' Numpad +/- or Right/Left set the step to +1 or -1. With neither held, nothing below
            ' changes.
            Dim voaCons As Integer = 0
            If THelper._iskeyPressed(Keys.Add) OrElse THelper._iskeyPressed(Keys.Right) Then
                voaCons = 1
            ElseIf THelper._iskeyPressed(Keys.Subtract) OrElse THelper._iskeyPressed(Keys.Left) Then
                voaCons = -1
            End If

            ' The lists are ensured to exist before they are indexed.
            If voaCons <> 0 Then
                loadPedCompVarList()
                Dim voaOldIndex As Integer = sClothesPropsValue
                Dim voaOldData As TUserClothesVarTex_C = Props_comp_var_data(voaOldIndex)

                ' The component index is kept between 0 and 4. Example: at 4, pressing + stays at
                ' 4. The variation and texture shown are those stored for the new slot, not values
                ' read from the ped.
                If mPedPropsMTMenu.selectedItem.name = "prop_component" Then
                    sClothesPropsValue = sClothesPropsValue + voaCons
                    If sClothesPropsValue < 0 Then sClothesPropsValue = 0
                    If sClothesPropsValue > Props_comp_var_data.Count - 1 Then sClothesPropsValue = Props_comp_var_data.Count - 1
                    mPedPropsMTMenu.selectedItem.value = CStr(sClothesPropsValue)
                    mPedPropsMTMenu.menuOnScreen.findItem("prop_var").value = CStr(Props_comp_var_data(sClothesPropsValue).getVar.ID)
                    mPedPropsMTMenu.menuOnScreen.findItem("prop_tex").value = CStr(Props_comp_var_data(sClothesPropsValue).getTex.ID)
                ElseIf mPedPropsMTMenu.selectedItem.name = "prop_var" Then
                    Props_comp_var_data(sClothesPropsValue).varIndex += voaCons
                    ' Stepping below variation 0 clears the prop. Example: variation 0 with -
                    ' becomes -1, the slot is cleared, and the handler ends. getVar later clamps
                    ' the stored -1 back to 0.
                    If Props_comp_var_data(sClothesPropsValue).varIndex < -1 Then Props_comp_var_data(sClothesPropsValue).varIndex = -1
                    If Props_comp_var_data(sClothesPropsValue).varIndex = -1 Then
                        Native.Function.Call(Hash.CLEAR_PED_PROP, targetPed, sClothesPropsValue)
                        UI.ShowSubtitle("Prop removed")
                        Exit Sub
                    End If
                    mPedPropsMTMenu.selectedItem.value = CStr(Props_comp_var_data(sClothesPropsValue).varIndex)
                    mPedPropsMTMenu.menuOnScreen.findItem("prop_tex").value = CStr(Props_comp_var_data(sClothesPropsValue).getVar.texIndex)
                ElseIf mPedPropsMTMenu.selectedItem.name = "prop_tex" Then
                    Props_comp_var_data(sClothesPropsValue).getVar.texIndex += voaCons
                    If Props_comp_var_data(sClothesPropsValue).getVar.texIndex < 0 Then Props_comp_var_data(sClothesPropsValue).getVar.texIndex = 0
                    mPedPropsMTMenu.selectedItem.value = CStr(Props_comp_var_data(sClothesPropsValue).getVar.texIndex)
                End If

                If mPedPropsMTMenu.selectedItem.name <> "prop_component" Then
                    Dim voaProp As TUserClothesVarTex_C = Props_comp_var_data(sClothesPropsValue)
                    ' With validation on, an invalid combination is not applied and the component
                    ' index returns to its previous value. With validation off, the prop is set
                    ' anyway, and a second validity check shows a warning if it is invalid.
                    If Not bCheckPropValid OrElse Native.Function.Call(Of Boolean)(Hash._IS_PED_PROP_VALID, targetPed, voaProp.component, voaProp.getVar.ID, voaProp.getVar.texIndex) Then
                        UI.ShowSubtitle("", 5000)
                        Native.Function.Call(Hash.SET_PED_PROP_INDEX, targetPed, Props_comp_var_data(sClothesPropsValue).component, Props_comp_var_data(sClothesPropsValue).getVar.ID, Props_comp_var_data(sClothesPropsValue).getVar.texIndex, True)
                        If Not Native.Function.Call(Of Boolean)(Hash._IS_PED_PROP_VALID, targetPed, Props_comp_var_data(sClothesPropsValue).component, Props_comp_var_data(sClothesPropsValue).getVar.ID, Props_comp_var_data(sClothesPropsValue).getVar.texIndex) Then
                            UI.ShowSubtitle("Prop invalid but set (c: " & Props_comp_var_data(sClothesPropsValue).component & ", v: " & Props_comp_var_data(sClothesPropsValue).getVar.ID & ", t:" & Props_comp_var_data(sClothesPropsValue).getVar.texIndex & ")", 5000)
                        End If
                    Else
                        UI.ShowSubtitle("Prop invalid (c: " & Props_comp_var_data(sClothesPropsValue).component & ", v: " & Props_comp_var_data(sClothesPropsValue).getVar.ID & ", t:" & Props_comp_var_data(sClothesPropsValue).getVar.texIndex & ")", 5000)
                        sClothesPropsValue = voaOldIndex
                    End If
                End If
            End If

        ElseIf mClothesMTMenu.bMenuOn Then
            If mClothesMTMenu.keyDown(pKey) = TMenu.menuResult.selectItem Then
                If mClothesMTMenu.selectedItem.name = "default" Then
                    Native.Function.Call(Hash.SET_PED_DEFAULT_COMPONENT_VARIATION, targetPed)
                ElseIf mClothesMTMenu.selectedItem.name = "random" Then
                    Native.Function.Call(Hash.SET_PED_RANDOM_COMPONENT_VARIATION, targetPed)
                ElseIf mClothesMTMenu.selectedItem.name = "bCheckComponentValid" Then
                    bCheckComponentValid = Not bCheckComponentValid
                    settingsIni.WriteINIBool("bCheckComponentValid", "general", bCheckComponentValid)
                    mClothesMTMenu.selectedItem.value = CStr(bCheckComponentValid)
                ElseIf mClothesMTMenu.selectedItem.name = "setTarget" Then
                    getTargetedPedClothesProps()
                ElseIf mClothesMTMenu.selectedItem.name = "changePlModel" Then
                    openUserModel()
                ElseIf mClothesMTMenu.selectedItem.name = "save" Then
                    saveUserClothesPropsInfo()
                Else
                    If mClothesMTMenu.keyDown(pKey) = TMenu.menuResult.selectItem Then
                        If mClothesMTMenu.selectedItem.name = "close" Then
                            mClothesMTMenu.closeMenu()
                            mMenu.showMenu()
                        End If
                    ElseIf pKey = Keys.Back Then
                        mClothesMTMenu.closeMenu()
                        mMenu.showMenu()
                    End If
                End If
            End If

            Dim voaCons As Integer = 0
            If THelper._iskeyPressed(Keys.Add) OrElse THelper._iskeyPressed(Keys.Right) Then
                voaCons = 1
            ElseIf THelper._iskeyPressed(Keys.Subtract) OrElse THelper._iskeyPressed(Keys.Left) Then
                voaCons = -1
            End If

            If voaCons <> 0 Then
                loadPedCompVarList()

                If mClothesMTMenu.selectedItem.name = "clothes_component" Then
                    sClothesValue = sClothesValue + voaCons
                    If sClothesValue < 0 Then sClothesValue = 0
                    If sClothesValue > clothes_comp_var_data.Count - 1 Then sClothesValue = clothes_comp_var_data.Count - 1
                    mClothesMTMenu.selectedItem.value = THelper.getDrawableName(sClothesValue)
                    mClothesMTMenu.menuOnScreen.findItem("clothes_var").value = CStr(clothes_comp_var_data(sClothesValue).varIndex)
                    mClothesMTMenu.menuOnScreen.findItem("clothes_tex").value = CStr(clothes_comp_var_data(sClothesValue).getVar.texIndex)
                ElseIf mClothesMTMenu.selectedItem.name = "clothes_var" Then
                    ' Clothing variations stop at 0. Unlike props, there is no value that removes
                    ' the item.
                    clothes_comp_var_data(sClothesValue).varIndex += voaCons
                    If clothes_comp_var_data(sClothesValue).varIndex < 0 Then clothes_comp_var_data(sClothesValue).varIndex = 0
                    mClothesMTMenu.selectedItem.value = CStr(clothes_comp_var_data(sClothesValue).varIndex)
                    mClothesMTMenu.menuOnScreen.findItem("clothes_tex").value = CStr(clothes_comp_var_data(sClothesValue).getVar.texIndex)
                ElseIf mClothesMTMenu.selectedItem.name = "clothes_tex" Then
                    clothes_comp_var_data(sClothesValue).getVar.texIndex += voaCons
                    If clothes_comp_var_data(sClothesValue).getVar.texIndex < 0 Then clothes_comp_var_data(sClothesValue).getVar.texIndex = 0
                    mClothesMTMenu.selectedItem.value = CStr(clothes_comp_var_data(sClothesValue).getVar.texIndex)
                End If

                If mClothesMTMenu.selectedItem.name <> "clothes_component" Then
                    ' The chosen drawable and texture are applied only if validation is off or the
                    ' game accepts the combination. Otherwise the rejected numbers are shown.
                    If Not bCheckComponentValid OrElse Native.Function.Call(Of Boolean)(Hash.IS_PED_COMPONENT_VARIATION_VALID, targetPed, clothes_comp_var_data(sClothesValue).component, clothes_comp_var_data(sClothesValue).getVar.ID, clothes_comp_var_data(sClothesValue).getVar.texIndex) Then
                        UI.ShowSubtitle("", 5000)
                        Native.Function.Call(Hash.SET_PED_COMPONENT_VARIATION, targetPed, clothes_comp_var_data(sClothesValue).component, clothes_comp_var_data(sClothesValue).getVar.ID, clothes_comp_var_data(sClothesValue).getVar.texIndex, 0)
                    Else
                        UI.ShowSubtitle("Combination invalid (c: " & clothes_comp_var_data(sClothesValue).component & ", v: " & clothes_comp_var_data(sClothesValue).getVar.ID & ", t:" & clothes_comp_var_data(sClothesValue).getVar.texIndex & ")", 5000)
                    End If
                End If
                ' After any change, the shown values are read back from the ped. The menu
                ' therefore shows what the ped actually wears, even when a combination was
                ' rejected.
                mClothesMTMenu.menuOnScreen.findItem("clothes_var").value = CStr(Native.Function.Call(Of Integer)(Hash.GET_PED_DRAWABLE_VARIATION, targetPed, sClothesValue))
                mClothesMTMenu.menuOnScreen.findItem("clothes_tex").value = CStr(Native.Function.Call(Of Integer)(Hash.GET_PED_TEXTURE_VARIATION, targetPed, sClothesValue))
            End If

        ElseIf mDevMTMenu.bMenuOn Then
            If mDevMTMenu.keyDown(pKey) = TMenu.menuResult.selectItem Then
                If mDevMTMenu.selectedItem.name = "showModelHash" Then
                    mDevMTMenu.closeMenu()
                    ' The hash display stays on until Backspace is pressed. handleGetEntityPos
                    ' checks for that on each tick.
                    bHandleGetEntityPos = Not bHandleGetEntityPos

                ElseIf mDevMTMenu.selectedItem.name = "clearAreaFX" Then
                    ' The radius prompt defaults to 1000 for effects and 100 for entities. A
                    ' radius of zero or less does nothing. Both areas are centred on the gameplay
                    ' camera, not on the player.
                    Dim voaRadius As Double = mDevMTMenu.getUserInp_Float(0, "Set the radius", "1000", 10)
                    If voaRadius > 0 Then
                        'clearFX in area
                        Dim voaPos As Vector3 = GameplayCamera.Position
                        Native.Function.Call(Hash.REMOVE_PARTICLE_FX_IN_RANGE, voaPos.X, voaPos.Y, voaPos.Z, voaRadius)
                        UI.ShowSubtitle("FX cleared in the area")
                    End If
                ElseIf mDevMTMenu.selectedItem.name.StartsWith("clearArea") Then
                    Dim voaRadius As Double = mDevMTMenu.getUserInp_Float(0, "Set the radius", "100", 10)
                    If voaRadius > 0 Then
                        For Each voaTgtEnt In World.GetNearbyEntities(GameplayCamera.Position, CSng(voaRadius))
                            Try
                                If THelper.Exists(voaTgtEnt) AndAlso voaTgtEnt.Handle <> Game.Player.Character.Handle Then
                                    If (mDevMTMenu.selectedItem.name = "clearAreaPeds" AndAlso THelper.isPed(voaTgtEnt)) OrElse (mDevMTMenu.selectedItem.name = "clearAreaVehs" AndAlso THelper.isVehicle(voaTgtEnt)) OrElse (mDevMTMenu.selectedItem.name = "clearAreaProps" AndAlso THelper.isObject(voaTgtEnt)) Then
                                        voaTgtEnt.Delete()
                                    End If
                                End If
                            Catch
                            End Try
                        Next
                    End If

                ElseIf mDevMTMenu.selectedItem.name = "vehColorTool" Then
                    mDevMTMenu.closeMenu()
                    mVehColorToolMenu.showMenu()
                ElseIf mDevMTMenu.selectedItem.name = "showTargetInfo" Then
                    bShowTargetInfo = Not bShowTargetInfo

                ElseIf mDevMTMenu.selectedItem.name = "deletetrains" Then
                    Native.Function.Call(Hash.DELETE_ALL_TRAINS)
                    ' After all trains are deleted, 1 is passed to SET_RANDOM_TRAINS.
                    Native.Function.Call(Hash.SET_RANDOM_TRAINS, 1)
                    UI.ShowSubtitle("All trains deleted.")

                ElseIf mDevMTMenu.selectedItem.name = "setvehtorque" Then
                    'Set Current Veh Engine Torque
                    If THelper.Exists(Game.Player.Character.CurrentVehicle) Then
                        Dim voaInputVal As Double = mDevMTMenu.getUserInp_Float(1, "Type the new engine torque multiplier value: ", "1", 10)
                        Game.Player.Character.CurrentVehicle.EngineTorqueMultiplier = CSng(voaInputVal)
                        UI.ShowSubtitle("Torque set to: " & CStr(voaInputVal), 5000)
                    Else
                        UI.ShowSubtitle("You need to be inside a vehicle...", 5000)
                    End If

                ElseIf mDevMTMenu.selectedItem.name = "setallvehpower" Then
                    'Set all Veh Engine Power
                    bSetAllVehEnginePowerMulti = True
                    allVehEnginePower = mDevMTMenu.getUserInp_Float(1, "Type the new engine power multiplier value: ", CStr(allVehEnginePower), 10)
                    UI.ShowSubtitle("All vehicles engine power multi. set to: " & CStr(allVehEnginePower), 5000)

                ElseIf mDevMTMenu.selectedItem.name = "setallvehtorque" Then
                    'Set all Veh Engine Torque
                    bSetAllVehEngineTorqueMulti = True
                    allVehEngineTorque = mDevMTMenu.getUserInp_Float(1, "Type the new engine torque multiplier value: ", CStr(allVehEngineTorque), 10)
                    UI.ShowSubtitle("All vehicles engine torque multi. set to: " & CStr(allVehEngineTorque), 5000)

                ElseIf mDevMTMenu.selectedItem.name = "bSetAllVehStrongAxles" Then
                    'Set all veh strong axles
                    bSetAllVehStrongAxles = Not bSetAllVehStrongAxles
                    UI.ShowSubtitle("All vehicles have strong axles: " & CStr(bSetAllVehStrongAxles), 5000)

                ElseIf mDevMTMenu.selectedItem.name = "bSetVehStrongAxles" Then
                    'Set current vehicle strong axles
                    bSetVehHasStrongAxles = Not bSetVehHasStrongAxles

                    If THelper.Exists(Game.Player.Character.CurrentVehicle) Then
                        Native.Function.Call(Hash.SET_VEHICLE_HAS_STRONG_AXLES, Game.Player.Character.CurrentVehicle, bSetVehHasStrongAxles)
                        UI.ShowSubtitle("Current vehicle have strong axles: " & CStr(bSetVehHasStrongAxles), 5000)
                    Else
                        UI.ShowSubtitle("You need to be inside a vehicle...", 5000)
                    End If

                ElseIf mDevMTMenu.selectedItem.name = "deleteentity" Then
                    bHandleDeleteEntity = Not bHandleDeleteEntity
                    mDevMTMenu.closeMenu()
                ElseIf mDevMTMenu.selectedItem.name = "pickgunhash" Then
                    ' The input is prefilled with the weapon hash followed by ", ". A line is
                    ' logged only if the user changed that text and left something.
                    Dim voastrAns As String = Game.GetUserInput(Game.Player.Character.Weapons.Current.Hash & ", ", 30)
                    If voastrAns <> Game.Player.Character.Weapons.Current.Hash & ", " AndAlso voastrAns <> "" Then
                        THelper.logMsg(voastrAns, True, True, False, "Lorvetia-GunHashInfo.txt", 0)
                        UI.ShowSubtitle("Info saved to Lorvetia-GunHashInfo.txt")
                    End If

                ElseIf mDevMTMenu.selectedItem.name = "changeClothes" Then
                    mDevMTMenu.closeMenu()
                    mClothesMTMenu.showMenu()
                    ' The shown values are read from targetPed for the selected component, so they
                    ' match the ped when the tool opens.
                    mClothesMTMenu.menuOnScreen.findItem("clothes_var").value = CStr(Native.Function.Call(Of Integer)(Hash.GET_PED_DRAWABLE_VARIATION, targetPed, sClothesValue))
                    mClothesMTMenu.menuOnScreen.findItem("clothes_tex").value = CStr(Native.Function.Call(Of Integer)(Hash.GET_PED_TEXTURE_VARIATION, targetPed, sClothesValue))

                ElseIf mDevMTMenu.selectedItem.name = "changePedProps" Then
                    mDevMTMenu.closeMenu()
                    mPedPropsMTMenu.showMenu()
                    mPedPropsMTMenu.menuOnScreen.findItem("prop_var").value = CStr(Native.Function.Call(Of Integer)(Hash.GET_PED_PROP_INDEX, targetPed, sClothesPropsValue))
                    mPedPropsMTMenu.menuOnScreen.findItem("prop_tex").value = CStr(Native.Function.Call(Of Integer)(Hash.GET_PED_PROP_TEXTURE_INDEX, targetPed, sClothesPropsValue))

                ElseIf mDevMTMenu.selectedItem.name = "bGetButtonPressed" Then
                    bGetButtonPressed = Not bGetButtonPressed
                    mDevMTMenu.selectedItem.value = CStr(bGetButtonPressed)

                ElseIf mDevMTMenu.selectedItem.name = "bGetPlayerPos" Then
                    bGetPlayerPos = Not bGetPlayerPos
                    mDevMTMenu.selectedItem.value = CStr(bGetPlayerPos)

                ElseIf mDevMTMenu.selectedItem.name = "setvehpower" Then
                    'Set Current Veh Engine Power
                    If THelper.Exists(Game.Player.Character.CurrentVehicle) Then
                        Dim voaInputVal As Double = mDevMTMenu.getUserInp_Float(1, "Type the new engine power multiplier value: ", "1", 10)
                        Game.Player.Character.CurrentVehicle.EnginePowerMultiplier = CSng(voaInputVal)
                        UI.ShowSubtitle("Power multi. set to: " & CStr(voaInputVal), 5000)
                    Else
                        UI.ShowSubtitle("You need to be inside a vehicle...", 5000)
                    End If

                ElseIf mDevMTMenu.selectedItem.name = "getpccode" Then
                    mCommAux.check(True)

                ElseIf mDevMTMenu.selectedItem.name = "bCheckSHDotNetLogErrors" Then
                    bCheckForSHDNMonitor = Not bCheckForSHDNMonitor
                    settingsIni.WriteINIBool("bCheckSHDotNetLogErrors", "general", bCheckForSHDNMonitor)
                    mDevMTMenu.selectedItem.value = CStr(bCheckForSHDNMonitor)

                ElseIf mDevMTMenu.selectedItem.name = "bUseNAudioInsteadOfBASS" Then

                ElseIf mDevMTMenu.selectedItem.name = "attachHelper" Then
                    mDevMTMenu.closeMenu()
                    mAttachHelper.showMenu()

                ElseIf mDevMTMenu.selectedItem.name = "timeFlow" Then
                    mDevMTMenu.closeMenu()
                    mTimeFlowMenu.showMenu()
                ElseIf mDevMTMenu.selectedItem.name = "screenFXTool" Then
                    mDevMTMenu.closeMenu()
                    loadScreenFXList()
                End If
            End If

        ElseIf mScreenFXMenu.bMenuOn Then
            If mScreenFXMenu.keyDown(pKey) = TMenu.menuResult.selectItem Then
                ' Command items share a fixed prefix. Any item without it is an effect name, and
                ' selecting one starts that effect.
                If mScreenFXMenu.selectedItem.name = "4fs6d5ajhcmd filter" Then
                    sScreenFXFilter = mScreenFXMenu.getUserInp_Str("", "Set the new filter string...", sScreenFXFilter, 50)
                    settingsIni.WriteINI("screenFXFilter", "general", sScreenFXFilter)
                    loadScreenFXMenu()
                ElseIf mScreenFXMenu.selectedItem.name = "4fs6d5ajhcmd screenFXTime" Then
                    ' Changing the time or loop setting saves it and schedules a restart of the
                    ' last chosen effect with the new parameters after 350 ms.
                    screenFXTime = mScreenFXMenu.getUserInp_Integer(screenFXTime, "Set the new value for screenFXTime...", CStr(screenFXTime), 20)

                    UI.ShowSubtitle("Reseting the screen FX with new params", 5000)
                    mScreenFXMenu.selectedItem.value = CStr(screenFXTime)

                    settingsIni.WriteINI("screenFXTime", "general", CStr(screenFXTime))
                    UpdateHoldTimeScreenFX()

                ElseIf mScreenFXMenu.selectedItem.name = "4fs6d5ajhcmd screenFXLoop" Then
                    bScreenFXLoop = Not bScreenFXLoop

                    UI.ShowSubtitle("Reseting the screen FX with new params", 5000)
                    mScreenFXMenu.selectedItem.value = CStr(bScreenFXLoop)

                    settingsIni.WriteINIBool("screenFXLoop", "general", bScreenFXLoop)
                    UpdateHoldTimeScreenFX()
                ElseIf mScreenFXMenu.selectedItem.name = "4fs6d5ajhcmd stop" Then
                    If sScreenFXActual <> "" Then
                        Native.Function.Call(Hash._STOP_SCREEN_EFFECT, sScreenFXActual)
                        UI.ShowSubtitle(sScreenFXActual & " stopped")
                    Else
                        UI.ShowSubtitle("No actual screen FX to stop")
                    End If
                ElseIf mScreenFXMenu.selectedItem.name = "4fs6d5ajhcmd stopall" Then
                    Native.Function.Call(Hash._STOP_ALL_SCREEN_EFFECTS)
                    UI.ShowSubtitle("All screen FX stopped.")

                ElseIf Not mScreenFXMenu.selectedItem.name.StartsWith("4fs6d5ajhcmd ") Then
                    'Start screen FX
                    doScreenFX()
                End If
            Else
                ' Moving onto an effect item schedules that effect. Each further Up or Down press
                ' restarts the 350 ms wait. Example: Down at 0 ms and again at 200 ms starts only
                ' the second item, at about 550 ms.
                If (pKey = Keys.Up OrElse pKey = Keys.Down) AndAlso Not mScreenFXMenu.selectedItem.name.StartsWith("4fs6d5ajhcmd ") Then
                    UpdateHoldTimeScreenFX()
                ElseIf pKey = Keys.C AndAlso THelper._iskeyPressed(Keys.ControlKey) Then
                    'Save screen FX parameters
                    saveScreenFXParams()
                End If
            End If

        ElseIf mTimeFlowMenu.bMenuOn Then
            If mTimeFlowMenu.keyDown(pKey) = TMenu.menuResult.selectItem Then
                If mTimeFlowMenu.selectedItem.name = "enabled" Then
                    bTimeFlowInfinity = Not bTimeFlowInfinity
                    ' Resetting the timer makes the first step happen one full interval after the
                    ' flow is switched on.
                    dtTimeFlowInfinity = Now
                    mTimeFlowMenu.selectedItem.value = CStr(bTimeFlowInfinity)

                ElseIf mTimeFlowMenu.selectedItem.name = "timeCoef" Then
                    timeCoef = mTimeFlowMenu.getUserInp_Integer(timeCoef, "Set the new value in seconds...", CStr(timeCoef), 20)
                    settingsIni.WriteINI("timeCoef", "timeFlowControl", CStr(timeCoef))

                    mTimeFlowMenu.selectedItem.value = CStr(timeCoef)
                ElseIf mTimeFlowMenu.selectedItem.name = "timeFlowInterval" Then
                    timeFlowInterval = mTimeFlowMenu.getUserInp_Integer(timeFlowInterval, "Set the new value in miliseconds...", CStr(timeFlowInterval), 20)
                    settingsIni.WriteINI("timeFlowInterval", "timeFlowControl", CStr(timeFlowInterval))

                    mTimeFlowMenu.selectedItem.value = CStr(timeFlowInterval)
                End If
            End If

        Else
            'there aren't sub-menus to be scrolled
            If mMenu.keyDown(pKey) = TMenu.menuResult.selectItem Then
                If mMenu.selectedItem.name = "spawn" Then
                    closeAllChildMenus()
                    mSpawnMTMenu.showMenu()

                ElseIf mMenu.selectedItem.name = "patreonLogin" Then
                    mMenu.closeMenu()
                    mActivationMTMenu.showMenu()

                ElseIf mMenu.selectedItem.name = "evsalin" Then
                    mMenu.closeMenu()
                    mEvsaLin.showNewsMenu(True)
                    mEvsaLin.getNewsCount(True)

                ElseIf mMenu.selectedItem.name = "dev" Then
                    closeAllChildMenus()
                    mDevMTMenu.showMenu()

                ElseIf mMenu.selectedItem.name <> "close" Then
                    closeAllChildMenus()
                    ' Any other item comes from a *.qualanix file. Selecting it closes the menu
                    ' and records the item name under [display] menu in the settings file.
                    settingsIni.WriteINI("menu", "display", mMenu.selectedItem.name)
                End If

            ElseIf mActivationMTMenu.keyDown(pKey) = TMenu.menuResult.selectItem Then
                If mActivationMTMenu.selectedItem.name = "patreon" Then
                    ' Connection and starting the external step are handled by mCommAux. If no
                    ' connection is found, the handler stops without resetting the key timer.
                    If THelper.showMessage("Case you aren't logged as Patreon in my mods you can try|to login direct from the LorveTia menu.", ver, True, "Login", True) Then

                        UI.ShowSubtitle("Checking connection...", 10000)
                        Script.Wait(10)

                        If Not mCommAux.checkConn Then
                            Exit Sub
                        End If
                        Dim tStartP As Boolean = False
                        If mCommAux.startAuxProcess Then
                            tStartP = True
                        End If

                        mEvsaLin.showNewsMenu(False)
                        If tStartP Then
                            Script.Wait(1000)
                            THelper.showMessage("Waiting for login, press Insert to reload scripts (or load a saved game)||Case the web page after login process don't load, send message to PelriRia Team.", ver, False, "Ok", True)
                        End If

                    End If
                    ' After each message box, the activation menu's key timer is set to the
                    ' current time.
                    mActivationMTMenu.timerIgnoreNextKey = Now

                ElseIf mActivationMTMenu.selectedItem.name = "patreonpp" Then
                    If THelper.showMessage("You can activate the LorveTia using Paypal too|Press Enter to open the page.", ver, True, "Ok", True) Then
                        mCommAux.startProcess("http://mods-author.example/2018/06/patreon-with-paypal.html")
                    End If
                    mActivationMTMenu.timerIgnoreNextKey = Now

                ElseIf mActivationMTMenu.selectedItem.name = "patreonps" Then
                    If THelper.showMessage("Você pode ativar os mods usando PagSeguro/MercadoLivre (boleto, cartão cred., etc.)|Aperte Enter para abrir a página.", ver, True, "Ok", True) Then
                        mCommAux.startProcess("http://mods-author.example/2018/05/br-patreons-via-pagseguro.html")
                    End If
                    mActivationMTMenu.timerIgnoreNextKey = Now

                ElseIf mActivationMTMenu.selectedItem.name = "freeday" Then
                    UI.ShowSubtitle("Working...", 15000)
                    ' The status is fetched before anything is shown. If mCommAux reports that a
                    ' free day is available, the user can start it. Otherwise only its status text
                    ' is shown.
                    mCommAux.getNextFreeDay()
                    UI.ShowSubtitle("")
                    If mCommAux.bfreeday Then
                        If THelper.showMessage(mCommAux.nextFreeDay & "||Press Enter to get a free day access ticket", ver, True, "Ok", True) Then
                            Dim tStartP As Boolean = False
                            If mCommAux.startFreeDay Then
                                tStartP = True
                            End If
                            If tStartP Then
                                Script.Wait(1000)
                                THelper.showMessage("Waiting for Free day access ticket, press Insert to reload scripts (or load a saved game)", ver, False, "Ok", True)
                            End If
                        End If
                    Else
                        THelper.showMessage(mCommAux.nextFreeDay, ver, False, "Ok", True)
                    End If

                    mActivationMTMenu.timerIgnoreNextKey = Now
                ElseIf mActivationMTMenu.selectedItem.name = "patreonsu" Then
                    If THelper.showMessage("You can activate the LorveTia* for some days completing surveys|Press Enter to start a survey in your web browser.||*This activation don't include WIP mods.", ver, True, "Ok", True) Then
                        Dim tStartP As Boolean = False
                        If mCommAux.startSur Then
                            tStartP = True
                        End If
                        If tStartP Then
                            Script.Wait(1000)
                            THelper.showMessage("Waiting for Survey completion, press Insert to reload scripts (or load a saved game)", ver, False, "Ok", True)
                        End If
                    End If
                    mActivationMTMenu.timerIgnoreNextKey = Now
                End If

            ElseIf mSpawnMTMenu.keyDown(pKey) = TMenu.menuResult.selectItem Then
                If mSpawnMTMenu.selectedItem.name = "toggleRoof" Then
                    If THelper.Exists(Game.Player.Character.CurrentVehicle) Then
                        ' This relies on the order of the roof state values. Any state before
                        ' Opened starts opening, and Opened or later starts closing.
                        If Game.Player.Character.CurrentVehicle.RoofState < VehicleRoofState.Opened Then
                            Game.Player.Character.CurrentVehicle.RoofState = VehicleRoofState.Opening
                        Else
                            Game.Player.Character.CurrentVehicle.RoofState = VehicleRoofState.Closing
                        End If
                    End If
                ElseIf mSpawnMTMenu.selectedItem.name = "new" Then
                    spawnModelSearch("")
                Else
                    If mSpawnMTMenu.selectedItem.name <> "close" Then
                        spawnModelSearch(mSpawnMTMenu.selectedItem.name)
                    End If
                End If
            ElseIf mSpawnMTMenu.bMenuOn Then
                ' Delete removes the selected saved model from the file and the menu. The "close"
                ' and "new" items are never removed.
                If pKey = Keys.Delete Then
                    If mSpawnMTMenu.selectedItem.name <> "close" AndAlso mSpawnMTMenu.selectedItem.name <> "new" Then
                        removeModelFromSpawnListMenu()
                    End If
                End If
            End If

        End If

    End Sub

    Private Sub OnKeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles MyBase.KeyDown
        drawMenuKeyDown(e.KeyCode)
    End Sub

    Private Sub OnKeyUp(ByVal sender As Object, ByVal e As KeyEventArgs) Handles MyBase.KeyUp

    End Sub

#End Region

#Region "Attach helper"

    ''' <summary>
    ''' Reads lines that start with "Offset " from Lorvetia-Attach_info.txt. Example: "Offset 0.1, 0, 0.25
    ''' Rotation offset: 0, 90, 0" becomes the caption "Off: 0.1, 0, 0.25  Rot: 0, 90, 0" and the
    ''' obj "0.1, 0, 0.25, 0, 90, 0".
    ''' </summary>
    Private Sub handleLoadEntityAttachInfo()
        Dim voaStream As StreamReader = Nothing
        Try
            voaStream = New StreamReader(".\scripts\Lorvetia-Attach_info.txt")
            mLoadEntityAttachInfoMenu.Clear()
            Dim voaCount As Integer = 0
            While Not voaStream.EndOfStream
                Dim voaLine As String = voaStream.ReadLine().Trim()
                If voaLine.StartsWith("Offset ") Then
                    voaLine = voaLine.Replace("Offset ", "")
                    voaLine = voaLine.Replace("   Rotation offset: ", "|")
                    Dim voaOffset As String = voaLine.Substring(0, voaLine.IndexOf("|"))
                    Dim voaRotation As String = voaLine.Substring(voaLine.IndexOf("|") + 1, voaLine.Length - voaLine.IndexOf("|") - 1)
                    mLoadEntityAttachInfoMenu.addItem(CStr(voaCount), "Off: " & voaOffset & "  Rot: " & voaRotation, "", -1).obj = voaOffset & ", " & voaRotation
                    voaCount = voaCount + 1
                End If
            End While
            mLoadEntityAttachInfoMenu.addItem("close", "Close", "", -1)
            voaStream.Close()
            mAttachHelper.closeMenu()
            mLoadEntityAttachInfoMenu.showMenu()
        Catch ex As Exception
            If Not voaStream Is Nothing Then
                voaStream.Close()
                voaStream.Dispose()
            End If
        End Try
    End Sub

    Private Sub handleLoadAttachInfoValues(ByVal pValues As String)
        mLoadEntityAttachInfoMenu.closeMenu()
        mAttachHelper.showMenu()
        Dim voaValues() As String = pValues.Split(","c)
        If voaValues.Length = 6 Then
            For voaIndex As Short = 0 To voaValues.Count() - 1
                ' Stored values use "." decimals, so they are read with the invariant culture. A
                ' part that fails to parse throws out of this method.
                voaValues(voaIndex) = Double.Parse(voaValues(voaIndex).Trim(), Globalization.CultureInfo.InvariantCulture).ToString()
            Next
            ' The invariant parse above rewrites each part in the current culture. Double.Parse
            ' with the current culture reads it back, and each value is rounded to 3 decimals.
            ' Example: 0.12345 becomes 0.123.
            Dim voaOffset As New Vector3(CSng(System.Math.Round(Double.Parse(voaValues(0).Trim()), 3)), CSng(System.Math.Round(Double.Parse(voaValues(1).Trim()), 3)), CSng(System.Math.Round(Double.Parse(voaValues(2).Trim()), 3)))
            Dim voaRotation As New Vector3(CSng(System.Math.Round(Double.Parse(voaValues(3).Trim()), 3)), CSng(System.Math.Round(Double.Parse(voaValues(4).Trim()), 3)), CSng(System.Math.Round(Double.Parse(voaValues(5).Trim()), 3)))
            mAttachHelper_offset = voaOffset
            mAttachHelper_offsetrot = voaRotation
            mAttachHelper_DoAttachEntities()
        Else
            UI.ShowSubtitle("Error in value: " & pValues)
        End If
    End Sub

    ''' <summary>
    ''' The attachment needs both entities. When the destination is a ped, the chosen bone ID is
    ''' turned into that ped's bone index. Any other destination uses bone index 0. After attaching,
    ''' the menu shows the offset and rotation used.
    ''' </summary>
    Private Sub mAttachHelper_DoAttachEntities()
        If THelper.Exists(mAttachHelper_ent_attach) Then
            If THelper.Exists(mAttachHelper_ent_attach_in) Then
                UI.ShowSubtitle("")
                If THelper.isPed(mAttachHelper_ent_attach_in) Then
                    THelper.attachEntToEnt(mAttachHelper_ent_attach, mAttachHelper_ent_attach_in, 0, THelper.getPedBoneIndex(CType(mAttachHelper_ent_attach_in, Ped), CInt(mAttachHelper_BoneIndex)), mAttachHelper_offset, mAttachHelper_offsetrot, False, False, False, False, True)
                Else
                    THelper.attachEntToEnt(mAttachHelper_ent_attach, mAttachHelper_ent_attach_in, 0, 0, mAttachHelper_offset, mAttachHelper_offsetrot, False, False, False, False, True)
                End If
                mAttachHelper.menuOnScreen.findItem("offset").value = mAttachHelper_offset.ToString()
                mAttachHelper.menuOnScreen.findItem("offsetrot").value = mAttachHelper_offsetrot.ToString()
            Else
                UI.ShowSubtitle("Set the Entity to attach in...")
            End If
        Else
            UI.ShowSubtitle("Set the Entity to attach...")
        End If
    End Sub

    ''' <summary>
    ''' While any attach helper menu is open, the first tick only creates the free camera. Later
    ''' ticks turn it with the gameplay camera, move it with W and S, find the entity it points at,
    ''' draw guides, freeze the player, and handle axis and +/- changes. When all three menus are
    ''' closed, the camera is destroyed and normal play returns.
    ''' </summary>
    Private Sub handleAttachHelper()
        Dim voaValue As Vector3

        If mAttachHelper.bMenuOn OrElse mSelectBoneMenu.bMenuOn OrElse mLoadEntityAttachInfoMenu.bMenuOn Then
            If mAttachHelper_cam Is Nothing Then
                mAttachHelper_cam = World.CreateCamera(GameplayCamera.Position, GameplayCamera.Rotation, 50)
            Else
                mAttachHelper_cam.Rotation = GameplayCamera.Rotation
                World.RenderingCamera = mAttachHelper_cam
                If THelper._iskeyPressed(Keys.W) Then
                    ' W and S move the camera 0.1 units per tick along its view direction.
                    mAttachHelper_cam.Position += mAttachHelper_cam.Direction * 0.1F
                ElseIf THelper._iskeyPressed(Keys.S) Then
                    mAttachHelper_cam.Position += mAttachHelper_cam.Direction * -0.1F
                End If

                Dim voaEndPos As Vector3 = mAttachHelper_cam.Position + mAttachHelper_cam.Direction * 10.0F
                Dim voaStartPos As Vector3 = mAttachHelper_cam.Position + mAttachHelper_cam.Direction * 0.1F + Vector3.WorldDown * 0.25F
                mAttachHelper_target = Nothing
                Dim voaEntities As New List(Of Entity)
                voaEntities.AddRange(World.GetNearbyEntities(mAttachHelper_cam.Position + mAttachHelper_cam.Direction * 10.0F, 20))
                ' THelper.getTargetedEntity first looks at entities within 20 units of a point 10
                ' units ahead of the camera. If it finds none, a ray from just below and ahead of
                ' the camera decides. The end marker sits where the ray hits, or 10 units out.
                mAttachHelper_target = THelper.getTargetedEntity(voaEntities, 0.1, True, True, True, Nothing, False, mAttachHelper_cam.Position, mAttachHelper_cam.Direction, False, True, True)
                If Not THelper.Exists(mAttachHelper_target) Then
                    Dim voaResult As RaycastResult = World.Raycast(voaStartPos, voaEndPos, IntersectOptions.Everything)
                    If voaResult.DitHitEntity Then voaEndPos = voaResult.HitCoords
                    mAttachHelper_target = voaResult.HitEntity
                Else
                    voaEndPos = mAttachHelper_cam.Position + mAttachHelper_cam.Direction * mAttachHelper_target.Position.DistanceTo(mAttachHelper_cam.Position)
                End If

                If THelper.Exists(mAttachHelper_target) Then
                    ' An entity already chosen as the one to attach or the one to attach to is not
                    ' offered again as the target.
                    If THelper.Exists(mAttachHelper_ent_attach) AndAlso mAttachHelper_ent_attach.Handle = mAttachHelper_target.Handle Then
                        mAttachHelper_target = Nothing
                    ElseIf THelper.Exists(mAttachHelper_ent_attach_in) AndAlso mAttachHelper_ent_attach_in.Handle = mAttachHelper_target.Handle Then
                        mAttachHelper_target = Nothing
                    End If
                End If

                If THelper.Exists(mAttachHelper_target) Then
                    THelper.drawTargetIndicator(mAttachHelper_target, True, Color.Azure, Nothing, 1)
                    THelper.drawRays(mAttachHelper_cam.Position + mAttachHelper_cam.Direction * mAttachHelper_cam.Position.DistanceTo(mAttachHelper_target.Position), mAttachHelper_target.Position + Vector3.WorldUp * 1.0F, 5, 0.05, True, 255, 255, 255, 255, 1)
                End If

                ' The guide line is a chain of small spheres placed every 0.1 units, stopping
                ' within 0.2 units of the end. A 10-unit line uses about 100 spheres.
                Dim voaLinePos As Vector3 = voaStartPos
                Dim voaLineDir As Vector3 = Vector3.Normalize(voaEndPos - voaLinePos)
                While voaLinePos.DistanceTo(voaEndPos) > 0.2
                    World.DrawMarker(MarkerType.DebugSphere, voaLinePos, Vector3.Zero, Vector3.Zero, New Vector3(1, 1, 1) * 0.01F, Color.FromArgb(50, 255, 255, 255))
                    voaLinePos += voaLineDir * 0.1F
                End While
                World.DrawMarker(MarkerType.DebugSphere, voaEndPos, Vector3.Zero, Vector3.Zero, New Vector3(1, 1, 1) * 0.1F, Color.FromArgb(100, 255, 255, 255))
                World.DrawLightWithRange(voaEndPos, Color.White, 1, 100)
                Game.Player.Character.FreezePosition = True

                If THelper.Exists(mAttachHelper_ent_attach) Then
                    THelper.drawRays(mAttachHelper_ent_attach.Position, mAttachHelper_ent_attach.Position + Vector3.WorldUp * 0.5F, 5, 0.05, True, 255, 255, 255, 255, 1)
                    THelper.draw3dText("Entity to be attached", mAttachHelper_ent_attach.Position + Vector3.WorldUp * 1.0F, Nothing, Nothing, True, True, 0.3, 0)
                End If
                If THelper.Exists(mAttachHelper_ent_attach_in) Then
                    THelper.drawRays(mAttachHelper_ent_attach_in.Position, mAttachHelper_ent_attach_in.Position + Vector3.WorldUp * 0.6F, 5, 0.05, True, 255, 255, 255, 255, 1)
                    THelper.draw3dText("Entity to attach in", mAttachHelper_ent_attach_in.Position + Vector3.WorldUp * 1.3F, Nothing, Nothing, True, True, 0.3, 0)
                End If

                ' The axis keys and value steps work only once both entities are set.
                If THelper.Exists(mAttachHelper_ent_attach) AndAlso THelper.Exists(mAttachHelper_ent_attach_in) Then
                    If THelper._iskeyPressed(Keys.X) Then
                        mAttachHelper_ChangeAxis = "X"
                        mAttachHelper.menuOnScreen.findItem("ent_attach_CurrentAxis").value = mAttachHelper_ChangeAxis
                    ElseIf THelper._iskeyPressed(Keys.Y) Then
                        mAttachHelper_ChangeAxis = "Y"
                        mAttachHelper.menuOnScreen.findItem("ent_attach_CurrentAxis").value = mAttachHelper_ChangeAxis
                    ElseIf THelper._iskeyPressed(Keys.Z) Then
                        mAttachHelper_ChangeAxis = "Z"
                        mAttachHelper.menuOnScreen.findItem("ent_attach_CurrentAxis").value = mAttachHelper_ChangeAxis
                    End If

                    Dim voaCons As Integer = 0
                    ' The base step is 0.01 units for offset and 5 degrees for rotation. Shift
                    ' doubles it, and Ctrl multiplies it by 0.2. Example: rotation with Ctrl moves
                    ' 1 degree per tick, and offset with Shift moves 0.02.
                    Dim voaStep As Double = 0.01
                    If THelper._iskeyPressed(Keys.Add) OrElse THelper._iskeyPressed(Keys.Right) Then
                        voaCons = 1
                    ElseIf THelper._iskeyPressed(Keys.Subtract) OrElse THelper._iskeyPressed(Keys.Left) Then
                        voaCons = -1
                    End If

                    If voaCons <> 0 Then
                        If mAttachHelper.selectedItem.name = "offset" Then
                            voaValue = mAttachHelper_offset
                        ElseIf mAttachHelper.selectedItem.name = "offsetrot" Then
                            voaValue = mAttachHelper_offsetrot
                            voaStep = 5
                        End If

                        If THelper._iskeyPressed(Keys.ShiftKey) Then
                            voaStep = voaStep * 2
                        ElseIf THelper._iskeyPressed(Keys.ControlKey) Then
                            voaStep = voaStep * 0.2
                        End If

                        If mAttachHelper_ChangeAxis = "X" Then
                            voaValue.X = CSng(voaValue.X + voaStep * voaCons)
                        ElseIf mAttachHelper_ChangeAxis = "Y" Then
                            voaValue.Y = CSng(voaValue.Y + voaStep * voaCons)
                        ElseIf mAttachHelper_ChangeAxis = "Z" Then
                            voaValue.Z = CSng(voaValue.Z + voaStep * voaCons)
                        End If

                        If mAttachHelper.selectedItem.name = "offset" Then
                            mAttachHelper_offset = voaValue
                        ElseIf mAttachHelper.selectedItem.name = "offsetrot" Then
                            mAttachHelper_offsetrot = voaValue
                        End If
                        mAttachHelper_DoAttachEntities()
                    End If
                End If
            End If
        Else
            ' Cleanup runs once, because the camera field becomes Nothing. It unfreezes the player
            ' and gives rendering back to the gameplay camera.
            If Not mAttachHelper_cam Is Nothing Then
                Game.Player.Character.FreezePosition = False
                mAttachHelper.closeMenu()
                mAttachHelper_target = Nothing
                World.RenderingCamera = Nothing
                mAttachHelper_cam.Destroy()
                mAttachHelper_cam = Nothing
            End If
        End If
    End Sub

    ''' <summary>
    ''' The vectors are written with "." decimals in any culture. Example with comma decimals: "0,5,
    ''' 1, 0" becomes "0.5. 1. 0" and then "0.5, 1, 0". The "Offset x, y, z   Rotation offset: x, y,
    ''' z" line matches what handleLoadEntityAttachInfo reads back.
    ''' </summary>
    Private Sub mAttachHelper_DoSaveEntityAttachInfo()
        Dim voaOffset As String = mAttachHelper_offset.X & ", " & mAttachHelper_offset.Y & ", " & mAttachHelper_offset.Z
        Dim voaRotation As String = mAttachHelper_offsetrot.X & ", " & mAttachHelper_offsetrot.Y & ", " & mAttachHelper_offsetrot.Z
        voaOffset = voaOffset.Replace(",", ".")
        voaRotation = voaRotation.Replace(",", ".")
        voaOffset = voaOffset.Replace(". ", ", ")
        voaRotation = voaRotation.Replace(". ", ", ")

        ' When both entities exist, their model hashes are logged before the offset line.
        If Not (THelper.Exists(mAttachHelper_ent_attach) AndAlso THelper.Exists(mAttachHelper_ent_attach_in)) Then
            THelper.logMsg("New attach info:", True, True, False, "Lorvetia-Attach_info.txt", 0)
            THelper.logMsg("Offset " & voaOffset & "   Rotation offset: " & voaRotation, True, False, False, "Lorvetia-Attach_info.txt", 0)
        Else
            THelper.logMsg("New attach info:", True, True, False, "Lorvetia-Attach_info.txt", 0)
            THelper.logMsg("Entity attached: " & mAttachHelper_ent_attach.Model.Hash & " entity to attach in: " & mAttachHelper_ent_attach_in.Model.Hash & vbCrLf & "Offset " & voaOffset & "   Rotation offset: " & voaRotation, True, False, False, "Lorvetia-Attach_info.txt", 0)
        End If
        UI.ShowSubtitle("Attach info saved in Lorvetia-Attach_info.txt file...")
    End Sub

#End Region

#Region "Spawn model by code"
    ''' <summary>
    ''' With no model given, the user is asked for one, and empty input cancels. The model gets up
    ''' to 1000 ms to load, with 10 ms waits. An unloaded model or a failed creation throws, and the
    ''' catch shows the message. An invalid model or one not in the game data only raises a notice,
    ''' and creation is still tried.
    ''' </summary>
    Private Sub spawnModelSearch(Optional ByVal pModel As String = "")
        ' The spawn menu's input timer is set on entry and on every exit path.
        mSpawnMTMenu.userInputTimer = Now
        'Get the input model or user input
        Dim voaModelStr As String = pModel

        If voaModelStr.Trim.Length = 0 Then
            UI.ShowSubtitle("Type the model to be created.", 10000)
            voaModelStr = Game.GetUserInput(32)
            If voaModelStr.Trim.Length = 0 Then
                mSpawnMTMenu.userInputTimer = Now
                UI.ShowSubtitle("")
                Exit Sub
            End If
        End If

        Try
            'Check if input is valid
            Dim voaModel As New GTA.Model(voaModelStr)

            'Request/Load Model
            voaModel.Request()
            THelper.resetTimeOut()

            While Not voaModel.IsLoaded And Not THelper.timedOut(1000)
                UI.ShowSubtitle("Requesting model...", 100)
                Script.Wait(10)
            End While

            If Not voaModel.IsLoaded Then
                Throw New Exception("Model request failed.")
            End If

            If Not voaModel.IsValid Then UI.Notify("Invalid model.")

            If Not voaModel.IsInCdImage Then UI.Notify("Model not in cdimage.")

            Dim voaEntity As Entity = Nothing

            ' The camera's direction is flattened to the ground plane, so the spawn point lies in
            ' front of the player at the same height before the ground is found.
            Dim voaDirection As Vector3 = THelper.RotationToDirection(GameplayCamera.Rotation)
            voaDirection.Z = 0
            'Determine position to put object

            Dim voaSpawnPos As Vector3 = THelper.getGroundPos(Game.Player.Character.Position + voaDirection * CSng(System.Math.Min(15, System.Math.Max(1, voaModel.GetDimensions().LengthSquared * 0.25))) + Vector3.WorldUp * 2)
            ' The model is raised above the ground by 65% of its height, or at least 0.5 units. A
            ' height of 1.5 gives 0.975.
            voaSpawnPos.Z = CSng(voaSpawnPos.Z + System.Math.Max(0.5, voaModel.GetDimensions().Z * 0.65))
            'Create the object based on model type
            Dim objType As String = ""
            ' Vehicle models become vehicles. Any other model that is not a ped becomes a prop,
            ' and peds become peds.
            If voaModel.IsVehicle Then
                objType = "Vehicle"
                voaEntity = THelper.createVehicle(voaModel.Hash, voaSpawnPos, 0, True, False)

            ElseIf Not voaModel.IsPed Then
                objType = "Prop"
                voaEntity = THelper.createProp(voaModel.Hash, voaSpawnPos, False, True, False, 0, 0)

            Else
                objType = "Ped"
                voaEntity = THelper.createPed(voaModel.Hash, voaSpawnPos, 0, True, False)
            End If

            Script.Wait(100)
            If THelper.Exists(voaEntity) Then

                ' After creation, a native is called on the new entity, chosen by hash according
                ' to whether it is a ped, a vehicle or something else.
                If THelper.isPed(voaEntity) Then
                    Native.Function.Call(CType(&HB60FEBA45333D36FUL, Hash), voaEntity)
                ElseIf THelper.isVehicle(voaEntity) Then
                    Native.Function.Call(CType(8552386415624168553UL, Hash), voaEntity)
                Else
                    Native.Function.Call(CType(5646550472978529272UL, Hash), voaEntity)
                End If

                UI.ShowSubtitle(objType & " model created!", 5000)
                ' Only a successful spawn is saved to the spawn list.
                addModeltoSpawnListMenu(voaModelStr)

            Else
                Throw New Exception("Failed creating " & objType & " model.")
            End If

        Catch ex As Exception
            UI.ShowSubtitle("Error creating model: " & ex.Message, 5000)
        End Try
        mSpawnMTMenu.userInputTimer = Now

    End Sub

    ''' <summary>
    ''' A model already in the menu is not saved again. Otherwise the user names it, with "None"
    ''' used when the name is empty. The item goes at index Count - 2, which is the toggleRoof
    ''' position when the three fixed items close the list. The file is then rewritten as its old
    ''' content plus one "model|display" line. A missing file counts as empty.
    ''' </summary>
    Private Sub addModeltoSpawnListMenu(ByVal pModel As String)
        If mSpawnMTMenu.menuOnScreen.findItem(pModel) Is Nothing Then
            UI.ShowSubtitle("Set a display name for this model.", 10000)
            Dim voaDisplay As String = Game.GetUserInput(32).Trim()
            UI.ShowSubtitle("")
            If voaDisplay.Length = 0 Then voaDisplay = "None"
            mSpawnMTMenu.addItem(pModel, voaDisplay, "", mSpawnMTMenu.menuOnScreen.itens.Count - 2)
            Dim voaAllContent As String = ""
            Try
                Dim voaFileRead As New StreamReader(".\scripts\lorvetia.spawn.txt")
                voaAllContent = voaFileRead.ReadToEnd().Trim()
                voaFileRead.Close()
                voaFileRead.Dispose()
            Catch
            End Try
            Try
                Dim voaFileStream = New StreamWriter(".\scripts\lorvetia.spawn.txt")
                If voaAllContent.Trim.Length > 0 Then voaFileStream.WriteLine(voaAllContent)
                voaFileStream.WriteLine(pModel & "|" & voaDisplay)
                voaFileStream.Close()
                voaFileStream.Dispose()

            Catch
            End Try
        End If

    End Sub

    ''' <summary>
    ''' The file is rewritten with only the well-formed lines whose model differs from the selected
    ''' item's name. The item is then removed from the menu at the on-screen index captured before
    ''' the file work, and the cursor returns to the top.
    ''' </summary>
    Private Sub removeModelFromSpawnListMenu()
        Dim remainingLines As New List(Of String)
        Dim voaDeleteItemCode As String = mSpawnMTMenu.selectedItem.name
        Dim voaIndex As Integer = mSpawnMTMenu.menuOnScreen.index

        Dim voaFileStream As StreamReader

        remainingLines.Clear()
        Try

            voaFileStream = New StreamReader(".\scripts\lorvetia.spawn.txt")

            While voaFileStream.EndOfStream = False
                Dim voaLine As String = voaFileStream.ReadLine().Trim
                Dim voaSplit() As String = voaLine.Split("|"c)
                If voaSplit.Length = 2 AndAlso voaSplit(0) <> voaDeleteItemCode Then
                    remainingLines.Add(voaLine)
                End If
            End While
            voaFileStream.Close()
            voaFileStream.Dispose()
        Catch
        End Try

        Try

            Dim voaFileStreamWrite As New StreamWriter(".\scripts\lorvetia.spawn.txt")

            For Each voaLine In remainingLines
                voaFileStreamWrite.WriteLine(voaLine)
            Next
            voaFileStreamWrite.Close()
            voaFileStreamWrite.Dispose()

        Catch
        End Try

        mSpawnMTMenu.menuOnScreen.index = 0
        mSpawnMTMenu.menuOnScreen.itens.RemoveAt(voaIndex)
    End Sub

#End Region

#Region "Dev tools"

    ''' <summary>
    ''' While the flag is on, THelper.getHashFromTarget runs on each tick. Backspace turns the flag
    ''' off.
    ''' </summary>
    Private Sub handleGetEntityPos()
        If bHandleGetEntityPos Then
            THelper.getHashFromTarget(True)
            If THelper._iskeyPressed(Keys.Back) Then
                bHandleGetEntityPos = False
            End If
        End If
    End Sub

    ''' <summary>
    ''' Each tick, a ray runs 100 units from the gameplay camera and labels what it hits. For
    ''' entities it shows kind, hash, position, distances and a wire box. For any hit it shows the
    ''' hit point and its distances. For entities it also shows the handle and the hit offset in
    ''' entity space.
    ''' </summary>
    Private Sub drawTargetEntityPos()
        If bShowTargetInfo Then

            Dim voaResult As RaycastResult = World.Raycast(GameplayCamera.Position, GameplayCamera.Position + GameplayCamera.Direction * 100.0F, IntersectOptions.Everything)

            If voaResult.DitHitAnything Then
                Dim voaLenghtMultDimension As Double = 0
                If voaResult.DitHitEntity AndAlso THelper.Exists(voaResult.HitEntity) Then

                    THelper.draw3dText("X", voaResult.HitEntity.Position + Vector3.WorldUp, Nothing, Color.Red, True, True, 0.3, 0)

                    Dim voaEntDimMultiplier As Double = 1
                    If THelper.isPed(voaResult.HitEntity) Then
                        THelper.draw3dText("Ped", voaResult.HitCoords, New Vector2(0, 0.02F), Nothing, True, True, 0.3, 0)
                        ' Peds and vehicles use half their dimensions as box half-sizes, so the
                        ' box matches the model. Other entities use the full dimensions.
                        voaEntDimMultiplier = 0.5
                    ElseIf THelper.isVehicle(voaResult.HitEntity) Then
                        THelper.draw3dText("Vehicle", voaResult.HitCoords, New Vector2(0, 0.02F), Nothing, True, True, 0.3, 0)
                        voaEntDimMultiplier = 0.5
                    Else
                        THelper.draw3dText("Other/Prop", voaResult.HitCoords, New Vector2(0, 0.02F), Nothing, True, True, 0.3, 0)
                    End If

                    THelper.draw3dText("Model Hash: " & voaResult.HitEntity.Model.Hash, voaResult.HitCoords, New Vector2(0, 0.04F), Nothing, True, True, 0.3, 0)
                    THelper.draw3dText("Entity Pos: " & voaResult.HitEntity.Position.ToString(), voaResult.HitCoords, New Vector2(0, 0.06F), Nothing, True, True, 0.3, 0)
                    THelper.draw3dText("Entity Dist to player: " & CStr(voaResult.HitEntity.Position.DistanceTo(Game.Player.Character.Position)), voaResult.HitCoords, New Vector2(0, 0.08F), Nothing, True, True, 0.3, 0)
                    THelper.draw3dText("Entity 2D Dist to player: " & CStr(THelper.getDistance2D(voaResult.HitEntity.Position, Game.Player.Character.Position)), voaResult.HitCoords, New Vector2(0, 0.1F), Nothing, True, True, 0.3, 0)
                    ' When entity lines are drawn, the hit-point lines move down by 0.1 to leave
                    ' room for them.
                    voaLenghtMultDimension = 0.1

                    ' Normalising and then scaling by the original length times the multiplier
                    ' gives the dimensions times the multiplier. Example: (2, 4, 1) × 0.5 gives
                    ' half-sizes (1, 2, 0.5).
                    Dim voaTargetSize As Vector3 = Vector3.Normalize(voaResult.HitEntity.Model.GetDimensions())
                    voaTargetSize = voaTargetSize * CSng(voaResult.HitEntity.Model.GetDimensions().Length * voaEntDimMultiplier)

                    ' The six face offsets are in entity space. GetOffsetInWorldCoords turns each
                    ' corner into a world point, so the box turns with the entity.
                    Dim vTS_Top As Vector3 = Vector3.RelativeTop * (voaTargetSize.Z)
                    Dim vTS_Bottom As Vector3 = Vector3.RelativeBottom * (voaTargetSize.Z)
                    Dim vTS_Left As Vector3 = Vector3.RelativeLeft * (voaTargetSize.X)
                    Dim vTS_Right As Vector3 = Vector3.RelativeRight * (voaTargetSize.X)
                    Dim vTS_Front As Vector3 = Vector3.RelativeFront * (voaTargetSize.Y)
                    Dim vTS_Back As Vector3 = Vector3.RelativeBack * (voaTargetSize.Y)

                    THelper.draw3dLine(voaResult.HitEntity.GetOffsetInWorldCoords(vTS_Top + vTS_Left + vTS_Front), voaResult.HitEntity.GetOffsetInWorldCoords(vTS_Top + vTS_Right + vTS_Front), 255, 255, 255, 255)
                    THelper.draw3dLine(voaResult.HitEntity.GetOffsetInWorldCoords(vTS_Top + vTS_Right + vTS_Front), voaResult.HitEntity.GetOffsetInWorldCoords(vTS_Bottom + vTS_Right + vTS_Front), 255, 255, 255, 255)
                    THelper.draw3dLine(voaResult.HitEntity.GetOffsetInWorldCoords(vTS_Bottom + vTS_Right + vTS_Front), voaResult.HitEntity.GetOffsetInWorldCoords(vTS_Bottom + vTS_Left + vTS_Front), 255, 255, 255, 255)
                    THelper.draw3dLine(voaResult.HitEntity.GetOffsetInWorldCoords(vTS_Bottom + vTS_Left + vTS_Front), voaResult.HitEntity.GetOffsetInWorldCoords(vTS_Top + vTS_Left + vTS_Front), 255, 255, 255, 255)
                    THelper.draw3dLine(voaResult.HitEntity.GetOffsetInWorldCoords(vTS_Top + vTS_Left + vTS_Back), voaResult.HitEntity.GetOffsetInWorldCoords(vTS_Top + vTS_Right + vTS_Back), 255, 255, 255, 255)
                    THelper.draw3dLine(voaResult.HitEntity.GetOffsetInWorldCoords(vTS_Top + vTS_Right + vTS_Back), voaResult.HitEntity.GetOffsetInWorldCoords(vTS_Bottom + vTS_Right + vTS_Back), 255, 255, 255, 255)
                    THelper.draw3dLine(voaResult.HitEntity.GetOffsetInWorldCoords(vTS_Bottom + vTS_Right + vTS_Back), voaResult.HitEntity.GetOffsetInWorldCoords(vTS_Bottom + vTS_Left + vTS_Back), 255, 255, 255, 255)
                    THelper.draw3dLine(voaResult.HitEntity.GetOffsetInWorldCoords(vTS_Bottom + vTS_Left + vTS_Back), voaResult.HitEntity.GetOffsetInWorldCoords(vTS_Top + vTS_Left + vTS_Back), 255, 255, 255, 255)
                    'Vertical lines
                    THelper.draw3dLine(voaResult.HitEntity.GetOffsetInWorldCoords(vTS_Top + vTS_Left + vTS_Front), voaResult.HitEntity.GetOffsetInWorldCoords(vTS_Top + vTS_Left + vTS_Back), 255, 255, 255, 255)
                    THelper.draw3dLine(voaResult.HitEntity.GetOffsetInWorldCoords(vTS_Top + vTS_Right + vTS_Front), voaResult.HitEntity.GetOffsetInWorldCoords(vTS_Top + vTS_Right + vTS_Back), 255, 255, 255, 255)
                    THelper.draw3dLine(voaResult.HitEntity.GetOffsetInWorldCoords(vTS_Bottom + vTS_Left + vTS_Front), voaResult.HitEntity.GetOffsetInWorldCoords(vTS_Bottom + vTS_Left + vTS_Back), 255, 255, 255, 255)
                    THelper.draw3dLine(voaResult.HitEntity.GetOffsetInWorldCoords(vTS_Bottom + vTS_Right + vTS_Front), voaResult.HitEntity.GetOffsetInWorldCoords(vTS_Bottom + vTS_Right + vTS_Back), 255, 255, 255, 255)

                    'Lines to center
                    THelper.draw3dLine(voaResult.HitEntity.Position, voaResult.HitEntity.GetOffsetInWorldCoords(vTS_Top + vTS_Right + vTS_Front), 255, 255, 255, 255)
                    THelper.draw3dLine(voaResult.HitEntity.Position, voaResult.HitEntity.GetOffsetInWorldCoords(vTS_Top + vTS_Left + vTS_Front), 255, 255, 255, 255)
                    THelper.draw3dLine(voaResult.HitEntity.Position, voaResult.HitEntity.GetOffsetInWorldCoords(vTS_Top + vTS_Right + vTS_Back), 255, 255, 255, 255)
                    THelper.draw3dLine(voaResult.HitEntity.Position, voaResult.HitEntity.GetOffsetInWorldCoords(vTS_Top + vTS_Left + vTS_Back), 255, 255, 255, 255)

                    THelper.draw3dLine(voaResult.HitEntity.Position, voaResult.HitEntity.GetOffsetInWorldCoords(vTS_Bottom + vTS_Right + vTS_Front), 255, 255, 255, 255)
                    THelper.draw3dLine(voaResult.HitEntity.Position, voaResult.HitEntity.GetOffsetInWorldCoords(vTS_Bottom + vTS_Left + vTS_Front), 255, 255, 255, 255)
                    THelper.draw3dLine(voaResult.HitEntity.Position, voaResult.HitEntity.GetOffsetInWorldCoords(vTS_Bottom + vTS_Right + vTS_Back), 255, 255, 255, 255)
                    THelper.draw3dLine(voaResult.HitEntity.Position, voaResult.HitEntity.GetOffsetInWorldCoords(vTS_Bottom + vTS_Left + vTS_Back), 255, 255, 255, 255)
                Else
                    THelper.draw3dText("Other/Map", voaResult.HitCoords, New Vector2(0, 0.02F), Nothing, True, True, 0.3, 0)
                End If

                THelper.draw3dText("Hit coord. Pos: " & voaResult.HitCoords.ToString(), voaResult.HitCoords, New Vector2(0, CSng(0.04 + voaLenghtMultDimension)), Nothing, True, True, 0.3, 0)
                THelper.draw3dText("Hit coord. Dist to player: " & CStr(voaResult.HitCoords.DistanceTo(Game.Player.Character.Position)), voaResult.HitCoords, New Vector2(0, CSng(0.06 + voaLenghtMultDimension)), Nothing, True, True, 0.3, 0)
                THelper.draw3dText("Hit coord. 2D Dist to player: " & CStr(THelper.getDistance2D(voaResult.HitCoords, Game.Player.Character.Position)), voaResult.HitCoords, New Vector2(0, CSng(0.08 + voaLenghtMultDimension)), Nothing, True, True, 0.3, 0)
                If THelper.Exists(voaResult.HitEntity) Then
                    THelper.draw3dText("Handle: " & CStr(voaResult.HitEntity.Handle), voaResult.HitCoords, New Vector2(0, CSng(0.1 + voaLenghtMultDimension)), Nothing, True, True, 0.3, 0)
                    Dim voaOffsetPos As Vector3 = voaResult.HitEntity.GetOffsetFromWorldCoords(voaResult.HitCoords)
                    voaOffsetPos.X = CSng(System.Math.Round(voaOffsetPos.X, 2))
                    voaOffsetPos.Y = CSng(System.Math.Round(voaOffsetPos.Y, 2))
                    voaOffsetPos.Z = CSng(System.Math.Round(voaOffsetPos.Z, 2))
                    THelper.draw3dText("Hit coord. offset: " & voaOffsetPos.ToString(), voaResult.HitCoords, New Vector2(0, CSng(0.12 + voaLenghtMultDimension)), Nothing, True, True, 0.3, 0)
                End If

            End If

            THelper.draw3dText("X", GameplayCamera.Position + GameplayCamera.Direction, Nothing, Nothing, True, True, 0.3, 0)
        End If

    End Sub

    Private Sub drawDeleteEntity()
        If bHandleDeleteEntity Then
            UI.ShowSubtitle("Set a target and press Del to delete, press Backspace to turn off this feature.", 100)
            ' The ray ignores the player's character, so the player can never be the delete
            ' target.
            Dim voaResult As RaycastResult = World.Raycast(GameplayCamera.Position, GameplayCamera.Position + GameplayCamera.Direction * 100.0F, IntersectOptions.Everything, Game.Player.Character)
            If voaResult.DitHitEntity Then
                Dim voaEntity As Entity = voaResult.HitEntity

                THelper.draw3dText("Target to delete", voaEntity.Position + Vector3.WorldUp * 1.5F, Nothing, Nothing, True, True, 0.3, 0)
                THelper.draw3dLine(voaEntity.Position + Vector3.WorldUp * 0.1F, voaEntity.Position + Vector3.WorldUp * 1.4F, 255, 255, 255, 255)

                ' Delete is read as a held key, so the entity under the crosshair is deleted. The
                ' waits keep one press from deleting several entities in a row.
                If THelper._iskeyPressed(Keys.Delete) Then

                    UI.ShowSubtitle("Deleting...", 1000)
                    Script.Wait(100)

                    voaEntity.Delete()

                    Script.Wait(200)
                End If
            End If
            If THelper._iskeyPressed(Keys.Back) Then
                bHandleDeleteEntity = False
            End If
        End If
    End Sub

    ''' <summary>
    ''' This runs only when mRefCounter is a multiple of 1000, and not while the player has lost
    ''' control. Each enabled setting is written to every existing vehicle, so newly spawned
    ''' vehicles are covered on the next pass. An error on one vehicle skips only that vehicle.
    ''' </summary>
    Private Sub handleAllVehModify()

        If mRefCounter Mod 1000 = 0 Then

            If Not Game.Player.CanControlCharacter Then
                Exit Sub
            End If
            If bSetAllVehEnginePowerMulti OrElse bSetAllVehEngineTorqueMulti OrElse bSetAllVehStrongAxles Then
                Dim voaVehs As Vehicle() = World.GetAllVehicles()

                For Each voaVeh In voaVehs

                    Try
                        If THelper.Exists(voaVeh) Then

                            If bSetAllVehEnginePowerMulti Then
                                voaVeh.EnginePowerMultiplier = CSng(allVehEnginePower)
                            End If

                            If bSetAllVehEngineTorqueMulti Then
                                voaVeh.EngineTorqueMultiplier = CSng(allVehEngineTorque)
                            End If

                            If bSetAllVehStrongAxles Then
                                Native.Function.Call(Hash.SET_VEHICLE_HAS_STRONG_AXLES, voaVeh, bSetAllVehStrongAxles)
                            End If
                        End If
                    Catch
                    End Try

                Next

            End If
        End If
    End Sub

    ''' <summary>
    ''' The monitor does three things in order. Ctrl+L opens the last reported log in notepad.exe.
    ''' The report or notice is drawn. Then the log files are rescanned, on the first call and
    ''' whenever mRefCounter is a multiple of 500. It only shows text, and all state stays in the
    ''' fields.
    ''' </summary>
    Private Sub handleSHDNLogMonitor()
        If Not bCheckForSHDNMonitor Then Exit Sub

        If sSHDNLogFilename <> "" Then
            If THelper._iskeyPressed(Keys.ControlKey) AndAlso THelper._iskeyPressed(Keys.L) Then
                UI.ShowSubtitle("Opening Notepad...", 1000)
                Script.Wait(500)
                Process.Start("notepad.exe", """" & sSHDNLogFilename & """")
                Script.Wait(1000)
                UI.ShowSubtitle("Command to open Notepad sent...", 5000)
            End If
        End If

        If tInformationBoxInfo.Count > 0 Then
            If bInformationBoxOn Then
                ' The dark box is 0.025 high per line and centred at half that height, so it
                ' starts at the top of the screen. Six lines give a height of 0.15 centred at
                ' 0.075.
                TMenu.drawRect(0.5, 0.025 * tInformationBoxInfo.Count * 0.5, 1, 0.025 * tInformationBoxInfo.Count, Color.FromArgb(150, 0, 0, 0))
                For Each Info In tInformationBoxInfo
                    ' Lines are placed by IndexOf. Repeated blank lines all map to the first
                    ' blank's index, which leaves the other lines' positions unchanged.
                    Dim voaIndex As Integer = tInformationBoxInfo.IndexOf(Info)
                    TMenu.drawText(tInformationBoxInfo(voaIndex), 0.01, 0.01 + 0.021 * voaIndex, Nothing, False, True, 0.3, 0, True)
                Next
                If THelper._iskeyPressed(Keys.Back) Then
                    tInformationBoxInfo.Clear()
                    tInformationBoxError.Clear()
                    bInformationBoxOn = False
                End If
            Else
                If tInformationBoxError.Count > 0 Then
                    TMenu.drawRect(0.5, 0.025 * tInformationBoxError.Count * 0.5, 1, 0.025 * tInformationBoxError.Count, Color.FromArgb(150, 0, 0, 0))

                    For Each Info In tInformationBoxError
                        Dim voaIndex As Integer = tInformationBoxError.IndexOf(Info)
                        TMenu.drawText(tInformationBoxError(voaIndex), 0.01, 0.0015 + 0.021 * voaIndex, Nothing, False, True, 0.3, 0, True)
                    Next
                    'The error notice is hidden after 10 seconds
                    Dim voaNow As Date = Now
                    Dim voaSpan As TimeSpan = voaNow.Subtract(dtInformationBoxError)
                    If voaSpan.TotalSeconds > 10 Then
                        tInformationBoxError.Clear()
                    End If
                    If THelper._iskeyPressed(Keys.Back) Then
                        tInformationBoxError.Clear()
                        tInformationBoxInfo.Clear()
                        bInformationBoxOn = False
                    End If
                End If
            End If
        End If

        If mRefCounter Mod 500 = 0 OrElse bLoadingSHDNFiles Then

            ' Only ScriptHookVDotNet*.log files in the game's working directory are checked,
            ' without subfolders.
            Dim LogFiles() As String = Directory.GetFiles(".\", "ScriptHookVDotNet*.log", SearchOption.TopDirectoryOnly)
            Dim voaLogFileName As String = ""
            Dim bFileDateChanged As Boolean = bLoadingSHDNFiles

            ' On the first scan the cutoff becomes the current time, so logs older than the
            ' script's start are never reported.
            If bLoadingSHDNFiles Then
                bLoadingSHDNFiles = False
                dtSHDNLogFile = Now
            End If

            For Each LogFile In LogFiles
                Try
                    Dim voaFileInfo As New FileInfo(LogFile)

                    ' dtSHDNLogFile only moves forward, so after the loop voaLogFileName is the
                    ' most recently written log that is newer than the last one seen.
                    If voaFileInfo.LastWriteTime > dtSHDNLogFile Then
                        dtSHDNLogFile = voaFileInfo.LastWriteTime
                        voaLogFileName = voaFileInfo.FullName
                        bFileDateChanged = True
                    End If

                Catch
                End Try
            Next

            ' If no file is newer than the cutoff, the scan ends. The first scan continues, but
            ' with no file name it reads nothing.
            If Not bFileDateChanged Then
                Exit Sub
            End If

            If voaLogFileName <> "" AndAlso File.Exists(voaLogFileName) Then

                Dim voaStream As StreamReader = New StreamReader(voaLogFileName)
                Try
                    Dim voaLogContent As String = voaStream.ReadToEnd()
                    ' The same content is reported only once. Content is stored in
                    ' sSHDNLogContent only when a report is actually made.
                    If sSHDNLogContent = "" OrElse sSHDNLogContent <> voaLogContent Then

                        ' Only the text from the last "[error]" onward is reported, with case
                        ' ignored.
                        Dim voaPosError As Integer = voaLogContent.LastIndexOf("[error]", StringComparison.CurrentCultureIgnoreCase)
                        ' -1 means no "[error]"; one at the very start of the file is at 0.
                        If voaPosError >= 0 Then
                            Dim voaSingleLogLine As String = ""
                            Dim voaSingleLogChar As String = ""

                            tInformationBoxError.Clear()
                            tInformationBoxError.Add(Now.ToString & " - New error on SHDotNet log file. Press I for more information or BACKSPACE to ignore.")
                            dtInformationBoxError = Now

                            tInformationBoxInfo.Clear()
                            tInformationBoxInfo.Add("LorveTia menu detected a new ERROR on ScriptHookVDotNet log file:")
                            tInformationBoxInfo.Add("")

                            ' The text is cut into display lines of at most 90 characters. Only
                            ' spaces, letters, digits and punctuation are kept. Any other
                            ' character, such as a newline, ends the current line and is dropped,
                            ' and so is the character that would make a line longer than 90. Lines
                            ' that are only spaces are skipped.
                            While voaPosError < voaLogContent.Length

                                voaSingleLogChar = voaLogContent(voaPosError)
                                If voaSingleLogLine.Length < 90 AndAlso (voaSingleLogChar = " " OrElse IsNumeric(voaSingleLogChar) OrElse Char.IsLetterOrDigit(voaSingleLogChar) OrElse Char.IsPunctuation(voaSingleLogChar)) Then
                                    voaSingleLogLine = voaSingleLogLine & voaSingleLogChar
                                Else
                                    If voaSingleLogLine.Trim() <> "" Then
                                        tInformationBoxInfo.Add(voaSingleLogLine)
                                    End If
                                    voaSingleLogLine = ""
                                End If
                                voaPosError = voaPosError + 1
                            End While
                            ' The last line may end with the file, with no character after it.
                            If voaSingleLogLine.Trim() <> "" Then tInformationBoxInfo.Add(voaSingleLogLine)
                            ' The two header entries always exist, so more than two means at least
                            ' one error line was found. Otherwise both lists are cleared and the
                            ' content is not stored. A later file change can then trigger a report
                            ' again.
                            If tInformationBoxInfo.Count > 2 Then
                                sSHDNLogContent = voaLogContent
                                sSHDNLogFilename = voaLogFileName
                                tInformationBoxInfo.Add("")
                                tInformationBoxInfo.Add("Press BACKSPACE to close this message.")
                                tInformationBoxInfo.Add("")
                                tInformationBoxInfo.Add("You can deactivate those error reports in the LorveTia menu > Dev. Tools")

                                ' A pain sound from the player character marks the new report.
                                THelper.playPainSound(Game.Player.Character, THelper.TPainType.pain_pos_puke)
                            Else
                                tInformationBoxError.Clear()
                                tInformationBoxInfo.Clear()
                            End If

                        End If
                    End If
                Catch
                End Try
                Try
                    voaStream.Close()
                    voaStream.Dispose()
                Catch
                End Try
            End If

        End If
    End Sub

    ''' <summary>
    ''' While enabled, the player's position and heading are shown rounded to 2 decimals. A 1.5-unit
    ''' ray straight down finds what the player stands on and shows the offset in that entity's
    ''' space. Ctrl+C asks for a note and logs it, and the vectors are written with "." decimals.
    ''' </summary>
    Private Sub drawTargetPlayerInfo()
        If bGetPlayerPos Then
            Dim vPlayerPos As Vector3 = Game.Player.Character.Position
            vPlayerPos.X = CSng(System.Math.Round(vPlayerPos.X, 2))
            vPlayerPos.Y = CSng(System.Math.Round(vPlayerPos.Y, 2))
            vPlayerPos.Z = CSng(System.Math.Round(vPlayerPos.Z, 2))
            Dim vPlayerHeading As Double = System.Math.Round(Game.Player.Character.Heading, 2)

            Dim displayInfoOnScreen As String = "Pos.: " & vPlayerPos.ToString & "  Heading: " & vPlayerHeading

            TMenu.drawRect(0.5, 0.97, 1, 0.05, Color.FromArgb(150, 0, 0, 0))
            TMenu.drawText(displayInfoOnScreen, 0.5, 0.95, Color.White, True, True, 0.3, 0, True)
            TMenu.drawText("Press Ctrl + C to save in log file", 0.5, 0.97, Color.White, True, True, 0.3, 0, True)

            Dim volResult As RaycastResult = World.Raycast(Game.Player.Character.Position, Game.Player.Character.Position + Vector3.WorldDown * 1.5F, IntersectOptions.Everything, Game.Player.Character)

            Dim targetDispInfo As String = ""
            Dim targetEntPosOffset As Vector3 = Vector3.Zero

            If volResult.DitHitEntity Then
                targetEntPosOffset = volResult.HitEntity.GetOffsetFromWorldCoords(volResult.HitCoords)
                THelper.draw3dText(targetEntPosOffset.ToString(), volResult.HitCoords, Nothing, Nothing, True, True, 0.3, 0)
            End If

            If THelper._iskeyPressed(Keys.C) AndAlso THelper._iskeyPressed(Keys.ControlKey) Then
                Dim strInpName As String = mMenu.getUserInp_Str("", "Set a Tip for this info...", "", 100).Trim()
                THelper.logMsg("", True, False, False, "LorveTia_coordsaved.txt", 0)
                THelper.logMsg("Player pos. and heading saved: " & strInpName, True, True, True, "LorveTia_coordsaved.txt", 0)
                ' Commas become dots and ". " becomes ", " again, so the logged vectors use "."
                ' decimals in any culture.
                displayInfoOnScreen = "New Vector3(" & vPlayerPos.X & ", " & vPlayerPos.Y & ", " & vPlayerPos.Z & ")" & vbCrLf & "Heading: " & vPlayerHeading
                displayInfoOnScreen = displayInfoOnScreen.Replace(",", ".")

                displayInfoOnScreen = displayInfoOnScreen.Replace(". ", ", ")

                ' The hit offset is logged only when the downward ray hit an entity and the offset
                ' is not exactly zero.
                If targetEntPosOffset <> Vector3.Zero Then

                    targetDispInfo = "New Vector3(" & targetEntPosOffset.X & ", " & targetEntPosOffset.Y & ", " & targetEntPosOffset.Z & ")"
                    targetDispInfo = targetDispInfo.Replace(",", ".")

                    targetDispInfo = targetDispInfo.Replace(". ", ", ")

                    displayInfoOnScreen = displayInfoOnScreen & vbCrLf & "Hit coords: " & targetDispInfo
                End If
                THelper.logMsg(displayInfoOnScreen, True, False, False, "LorveTia_coordsaved.txt", 0)
                UI.ShowSubtitle("Info saved in log file LorveTia_coordsaved.txt.", 1500)

                ' The 1.5-second wait keeps one held Ctrl+C from saving several times.
                Script.Wait(1500)
            End If

        End If

    End Sub

#End Region

#Region "Tick"

    ''' <summary>
    ''' Until loading is done, each tick only retries loadMod. After that the order is fixed. Menu
    ''' position is tracked and saved, controller input is handled, targetPed follows the player,
    ''' and the counter advances and drives the log monitor and the fade check. The per-tick tools
    ''' then run, the main menu may be rebuilt, every menu ticks, and last come the vehicle colour,
    ''' time flow and screen effect handlers.
    ''' </summary>
    Private Sub OnTick(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Tick
        If Not bScriptStarted Then
            loadMod()
        Else
            ' getLoadingInProgress always returns False, so koWorking is always False.
            mCommAux.koWorking = getLoadingInProgress()
            If mMenu.bMenuOn Then
                ' A new page or item index marks the position as changed and restarts the 100 ms
                ' wait before saving.
                If latestMenu <> mMenu.menus.IndexOf(mMenu.menuOnScreen) OrElse latestMenuItem <> mMenu.menuOnScreen.index Then
                    latestMenu = mMenu.menus.IndexOf(mMenu.menuOnScreen)
                    latestMenuItem = mMenu.menuOnScreen.index
                    bLatestMenuChanged = True
                    dtLatestMenuChanged = Now
                End If
            End If

            If bLatestMenuChanged AndAlso Now.Subtract(dtLatestMenuChanged).TotalMilliseconds > 100 Then
                bLatestMenuChanged = False
                settingsIni.WriteINI("latestMenuIndex", "general", CStr(latestMenu))
                settingsIni.WriteINI("latestMenuItemIndex", "general", CStr(latestMenuItem))
            End If

            bUsingController = THelper.usingController()
            If bUsingController Then
                Dim bInVehicle As Boolean = Game.Player.Character.IsSittingInVehicle()
                If THelper.control_showMenuPressed() Then
                    drawMenusOnScreen()
                ElseIf THelper.control_selectMenuItemPressed() Then
                    ' The controller's select button is handled as if Return had been pressed.
                    drawMenuKeyDown(Keys.Return)
                End If
            End If

            If bGetButtonPressed Then THelper.showButtonPressed()

            ' The player ped handle changes on a model swap or respawn. targetPed follows the new
            ' player ped only if it was the player before, so a targeted NPC stays the target.
            If lastPlayerHandle <> Game.Player.Character.Handle Then
                lastPlayerHandle = Game.Player.Character.Handle
                If bTargetPedIsPlayer Then targetPed = Game.Player.Character
            Else
                ' bTargetPedIsPlayer is updated only on ticks where the handle has not changed. On
                ' the tick of a change, the value from the tick before is used.
                bTargetPedIsPlayer = THelper.Exists(targetPed) AndAlso targetPed.Handle = Game.Player.Character.Handle
            End If

            ' Counter trace: it goes 0, 5, …, 1000, and the next tick reaches 1005 and is reset to
            ' 0 after the fade check. Checks for multiples of 1000 or 500 placed after the reset
            ' can therefore pass on two ticks in a row, at 1000 and at 0.
            mRefCounter = mRefCounter + Interval
            handleSHDNLogMonitor()

            ' Once per cycle, if the screen is still faded out, the player is alive, and a death
            ' or arrest happened less than 10 s ago, the screen fades back in over one second.
            If mRefCounter Mod 1000 = 0 AndAlso Native.Function.Call(Of Boolean)(Hash.IS_SCREEN_FADED_OUT) AndAlso Game.Player.Character.IsAlive AndAlso
               (Native.Function.Call(Of Double)(Hash.GET_TIME_SINCE_LAST_DEATH) < 10000 OrElse Native.Function.Call(Of Double)(Hash.GET_TIME_SINCE_LAST_ARREST) < 10000) Then
                Game.FadeScreenIn(1000)
            End If

            If mRefCounter > 1000 Then mRefCounter = 0

            handleAllVehModify()
            drawDeleteEntity()
            handleGetEntityPos()
            drawTargetEntityPos()
            drawTargetPlayerInfo()
            handleAttachHelper()

            ' While the main and spawn menus are closed, the main menu is rebuilt every 5 s. New
            ' *.qualanix files show up without a reload.
            If Not mMenu.bMenuOn AndAlso Not mSpawnMTMenu.bMenuOn Then
                If Now.Subtract(dtMenuReload).TotalMilliseconds > 5000 Then
                    dtMenuReload = Now
                    loadMenu()
                End If
            End If

            ' Every menu gets its tick, whether it is open or not.
            mMenu.menuTick()
            mSpawnMTMenu.menuTick()
            mDevMTMenu.menuTick()
            mClothesMTMenu.menuTick()
            mPedPropsMTMenu.menuTick()
            mAttachHelper.menuTick()
            mLoadEntityAttachInfoMenu.menuTick()
            mSelectBoneMenu.menuTick()
            mVehColorToolMenu.menuTick()
            mTimeFlowMenu.menuTick()
            mScreenFXMenu.menuTick()
            mActivationMTMenu.menuTick()
            THelper.helper_tick()
            handleVehColorTool()
            handleTimeFlow()
            handleScreenFX()
        End If
    End Sub

#End Region

#Region "Vehicle color tool"

    ''' <summary>
    ''' pColor is passed ByRef, so the matching colour field also takes the new value. The value is
    ''' written to the vehicle property chosen by the selected item's name, without limits. Example:
    ''' rim colour 5 with -1 becomes 4.
    ''' </summary>
    Private Sub changeVehColor(ByRef pColor As VehicleColor, ByVal pInc As Short)
        pColor = CType(CInt(pColor) + pInc, VehicleColor)
        If mVehColorToolMenu.selectedItem.name = "veCTool_pColor" Then
            vehColorTool_target.PrimaryColor = pColor
        ElseIf mVehColorToolMenu.selectedItem.name = "veCTool_sColor" Then
            vehColorTool_target.SecondaryColor = pColor
        ElseIf mVehColorToolMenu.selectedItem.name = "veCTool_PearlescentColor" Then
            vehColorTool_target.PearlescentColor = pColor
        ElseIf mVehColorToolMenu.selectedItem.name = "veCTool_RimColor" Then
            vehColorTool_target.RimColor = pColor
        ElseIf mVehColorToolMenu.selectedItem.name = "veCTool_TrimColor" Then
            vehColorTool_target.TrimColor = pColor
        End If
        mVehColorToolMenu.selectedItem.value = CStr(CInt(pColor))
    End Sub

    ''' <summary>
    ''' Steps the colour of the selected item, each item from its own value.
    ''' </summary>
    Private Sub changeSelectedVehColor(ByVal pInc As Short)
        ' An item that matches none of the names steps the primary colour.
        Select Case mVehColorToolMenu.selectedItem.name
            Case "veCTool_sColor" : changeVehColor(vehColorTool_sColor, pInc)
            Case "veCTool_PearlescentColor" : changeVehColor(vehColorTool_PEColor, pInc)
            Case "veCTool_RimColor" : changeVehColor(vehColorTool_RimColor, pInc)
            Case "veCTool_TrimColor" : changeVehColor(vehColorTool_TrimColor, pInc)
            Case Else : changeVehColor(vehColorTool_pColor, pInc)
        End Select
    End Sub

    Private Sub clearCustomPrimaryColor()
        If THelper.Exists(vehColorTool_target) Then vehColorTool_target.ClearCustomPrimaryColor()
    End Sub

    Private Sub clearCustomSecondaryColor()
        If THelper.Exists(vehColorTool_target) Then vehColorTool_target.ClearCustomSecondaryColor()
    End Sub

    ''' <summary>
    ''' While the menu is open, the player's current vehicle is the target. Otherwise a 20-unit ray
    ''' from the camera, limited to mission entities and ignoring the player, may pick a vehicle.
    ''' The tool's colour fields are reloaded from the target only when mRefCounter is a multiple of
    ''' 50 and the target differs from the previous one.
    ''' </summary>
    Private Sub handleVehColorTool()
        If mVehColorToolMenu.bMenuOn Then
            If THelper.Exists(Game.Player.Character.CurrentVehicle) Then
                vehColorTool_target = Game.Player.Character.CurrentVehicle
            Else
                Dim voaResult As RaycastResult = World.Raycast(GameplayCamera.Position, GameplayCamera.Position + GameplayCamera.Direction * 20.0F, IntersectOptions.Mission_Entities, Game.Player.Character)
                If voaResult.DitHitEntity AndAlso THelper.isVehicle(voaResult.HitEntity) Then
                    vehColorTool_target = CType(voaResult.HitEntity, Vehicle)
                Else
                    vehColorTool_target = Nothing
                End If
            End If

            If THelper.Exists(vehColorTool_target) Then
                THelper.drawTargetIndicatorV2(vehColorTool_target, 1, MarkerType.UpsideDownCone, 200, 0, 0, 150)
                If mRefCounter Mod 50 = 0 Then
                    If Not THelper.Exists(vehColorTool_lastTarget) OrElse vehColorTool_target.Handle <> vehColorTool_lastTarget.Handle Then
                        vehColorTool_lastTarget = vehColorTool_target
                        vehColorTool_pColor = vehColorTool_target.PrimaryColor
                        vehColorTool_sColor = vehColorTool_target.SecondaryColor
                        vehColorTool_cpColor = vehColorTool_target.CustomPrimaryColor
                        vehColorTool_csColor = vehColorTool_target.CustomSecondaryColor
                        vehColorTool_PEColor = vehColorTool_target.PearlescentColor
                        vehColorTool_RimColor = vehColorTool_target.RimColor
                        vehColorTool_TrimColor = vehColorTool_target.TrimColor
                        vehColorTool_TireSmokeColor = vehColorTool_target.TireSmokeColor
                        mVehColorToolMenu.menuOnScreen.findItem("veCTool_pColor").value = CStr(CInt(vehColorTool_pColor))
                        mVehColorToolMenu.menuOnScreen.findItem("veCTool_sColor").value = CStr(CInt(vehColorTool_sColor))
                        mVehColorToolMenu.menuOnScreen.findItem("veCTool_PearlescentColor").value = CStr(CInt(vehColorTool_PEColor))
                        mVehColorToolMenu.menuOnScreen.findItem("veCTool_RimColor").value = CStr(CInt(vehColorTool_RimColor))
                        mVehColorToolMenu.menuOnScreen.findItem("veCTool_TrimColor").value = CStr(CInt(vehColorTool_TrimColor))
                    End If
                End If
            End If
        End If
    End Sub

#End Region

#Region "Screen FX"

    ''' <summary>
    ''' The menu is rebuilt with the command items first, then every effect whose lowercase name
    ''' contains the filter. An empty filter lists all effects. Example: "swi" matches
    ''' "SwitchHUDIn". If an effect is running, the page that contains it is shown with its item
    ''' selected.
    ''' </summary>
    Private Sub loadScreenFXMenu()
        mScreenFXMenu.Clear()

        sScreenFXFilter = sScreenFXFilter.Trim.ToLower
        mScreenFXMenu.addFixedItem("4fs6d5ajhcmd filter", "Filter: ", sScreenFXFilter)
        mScreenFXMenu.addFixedItem("4fs6d5ajhcmd screenFXTime", "Time: ", CStr(screenFXTime))
        mScreenFXMenu.addFixedItem("4fs6d5ajhcmd screenFXLoop", "Loop: ", CStr(bScreenFXLoop))
        mScreenFXMenu.addFixedItem("4fs6d5ajhcmd stop", "Stop actual screen FX", "")
        mScreenFXMenu.addFixedItem("4fs6d5ajhcmd stopall", "Stop all screen FX", "")

        mScreenFXMenu.addFixedItem("4fs6d5ajhcmd ---", "Actual FX List:", "")
        mScreenFXMenu.addFixedItem("4fs6d5ajhcmd ----", " ", "")
        For Each ItemScFX In screenFXList_GTAV

            If sScreenFXFilter = "" OrElse ItemScFX.ToLower.Contains(sScreenFXFilter) Then
                mScreenFXMenu.addItem(ItemScFX, ItemScFX, "", -1)
            End If

        Next
        If sScreenFXActual <> "" Then
            For Each imat In mScreenFXMenu.menus

                If Not imat.findItem(sScreenFXActual) Is Nothing Then
                    mScreenFXMenu.menuOnScreen = imat
                    mScreenFXMenu.menuOnScreen.index = imat.itens.IndexOf(imat.findItem(sScreenFXActual))
                End If

            Next
        End If

    End Sub

    ''' <summary>
    ''' When called from handleScreenFX with a command item selected, the last chosen effect is
    ''' kept, so a change to time or loop restarts that effect. The running effect is stopped before
    ''' the new one starts. With no effect ever chosen, nothing happens.
    ''' </summary>
    Private Sub doScreenFX()

        If Not mScreenFXMenu.selectedItem.name.StartsWith("4fs6d5ajhcmd ") Then
            sScreenFXSelected = mScreenFXMenu.selectedItem.name
        End If

        If sScreenFXSelected <> "" Then
            If sScreenFXActual <> "" Then
                Native.Function.Call(Hash._STOP_SCREEN_EFFECT, sScreenFXActual)
            End If
            Native.Function.Call(Hash._START_SCREEN_EFFECT, sScreenFXSelected, screenFXTime, bScreenFXLoop)
            UI.ShowSubtitle("Started the screen FX: " & sScreenFXSelected, 5000)

            sScreenFXActual = sScreenFXSelected

        End If

    End Sub

    Private Sub UpdateHoldTimeScreenFX()
        hold_screenFXTime = Now
        hold_screenFXPending = True
    End Sub

    ''' <summary>
    ''' The scheduled start waits until 350 ms have passed since the last UpdateHoldTimeScreenFX
    ''' call, then runs once and clears the flag.
    ''' </summary>
    Private Sub handleScreenFX()
        If hold_screenFXPending Then
            Dim voaSpan As TimeSpan = Now.Subtract(hold_screenFXTime)

            hold_screenFXPending = voaSpan.TotalMilliseconds < 350

            If Not hold_screenFXPending Then
                doScreenFX()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Three lines are appended each time: a summary with a timestamp, then start and stop calls
    ''' written as code that can be pasted, using the current effect settings.
    ''' </summary>
    Private Sub saveScreenFXParams()
        Dim voaStream As StreamWriter = Nothing
        Try
            voaStream = New StreamWriter(".\scripts\Screen FX info.txt", True)

            voaStream.WriteLine(Now.ToString & " - FX name: " & sScreenFXSelected & "   screenFXTime: " & CStr(screenFXTime) & "   screenFXLoop: " & bScreenFXLoop)
            voaStream.WriteLine("Native.Function.Call(Native.Hash._START_SCREEN_EFFECT, """ & sScreenFXSelected & """, " & CStr(screenFXTime) & ", " & bScreenFXLoop & ")")
            voaStream.WriteLine("Native.Function.Call(Native.Hash._STOP_SCREEN_EFFECT, """ & sScreenFXSelected & """)" & vbCrLf)
            voaStream.Dispose()
            voaStream.Close()

            UI.ShowSubtitle("Screen FX info saved!")
        Catch ex As Exception
            UI.ShowSubtitle("Error saving screen FX info: " & vbCrLf & ex.Message)
            If Not voaStream Is Nothing Then
                voaStream.Dispose()
                voaStream.Close()
            End If
        End Try
    End Sub

    Private Function getLoadingInProgress() As Boolean
        Return False
    End Function

    ''' <summary>
    ''' The name list is filled only on the first call. Each call then rebuilds the menu, which
    ''' applies the current filter, and shows it.
    ''' </summary>
    Private Sub loadScreenFXList()
        If screenFXList_GTAV.Count = 0 Then
            screenFXList_GTAV.Add("SwitchHUDIn")
            screenFXList_GTAV.Add("SwitchHUDOut")
            screenFXList_GTAV.Add("FocusIn")
            screenFXList_GTAV.Add("FocusOut")
            screenFXList_GTAV.Add("MinigameEndNeutral")
            screenFXList_GTAV.Add("MinigameEndTrevor")
            screenFXList_GTAV.Add("MinigameEndFranklin")
            screenFXList_GTAV.Add("MinigameEndMichael")
            screenFXList_GTAV.Add("MinigameTransitionOut")
            screenFXList_GTAV.Add("MinigameTransitionIn")
            screenFXList_GTAV.Add("SwitchShortNeutralIn")
            screenFXList_GTAV.Add("SwitchShortFranklinIn")
            screenFXList_GTAV.Add("SwitchShortTrevorIn")
            screenFXList_GTAV.Add("SwitchShortMichaelIn")
            screenFXList_GTAV.Add("SwitchOpenMichaelIn")
            screenFXList_GTAV.Add("SwitchOpenFranklinIn")
            screenFXList_GTAV.Add("SwitchOpenTrevorIn")
            screenFXList_GTAV.Add("SwitchHUDMichaelOut")
            screenFXList_GTAV.Add("SwitchHUDFranklinOut")
            screenFXList_GTAV.Add("SwitchHUDTrevorOut")
            screenFXList_GTAV.Add("SwitchShortFranklinMid")
            screenFXList_GTAV.Add("SwitchShortMichaelMid")
            screenFXList_GTAV.Add("SwitchShortTrevorMid")
            screenFXList_GTAV.Add("DeathFailOut")
            screenFXList_GTAV.Add("CamPushInNeutral")
            screenFXList_GTAV.Add("CamPushInFranklin")
            screenFXList_GTAV.Add("CamPushInMichael")
            screenFXList_GTAV.Add("CamPushInTrevor")
            screenFXList_GTAV.Add("SwitchOpenMichaelIn")
            screenFXList_GTAV.Add("SwitchSceneFranklin")
            screenFXList_GTAV.Add("SwitchSceneTrevor")
            screenFXList_GTAV.Add("SwitchSceneMichael")
            screenFXList_GTAV.Add("SwitchSceneNeutral")
            screenFXList_GTAV.Add("MP_Celeb_Win")
            screenFXList_GTAV.Add("MP_Celeb_Win_Out")
            screenFXList_GTAV.Add("MP_Celeb_Lose")
            screenFXList_GTAV.Add("MP_Celeb_Lose_Out")
            screenFXList_GTAV.Add("DeathFailNeutralIn")
            screenFXList_GTAV.Add("DeathFailMPDark")
            screenFXList_GTAV.Add("DeathFailMPIn")
            screenFXList_GTAV.Add("MP_Celeb_Preload_Fade")
            screenFXList_GTAV.Add("PeyoteEndOut")
            screenFXList_GTAV.Add("PeyoteEndIn")
            screenFXList_GTAV.Add("PeyoteIn")
            screenFXList_GTAV.Add("PeyoteOut")
            screenFXList_GTAV.Add("MP_race_crash")
            screenFXList_GTAV.Add("SuccessFranklin")
            screenFXList_GTAV.Add("SuccessTrevor")
            screenFXList_GTAV.Add("SuccessMichael")
            screenFXList_GTAV.Add("DrugsMichaelAliensFightIn")
            screenFXList_GTAV.Add("DrugsMichaelAliensFight")
            screenFXList_GTAV.Add("DrugsMichaelAliensFightOut")
            screenFXList_GTAV.Add("DrugsTrevorClownsFightIn")
            screenFXList_GTAV.Add("DrugsTrevorClownsFight")
            screenFXList_GTAV.Add("DrugsTrevorClownsFightOut")
            screenFXList_GTAV.Add("HeistCelebPass")
            screenFXList_GTAV.Add("HeistCelebPassBW")
            screenFXList_GTAV.Add("HeistCelebEnd")
            screenFXList_GTAV.Add("HeistCelebToast")
            screenFXList_GTAV.Add("MenuMGHeistIn")
            screenFXList_GTAV.Add("MenuMGTournamentIn")
            screenFXList_GTAV.Add("MenuMGSelectionIn")
            screenFXList_GTAV.Add("ChopVision")
            screenFXList_GTAV.Add("DMT_flight_intro")
            screenFXList_GTAV.Add("DMT_flight")
            screenFXList_GTAV.Add("DrugsDrivingIn")
            screenFXList_GTAV.Add("DrugsDrivingOut")
            screenFXList_GTAV.Add("SwitchOpenNeutralFIB5")
            screenFXList_GTAV.Add("HeistLocate")
            screenFXList_GTAV.Add("MP_job_load")
            screenFXList_GTAV.Add("RaceTurbo")
            screenFXList_GTAV.Add("MP_intro_logo")
            screenFXList_GTAV.Add("HeistTripSkipFade")
            screenFXList_GTAV.Add("MenuMGHeistOut")
            screenFXList_GTAV.Add("MP_corona_switch")
            screenFXList_GTAV.Add("MenuMGSelectionTint")
            screenFXList_GTAV.Add("SuccessNeutral")
            screenFXList_GTAV.Add("ExplosionJosh3")
            screenFXList_GTAV.Add("SniperOverlay")
            screenFXList_GTAV.Add("RampageOut")
            screenFXList_GTAV.Add("Rampage")
            screenFXList_GTAV.Add("Dont_tazeme_bro")
            screenFXList_GTAV.Add("DeathFailOut")
        End If
        loadScreenFXMenu()
        mScreenFXMenu.showMenu()
    End Sub

#End Region

    ''' <summary>
    ''' This class holds one texture slot. Its ID is the texture number, 0 to 100.
    ''' </summary>
    Private Class TUserClothesVarTexIDs
        Public ID As Integer = 0
        Public Sub New(ByVal pTex As Integer)
            ID = pTex
        End Sub
    End Class

    ''' <summary>
    ''' This class holds one variation: its ID, the texture chosen for it, and 101 texture slots
    ''' numbered 0 to 100.
    ''' </summary>
    Private Class TUserClothesVarTex
        Public ID As Integer = 0
        Public texIndex As Integer = 0
        Public texVar As New List(Of TUserClothesVarTexIDs)

        Public Sub New(ByVal pVar As Integer)
            ID = pVar
            For i = 0 To 100
                texVar.Add(New TUserClothesVarTexIDs(i))
            Next
        End Sub
    End Class

    ''' <summary>
    ''' This class holds one clothing component or prop slot: its index, the chosen variation, and
    ''' 101 variations numbered 0 to 100. Each variation keeps its own texture choice.
    ''' </summary>
    Private Class TUserClothesVarTex_C
        Public component As Integer = 0
        Public varIndex As Integer = 0
        Public var As New List(Of TUserClothesVarTex)

        Public Sub New(ByVal pComp As Integer, ByVal pVar As Integer, ByVal pTex As Integer)
            component = pComp
            For i = 0 To 100
                var.Add(New TUserClothesVarTex(i))
            Next
            ' Negative readings, such as -1 from an empty prop slot, start at variation 0 with
            ' texture 0.
            varIndex = System.Math.Max(0, pVar)
            var(varIndex).texIndex = System.Math.Max(0, pTex)
        End Sub

        ''' <summary>
        ''' This method clamps varIndex to 0 to 100 and stores it before returning that variation.
        ''' Example: -1 becomes 0, and 105 becomes 100.
        ''' </summary>
        Public Function getVar() As TUserClothesVarTex
            If varIndex < 0 Then
                varIndex = 0
            ElseIf varIndex > var.Count - 1 Then
                varIndex = var.Count - 1
            End If
            Return var(varIndex)
        End Function

        ''' <summary>
        ''' This method clamps the current variation's texIndex to 0 to 100, stores it, and returns
        ''' that texture slot.
        ''' </summary>
        Public Function getTex() As TUserClothesVarTexIDs
            If var(varIndex).texIndex < 0 Then
                var(varIndex).texIndex = 0
            ElseIf var(varIndex).texIndex > var(varIndex).texVar.Count - 1 Then
                var(varIndex).texIndex = var(varIndex).texVar.Count - 1
            End If
            Return var(varIndex).texVar(var(varIndex).texIndex)
        End Function

    End Class

End Class
