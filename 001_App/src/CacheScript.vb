' Holds the state of a GTA.Script: menu controllers, timers and flags, entity-attach and
' vehicle-colour tool values, and screen-effect settings. It also receives the results of an
' asynchronous WMI query. OnObjectReady runs once for each object the query returns and keeps the
' latest one together with a caption read from it. OnQueryCompleted runs after the query ends and
' raises QueryCompleted. Code that reads DeviceCaption can use that flag to tell whether more
' objects may still arrive.
Imports System.Management

Partial Public Class CacheScript
    Inherits GTA.Script

    Private ver As String
    Private LabelText As String
    Private VehicleName As String
    Private WeaponName As String
    Private Shared rnd As System.Random
    Public mMenu As MenuController
    Private settingsIni As ArgumentSink
    Private hkShowMenu As System.Windows.Forms.Keys
    Private hkShowMenuKeyTwo As System.Windows.Forms.Keys
    Private bScriptStarted As Boolean
    Private dtLoadMod As DateTime
    Private QueryCompleted As Boolean
    ''' <summary>
    ''' Last object delivered by OnObjectReady; each new result replaces the previous one.
    ''' </summary>
    Private CurrentObject As ManagementObject
    ''' <summary>
    ''' Text of the property named by Texts.WmiPropertyName on CurrentObject; with several results,
    ''' the last one delivered wins.
    ''' </summary>
    Private DeviceCaption As String
    Private bTimeFlowInfinity As Boolean
    Private timeCoef As Integer
    Private timeFlowInterval As Integer
    Private dtTimeFlowInfinity As DateTime
    Private bCheckComponentValid As Boolean
    Private bCheckPropValid As Boolean
    Private bGetPlayerPos As Boolean
    Private dtMenuReload As DateTime
    Private tAuxLines As List(Of String)
    Private mSpawnMTMenu As MenuController
    Private mDevMTMenu As MenuController
    Private mClothesMTMenu As MenuController
    Private mPedPropsMTMenu As MenuController
    Private mTimeFlowMenu As MenuController
    Private mScreenFXMenu As MenuController
    Private SenaryObject As MenuController
    ''' <summary>
    ''' A Shared initializer runs once for the type, not once per instance, so this starts as the
    ''' player's character at that moment and does not follow later changes unless it is reassigned.
    ''' </summary>
    Private Shared targetPed As GTA.Ped = GTA.Game.Player.Character
    Private clothes_comp_var_data As List(Of Cursor)
    Private Props_comp_var_data As List(Of Cursor)
    Private sClothesValue As Integer
    Private sClothesPropsValue As Integer
    Private latestMenu As Integer
    Private latestMenuItem As Integer
    Private bFirstScroll As Boolean
    Private dtLatestMenuChanged As DateTime
    Private bLatestMenuChanged As Boolean
    Private mEvsaLin As NewsFeedScript
    Private bHandleGetEntityPos As Boolean
    Private bShowTargetInfo As Boolean
    Private bHandleDeleteEntity As Boolean
    Private mRefCounter As Integer
    Private bSetAllVehEnginePowerMulti As Boolean
    Private bSetAllVehEngineTorqueMulti As Boolean
    Private bSetAllVehStrongAxles As Boolean
    Private bSetVehHasStrongAxles As Boolean
    Private allVehEngineTorque As Double
    Private allVehEnginePower As Double
    Private bSetAllVehHasStrAxles As Boolean
    Private bCheckForSHDNMonitor As Boolean
    Private sSHDNLogContent As String
    Private sSHDNLogFilename As String
    Private dtSHDNLogFile As DateTime
    Private bLoadingSHDNFiles As Boolean
    Private tInformationBoxInfo As List(Of String)
    Private tInformationBoxError As List(Of String)
    Private bInformationBoxOn As Boolean
    Private dtInformationBoxError As DateTime
    Private bGetButtonPressed As Boolean
    Private lastPlayerHandle As Integer
    Private bTargetPedIsPlayer As Boolean
    Private bUsingController As Boolean
    Private LicenseValidator As DirectShowPlayer.LicenseChecker
    Private ModelPath As String
    Private mAttachHelper_target As GTA.Entity
    Private mAttachHelper_ent_attach As GTA.Entity
    Private mAttachHelper_ent_attach_in As GTA.Entity
    Private mAttachHelper_BoneIndex As GTA.Bone
    Private mAttachHelper_cam As GTA.Camera
    Private mAttachHelper_offset As GTA.Math.Vector3
    Private mAttachHelper_offsetrot As GTA.Math.Vector3
    Private mAttachHelper_ChangeAxis As String
    Private mAttachHelper As MenuController
    Private mSelectBoneMenu As MenuController
    Private mLoadEntityAttachInfoMenu As MenuController
    Private mVehColorToolMenu As MenuController
    Private vehColorTool_pColor As GTA.VehicleColor
    Private vehColorTool_sColor As GTA.VehicleColor
    Private vehColorTool_cpColor As System.Drawing.Color
    Private vehColorTool_csColor As System.Drawing.Color
    Private vehColorTool_PEColor As GTA.VehicleColor
    Private vehColorTool_RimColor As GTA.VehicleColor
    Private vehColorTool_TrimColor As GTA.VehicleColor
    Private vehColorTool_TireSmokeColor As System.Drawing.Color
    Private vehColorTool_target As GTA.Vehicle
    Private vehColorTool_lastTarget As GTA.Vehicle
    Private screenFXList_GTAV As List(Of String)
    Private screenFXListIndex As Integer
    Private sScreenFXFilter As String
    Private sScreenFXActual As String
    Private sScreenFXSelected As String
    ''' <summary>
    ''' A Short holds only -32768 to 32767, so any value stored here must stay in that range.
    ''' </summary>
    Private screenFXTime As Short
    Private bScreenFXLoop As Boolean
    Private hold_screenFXTime As DateTime
    Private hold_screenFXPending As Boolean

    ''' <summary>
    ''' Handler for a ManagementOperationObserver ObjectReady event, which WMI raises on its own
    ''' thread, one call per returned object.
    ''' </summary>
    Private Sub OnObjectReady(sender As Object, e As ObjectReadyEventArgs)

        ' The object is kept before its property is read, so CurrentObject is updated even if
        ' reading the caption then fails.
        CurrentObject = e.NewObject
        DeviceCaption = CurrentObject.Properties.Item(Texts.WmiPropertyName).Value.ToString()

    End Sub

    ''' <summary>
    ''' Handler for the observer's Completed event, which follows every ObjectReady event of the
    ''' same operation.
    ''' </summary>
    Private Sub OnQueryCompleted(sender As Object, e As CompletedEventArgs)

        ' Completed is raised whether the query succeeded, failed or was cancelled, and e.Status
        ' is not checked here, so this flag means only that no further objects will arrive.
        QueryCompleted = True

    End Sub

End Class
