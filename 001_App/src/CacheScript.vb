Imports System.Management

Partial Public Class CacheScript
    Inherits GTA.Script

    Private ModelName As String
    Private LabelText As String
    Private VehicleName As String
    Private WeaponName As String
    Private Shared RandomGenerator As System.Random
    Public Api As MenuController
    Private ProcessHandle As ArgumentSink
    Private ToggleKey As System.Windows.Forms.Keys
    Private ActivationKey As System.Windows.Forms.Keys
    Private IsEnabled As Boolean
    Private LastUpdateTime As DateTime
    Private QueryCompleted As Boolean
    Private CurrentObject As ManagementObject
    Private DeviceCaption As String
    Private IsRunning As Boolean
    Private MaxRetries As Integer
    Private RetryCount As Integer
    Private StartTime As DateTime
    Private IsPaused As Boolean
    Private IsLoaded As Boolean
    Private IsVisible As Boolean
    Private CreatedTime As DateTime
    Private Entries As List(Of String)
    Private DefaultObject As MenuController
    Private AuxiliaryMenu As MenuController
    Private SecondaryObject As MenuController
    Private TertiaryObject As MenuController
    Private QuaternaryObject As MenuController
    Private QuinaryObject As MenuController
    Private SenaryObject As MenuController
    ''' <summary>
    ''' Shared initializer runs once, when the class is first touched, so this keeps the Ped the
    ''' player controlled at that moment and is not updated if the character changes later.
    ''' </summary>
    Private Shared PlayerPed As GTA.Ped = GTA.Game.Player.Character
    Private SpawnedPeds As List(Of Cursor)
    Private PedCache As List(Of Cursor)
    Private WidthLimit As Integer
    Private HeightLimit As Integer
    Private OffsetX As Integer
    Private OffsetY As Integer
    Private HasFocus As Boolean
    Private LastCheckTime As DateTime
    Private IsFinished As Boolean
    Private ConfigValue As NewsFeedScript
    Private IsSelected As Boolean
    Private IsHovered As Boolean
    Private IsToggled As Boolean
    Private _frameCounter As Integer
    Private ShowHud As Boolean
    Private IsMuted As Boolean
    Private IsLocked As Boolean
    Private IsActive As Boolean
    Private PositionX As Double
    Private PositionY As Double
    Private IsReady As Boolean
    Private IsSaving As Boolean
    Private PlayerName As String
    Private PlayerTitle As String
    Private ExpiryTime As DateTime
    Private HasError As Boolean
    Private LogMessages As List(Of String)
    Private WarningMessages As List(Of String)
    Private IsDebug As Boolean
    Private TimeStamp As DateTime
    Private IsRestarting As Boolean
    Private StepIndex As Integer
    Private IsPreviewing As Boolean
    Private HasPendingChanges As Boolean
    Private LicenseValidator As DirectShowPlayer.LicenseChecker
    Private ModelPath As String
    Private FocusEntity As GTA.Entity
    Private ReferenceEntity As GTA.Entity
    Private TargetEntity As GTA.Entity
    Private AttachBone As GTA.Bone
    Private SceneCamera As GTA.Camera
    Private OriginPosition As GTA.Math.Vector3
    Private TargetPosition As GTA.Math.Vector3
    Private StatusText As String
    Private PrimaryPanel As MenuController
    Private SecondaryPanel As MenuController
    Private TertiaryPanel As MenuController
    Private QuaternaryPanel As MenuController
    Private PrimaryColor As GTA.VehicleColor
    Private SecondaryColor As GTA.VehicleColor
    Private HighlightColor As System.Drawing.Color
    Private ShadowColor As System.Drawing.Color
    Private AccentColor As GTA.VehicleColor
    Private TrimColor As GTA.VehicleColor
    Private RoofColor As GTA.VehicleColor
    Private TextColor As System.Drawing.Color
    Private CurrentVehicle As GTA.Vehicle
    Private PreviousVehicle As GTA.Vehicle
    Private VehicleNames As List(Of String)
    Private SelectedIndex As Integer
    Private Title As String
    Private Description As String
    Private Footer As String
    Private Priority As Short
    Private IsOverlay As Boolean
    Private DeadlineTime As DateTime
    Private IsCancelled As Boolean

    ''' <summary>
    ''' Raised once for each result of the asynchronous query. With several results, each call
    ''' replaces CurrentObject and DeviceCaption, so the last one wins.
    ''' </summary>
    Private Sub OnObjectReady(sender As Object, e As ObjectReadyEventArgs)

        CurrentObject = e.NewObject
        ' Expects the property to hold a value, since ToString on Nothing throws.
        DeviceCaption = CurrentObject.Properties.Item(Texts.WmiPropertyName).Value.ToString()

    End Sub

    ''' <summary>
    ''' Raised once after all ObjectReady events, including when the query fails or is cancelled;
    ''' e.Status is not checked. So a True flag does not mean DeviceCaption was set: an empty result
    ''' leaves it unset.
    ''' </summary>
    Private Sub OnQueryCompleted(sender As Object, e As CompletedEventArgs)

        ' Set from the query's callback rather than the script's tick, so readers of this flag may
        ' see it change between frames.
        QueryCompleted = True

    End Sub

End Class
