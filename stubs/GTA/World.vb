' Stand-in for the game scripting API's entities and World (v2 layout): an in-memory pool of peds,
' vehicles and props on flat ground at height 0, with models known by name from models.txt.
Imports System.Drawing
Imports GTA.Math
Imports GtaStandIn

Namespace GTA
    Public Enum Bone
        SKEL_ROOT = 0
        SKEL_Spine2 = 24817
        SKEL_Head = 31086
    End Enum
    Public Enum BlipColor
        White = 0
        Red = 1
        Yellow = 5
    End Enum
    Public Enum ExplosionType
        Car = 7
    End Enum
    Public Enum IntersectOptions
        Everything = -1
        Map = 1
        Mission_Entities = 2
    End Enum
    Public Enum MarkerType
        UpsideDownCone = 0
        DebugSphere = 28
    End Enum
    Public Enum VehicleColor
        MetallicBlack = 0
    End Enum
    Public Enum VehicleDoor
        FrontLeftDoor = 0
        FrontRightDoor = 1
        BackLeftDoor = 2
        BackRightDoor = 3
    End Enum
    Public Enum VehicleRoofState
        Closed = 0
        Opening = 1
        Opened = 2
        Closing = 3
    End Enum
    Public Enum VehicleSeat
        Driver = -1
    End Enum
    Public Enum WeaponHash As UInteger
        Unarmed = 2725352035UI
    End Enum

    Public Structure Model
        Public ReadOnly Hash As Integer

        Public Sub New(hash As Integer)
            Me.Hash = hash
        End Sub
        Public Sub New(name As String)
            Me.Hash = Models.HashOf(name)
        End Sub
        Public ReadOnly Property IsValid As Boolean
            Get
                Return Models.Known.ContainsKey(Hash)
            End Get
        End Property
        Public ReadOnly Property IsInCdImage As Boolean
            Get
                Return IsValid
            End Get
        End Property
        Public ReadOnly Property IsLoaded As Boolean
            Get
                Return Models.Loaded.Contains(Hash)
            End Get
        End Property
        Public ReadOnly Property IsPed As Boolean
            Get
                Return Kind = "ped"
            End Get
        End Property
        Public ReadOnly Property IsVehicle As Boolean
            Get
                Return Kind = "vehicle"
            End Get
        End Property
        Friend ReadOnly Property Kind As String
            Get
                If Not IsValid Then Return ""
                Return Models.Known(Hash).Kind
            End Get
        End Property
        ''' <summary>
        ''' The model counts as loaded as soon as this is called, so IsLoaded is true right away. In
        ''' the game a request loads asynchronously, and a script waits frames until IsLoaded turns
        ''' true.
        ''' </summary>
        Public Sub Request()
            If IsValid Then Models.Loaded.Add(Hash)
        End Sub
        Public Function GetDimensions() As Vector3
            If Not IsValid Then Return Vector3.Zero
            Return Models.Known(Hash).Size
        End Function
        Public Overrides Function ToString() As String
            If IsValid Then Return Models.Known(Hash).Name
            Return Hash.ToString()
        End Function
    End Structure

    ''' <summary>The models the stand-in knows, read from models.txt beside the assembly.</summary>
    Friend NotInheritable Class Models
        Friend Class Info
            Public Name As String
            Public Kind As String
            Public Size As Vector3
        End Class
        Friend Shared ReadOnly Loaded As New HashSet(Of Integer)
        Private Shared theKnown As Dictionary(Of Integer, Info)

        Friend Shared ReadOnly Property Known As Dictionary(Of Integer, Info)
            Get
                If theKnown Is Nothing Then
                    theKnown = New Dictionary(Of Integer, Info)
                    Dim file As String = IO.Path.Combine(IO.Path.GetDirectoryName(New Uri(GetType(Models).Assembly.CodeBase).LocalPath), "models.txt")
                    For Each line As String In IO.File.ReadAllLines(file)
                        Dim f() As String = line.Split(";"c)
                        If f.Length < 5 OrElse line.StartsWith("#") Then Continue For
                        Dim inv As Globalization.CultureInfo = Globalization.CultureInfo.InvariantCulture
                        theKnown(HashOf(f(0))) = New Info With {.Name = f(0), .Kind = f(1), .Size = New Vector3(Single.Parse(f(2), inv), Single.Parse(f(3), inv), Single.Parse(f(4), inv))}
                    Next
                End If
                Return theKnown
            End Get
        End Property
        ''' <summary>The game's string hash (one-at-a-time, lower case).</summary>
        Friend Shared Function HashOf(name As String) As Integer
            Dim h As UInteger = 0
            For Each c As Char In name.ToLowerInvariant()
                h = CUInt((CULng(h) + AscW(c)) And &HFFFFFFFFUL)
                h = CUInt((CULng(h) + (CULng(h) << 10)) And &HFFFFFFFFUL)
                h = h Xor (h >> 6)
            Next
            h = CUInt((CULng(h) + (CULng(h) << 3)) And &HFFFFFFFFUL)
            h = h Xor (h >> 11)
            h = CUInt((CULng(h) + (CULng(h) << 15)) And &HFFFFFFFFUL)
            Return BitConverter.ToInt32(BitConverter.GetBytes(h), 0)
        End Function
    End Class

    Public MustInherit Class Entity
        Private Shared nextHandle As Integer = 1
        Public ReadOnly Property Handle As Integer
        Public ReadOnly Property Model As Model
        Public Property Position As Vector3
        Public Property Rotation As Vector3
        Public Property Velocity As Vector3
        Public Property Health As Integer = 1000
        Public Property MaxHealth As Integer = 1000
        Public Property IsVisible As Boolean = True
        Public Property IsInvincible As Boolean
        Public Property FreezePosition As Boolean
        Public Property HasGravity As Boolean = True
        Public Property Alpha As Integer = 255
        Public Property AttachedTo As Entity
        Public Property AttachOffset As Vector3
        Public Property LastDamager As Entity

        Protected Sub New(model As Model, position As Vector3)
            Me.Handle = nextHandle
            nextHandle += 1
            Me.Model = model
            Me.Position = position
        End Sub
        Public Property Heading As Single
            Get
                Return Rotation.Z
            End Get
            Set(value As Single)
                Rotation = New Vector3(Rotation.X, Rotation.Y, value)
            End Set
        End Property
        Public ReadOnly Property IsAlive As Boolean
            Get
                Return Health > 0
            End Get
        End Property
        Public ReadOnly Property IsDead As Boolean
            Get
                Return Not IsAlive
            End Get
        End Property
        Public ReadOnly Property IsOnScreen As Boolean
            Get
                ' Here an entity counts as on screen when it is visible and within 300 m of the
                ' gameplay camera, whatever way the camera faces. The game checks whether the
                ' entity is actually in view.
                Return IsVisible AndAlso Position.DistanceTo(GameplayCamera.Position) < 300
            End Get
        End Property
        Public Function Exists() As Boolean
            Return World.Pool.ContainsKey(Handle)
        End Function
        Public Shared Function Exists(entity As Entity) As Boolean
            Return entity IsNot Nothing AndAlso entity.Exists()
        End Function
        Public Sub Delete()
            If World.Pool.Remove(Handle) Then Runtime.Log("deleted " & Describe())
        End Sub
        Public Sub MarkAsNoLongerNeeded()
            ' Here this only logs, and the entity stays in the pool, so Exists stays true. In the
            ' game the entity is handed back for the game to clean up when it likes.
            Runtime.Log("released " & Describe() & " to the game")
        End Sub
        Public Function IsAttachedTo(e As Entity) As Boolean
            Return e IsNot Nothing AndAlso AttachedTo Is e
        End Function
        Public Sub AttachTo(e As Entity, boneIndex As Integer)
            AttachTo(e, boneIndex, Vector3.Zero, Vector3.Zero)
        End Sub
        Public Sub AttachTo(e As Entity, boneIndex As Integer, position As Vector3, rotation As Vector3)
            AttachedTo = e
            AttachOffset = position
            Me.Position = e.GetOffsetInWorldCoords(position)
            Me.Rotation = e.Rotation + rotation
            Runtime.Log("attached " & Describe() & " to " & e.Describe() & " bone " & boneIndex & " offset " & position.ToString() & " rotation " & rotation.ToString())
        End Sub
        Public Sub Detach()
            If AttachedTo IsNot Nothing Then Runtime.Log("detached " & Describe())
            AttachedTo = Nothing
        End Sub
        Public Sub ApplyForce(direction As Vector3)
            Velocity = Velocity + direction
        End Sub
        Public Sub ApplyForce(direction As Vector3, rotation As Vector3)
            ' The rotation argument is ignored here, so no spin results, and direction is added
            ' straight to Velocity rather than going through physics as in the game.
            Velocity = Velocity + direction
        End Sub
        Public Function AddBlip() As Blip
            ' The blip returned here is tied to nothing and shown nowhere. In the game the blip is
            ' attached to the entity and drawn on the radar.
            Return New Blip()
        End Function
        ''' <summary>A point given relative to the entity (X right, Y front, Z up), in world coordinates.</summary>
        Public Function GetOffsetInWorldCoords(offset As Vector3) As Vector3
            ' Only the heading turns the offset here, and pitch and roll are ignored. The game
            ' uses the entity's full orientation. For heading 90, offset (0,1,0) gives Position +
            ' (-1,0,0).
            Dim h As Double = Heading * System.Math.PI / 180
            Return Position + New Vector3(CSng(offset.X * System.Math.Cos(h) - offset.Y * System.Math.Sin(h)), CSng(offset.X * System.Math.Sin(h) + offset.Y * System.Math.Cos(h)), offset.Z)
        End Function
        Public Function GetOffsetFromWorldCoords(worldCoords As Vector3) As Vector3
            Dim h As Double = Heading * System.Math.PI / 180
            Dim d As Vector3 = worldCoords - Position
            Return New Vector3(CSng(d.X * System.Math.Cos(h) + d.Y * System.Math.Sin(h)), CSng(-d.X * System.Math.Sin(h) + d.Y * System.Math.Cos(h)), d.Z)
        End Function
        Friend Shared Function HeadingToDirection(heading As Single) As Vector3
            Dim h As Double = heading * System.Math.PI / 180
            Return New Vector3(CSng(-System.Math.Sin(h)), CSng(System.Math.Cos(h)), 0)
        End Function
        Public Function Describe() As String
            Return Me.GetType().Name.ToLower() & " " & Handle & " (" & Model.ToString() & ")"
        End Function
        Public Overrides Function Equals(obj As Object) As Boolean
            Dim e As Entity = TryCast(obj, Entity)
            Return e IsNot Nothing AndAlso e.Handle = Handle
        End Function
        Public Overrides Function GetHashCode() As Integer
            Return Handle
        End Function
    End Class

    Public NotInheritable Class Ped
        Inherits Entity
        Public ReadOnly Property Task As Tasks
        Public Property Weapons As New WeaponCollection()
        Public Property AlwaysKeepTask As Boolean
        Public Property BlockPermanentEvents As Boolean
        Public Property IsRagdoll As Boolean
        ''' <summary>Clothes: component slot -> (drawable, texture); props: slot -> (index, texture).</summary>
        Public ReadOnly Components As New Dictionary(Of Integer, Integer())
        Public ReadOnly Props As New Dictionary(Of Integer, Integer())
        Friend theVehicle As Vehicle

        Friend Sub New(model As Model, position As Vector3)
            MyBase.New(model, position)
            Health = 200 : MaxHealth = 200
            Task = New Tasks(Me)
        End Sub
        Public ReadOnly Property CurrentVehicle As Vehicle
            Get
                If theVehicle IsNot Nothing AndAlso Not theVehicle.Exists() Then theVehicle = Nothing
                Return theVehicle
            End Get
        End Property
        Public ReadOnly Property IsHuman As Boolean
            Get
                Return Model.IsPed
            End Get
        End Property
        Public Function IsInVehicle() As Boolean
            Return CurrentVehicle IsNot Nothing
        End Function
        Public Function IsSittingInVehicle() As Boolean
            ' This is the same as IsInVehicle here. In the game a ped still getting in or out
            ' counts as in a vehicle but not as sitting in one.
            Return IsInVehicle()
        End Function
        Public Sub Kill()
            Health = 0
            Runtime.Log("killed " & Describe())
        End Sub
        Public Function GetBoneIndex(b As Bone) As Integer
            ' The bone id itself is returned here. In the game the index comes from the ped's
            ' skeleton and generally differs from the id.
            Return CInt(b)
        End Function
        Public Function GetBoneCoord(b As Bone) As Vector3
            ' Only the head and spine get fixed heights above Position here. Every other bone
            ' gives the ped's Position, unlike the game's animated skeleton.
            If b = Bone.SKEL_Head Then Return Position + New Vector3(0, 0, 0.7F)
            If b = Bone.SKEL_Spine2 Then Return Position + New Vector3(0, 0, 0.3F)
            Return Position
        End Function
    End Class

    Public NotInheritable Class Vehicle
        Inherits Entity
        Public Property PrimaryColor As VehicleColor
        Public Property SecondaryColor As VehicleColor
        Public Property TrimColor As VehicleColor
        Public Property RimColor As VehicleColor
        Public Property PearlescentColor As VehicleColor
        Public Property CustomPrimaryColor As Color
        Public Property CustomSecondaryColor As Color
        Public Property TireSmokeColor As Color
        Public Property EnginePowerMultiplier As Single = 1
        Public Property EngineTorqueMultiplier As Single = 1
        Public Property EngineHealth As Single = 1000
        Public Property PetrolTankHealth As Single = 1000
        Private theRoofState As VehicleRoofState = VehicleRoofState.Closed
        ''' <summary>An opening roof is open, and a closing one closed, by the next look.</summary>
        Public Property RoofState As VehicleRoofState
            Get
                Return theRoofState
            End Get
            Set(value As VehicleRoofState)
                theRoofState = If(value = VehicleRoofState.Opening, VehicleRoofState.Opened, If(value = VehicleRoofState.Closing, VehicleRoofState.Closed, value))
                Runtime.Log("roof of " & Describe() & " " & theRoofState.ToString().ToLower())
            End Set
        End Property
        Public Property IsUpsideDown As Boolean
        Public Property StrongAxles As Boolean
        Private ReadOnly openDoors As New HashSet(Of VehicleDoor)
        Private ReadOnly brokenDoors As New HashSet(Of VehicleDoor)

        Friend Sub New(model As Model, position As Vector3)
            MyBase.New(model, position)
        End Sub
        Public Sub ClearCustomPrimaryColor()
            CustomPrimaryColor = Color.Empty
        End Sub
        Public Sub ClearCustomSecondaryColor()
            CustomSecondaryColor = Color.Empty
        End Sub
        Public Sub Repair()
            Health = MaxHealth : EngineHealth = 1000 : PetrolTankHealth = 1000
            brokenDoors.Clear()
            Runtime.Log("repaired " & Describe())
        End Sub
        Public Function PlaceOnGround() As Boolean
            ' This always succeeds by setting Z to the flat ground height and leaving rotation
            ' untouched. In the game it returns false when it cannot place the vehicle.
            Position = New Vector3(Position.X, Position.Y, World.GroundHeight)
            Return True
        End Function
        Public Sub Explode()
            Health = 0 : EngineHealth = -4000
            Runtime.Log("exploded " & Describe())
        End Sub
        Public Sub ResetAlpha()
            Alpha = 255
        End Sub
        Public Function IsDoorOpen(d As VehicleDoor) As Boolean
            Return openDoors.Contains(d)
        End Function
        Public Function IsDoorBroken(d As VehicleDoor) As Boolean
            Return brokenDoors.Contains(d)
        End Function
        Public Sub OpenDoor(d As VehicleDoor, loose As Boolean, instantly As Boolean)
            ' loose and instantly are ignored here, so the door is open at once. In the game it
            ' swings open over time unless instantly is set.
            openDoors.Add(d)
        End Sub
        Public Sub CloseDoor(d As VehicleDoor, instantly As Boolean)
            openDoors.Remove(d)
        End Sub
        Public Sub BreakDoor(d As VehicleDoor)
            brokenDoors.Add(d)
        End Sub
    End Class

    Public NotInheritable Class Prop
        Inherits Entity
        Friend Sub New(model As Model, position As Vector3)
            MyBase.New(model, position)
        End Sub
    End Class

    ''' <summary>A ped's tasks. The one carried out here is a flight: World.Move flies the vehicle to the point.</summary>
    Public Class Tasks
        Private ReadOnly ped As Ped
        Friend FlightVehicle As Vehicle
        Friend FlightTarget As Vector3
        Friend FlightSpeed As Single

        Friend Sub New(ped As Ped)
            Me.ped = ped
        End Sub
        Public Sub ClearAll()
            FlightVehicle = Nothing
        End Sub
        ''' <summary>As in the game, this also takes the ped out of its vehicle at once.</summary>
        Public Sub ClearAllImmediately()
            ClearAll()
            If ped.CurrentVehicle Is Nothing Then Return
            Runtime.Log(ped.Describe() & " taken out of " & ped.CurrentVehicle.Describe())
            ped.theVehicle = Nothing
        End Sub
        Public Sub Wait(duration As Integer)
        End Sub
    End Class

    Public Class WeaponCollection
        Public ReadOnly Property Current As New Weapon()
    End Class

    Public Class Weapon
        Public Property Hash As WeaponHash = WeaponHash.Unarmed
    End Class

    Public Class Blip
        Public Property Color As BlipColor
        Public Property Name As String = ""
        Public Property Scale As Single = 1
        Public Sub Remove()
        End Sub
    End Class

    Public Structure RaycastResult
        Public ReadOnly DitHitAnything As Boolean
        Public ReadOnly HitCoords As Vector3
        Public ReadOnly HitEntity As Entity
        Friend Sub New(hit As Boolean, coords As Vector3, entity As Entity)
            DitHitAnything = hit : HitCoords = coords : HitEntity = entity
        End Sub
        Public ReadOnly Property DitHitEntity As Boolean
            Get
                Return HitEntity IsNot Nothing
            End Get
        End Property
    End Structure

    Public NotInheritable Class World
        Public Const GroundHeight As Single = 0
        Friend Shared ReadOnly Pool As New Dictionary(Of Integer, Entity)
        Private Shared playerDeadSince As DateTime = DateTime.MaxValue
        Friend Shared LastDeath As DateTime = DateTime.MinValue
        Public Shared Property RenderingCamera As Camera

        Public Shared Property CurrentDayTime As TimeSpan
            Get
                Return Runtime.DayTime
            End Get
            Set(value As TimeSpan)
                Runtime.DayTime = New TimeSpan(value.Hours, value.Minutes, value.Seconds)
            End Set
        End Property
        ''' <summary>A frame's motion: entities move by their velocity; attached ones follow their parent.</summary>
        Friend Shared Sub Move(seconds As Double)
            If seconds > 0.25 Then seconds = 0.25
            ' A dead player is brought back to life three seconds later, as the game does.
            Dim player As Ped = Game.Player.Character
            If player.IsAlive Then
                playerDeadSince = DateTime.MaxValue
            ElseIf playerDeadSince = DateTime.MaxValue Then
                ' The screen fades out on death; here nothing fades it back in but a script.
                playerDeadSince = DateTime.Now
                LastDeath = DateTime.Now
                Runtime.ScreenFadedOut = True
                Runtime.Log("player died, screen faded out")
            ElseIf DateTime.Now.Subtract(playerDeadSince).TotalSeconds > 3 Then
                player.Health = player.MaxHealth
                Runtime.Log("player respawned")
            End If
            ' A pilot with a flight task flies its vehicle straight to the point at the task's speed.
            For Each p As Ped In Pool.Values.OfType(Of Ped)()
                Dim v As Vehicle = p.Task.FlightVehicle
                If v Is Nothing OrElse Not v.Exists() OrElse p.IsDead Then Continue For
                Dim toTarget As Vector3 = p.Task.FlightTarget - v.Position
                v.Velocity = If(toTarget.Length() < 1, Vector3.Zero, Vector3.Normalize(toTarget) * p.Task.FlightSpeed)
            Next
            ' Gravity is not applied here, and HasGravity is never read, so an entity with no
            ' velocity keeps its height, unlike in the game.
            For Each e As Entity In Pool.Values
                If e.AttachedTo IsNot Nothing Then
                    e.Position = e.AttachedTo.GetOffsetInWorldCoords(e.AttachOffset)
                ElseIf TypeOf e Is Ped AndAlso DirectCast(e, Ped).CurrentVehicle IsNot Nothing Then
                    e.Position = DirectCast(e, Ped).CurrentVehicle.Position
                ElseIf Not e.FreezePosition AndAlso e.Velocity <> Vector3.Zero Then
                    e.Position = e.Position + e.Velocity * CSng(seconds)
                End If
            Next
        End Sub
        Friend Shared Sub EnterOrLeaveVehicle()
            Dim player As Ped = Game.Player.Character
            If player.CurrentVehicle IsNot Nothing Then
                Runtime.Log(player.Describe() & " left " & player.CurrentVehicle.Describe())
                player.theVehicle = Nothing
                Return
            End If
            Dim near As Vehicle = GetNearbyVehicles(player.Position, 10).OrderBy(Function(v) v.Position.DistanceTo(player.Position)).FirstOrDefault()
            If near Is Nothing Then Return
            player.theVehicle = near
            Runtime.Log(player.Describe() & " got into " & near.Describe())
        End Sub
        Public Shared Function GetAllEntities() As Entity()
            Return Pool.Values.ToArray()
        End Function
        Private Shared Function Add(Of T As Entity)(e As T) As T
            Pool(e.Handle) = e
            Runtime.Log("created " & e.Describe() & " at " & e.Position.ToString())
            Return e
        End Function
        Public Shared Function CreatePed(model As Model, position As Vector3) As Ped
            If Not model.IsPed Then Return Nothing
            ' Two peds can't stand in one spot: a new one is put a step beside those standing there.
            While Pool.Values.OfType(Of Ped).Any(Function(p) p.CurrentVehicle Is Nothing AndAlso p.Position.DistanceTo(position) < 0.5)
                position.X += 1
            End While
            Return Add(New Ped(model, position))
        End Function
        Public Shared Function CreateVehicle(model As Model, position As Vector3) As Vehicle
            If Not model.IsVehicle Then Return Nothing
            Return Add(New Vehicle(model, position))
        End Function
        Public Shared Function CreateProp(model As Model, position As Vector3, dynamic As Boolean, placeOnGround As Boolean) As Prop
            If Not model.IsValid OrElse model.IsPed OrElse model.IsVehicle Then Return Nothing
            If placeOnGround Then position.Z = GroundHeight
            Return Add(New Prop(model, position))
        End Function
        Public Shared Function CreateCamera(position As Vector3, rotation As Vector3, fov As Single) As Camera
            ' fov is ignored here, so the camera keeps only position and rotation.
            Return New Camera With {.Position = position, .Rotation = rotation}
        End Function
        Private Shared Function Nearby(Of T As Entity)(position As Vector3, radius As Single) As T()
            Return Pool.Values.OfType(Of T).Where(Function(e) e.Position.DistanceTo(position) <= radius).ToArray()
        End Function
        Public Shared Function GetNearbyEntities(position As Vector3, radius As Single) As Entity()
            Return Nearby(Of Entity)(position, radius)
        End Function
        Public Shared Function GetNearbyPeds(position As Vector3, radius As Single) As Ped()
            Return Nearby(Of Ped)(position, radius)
        End Function
        Public Shared Function GetNearbyVehicles(position As Vector3, radius As Single) As Vehicle()
            Return Nearby(Of Vehicle)(position, radius)
        End Function
        Public Shared Function GetNearbyProps(position As Vector3, radius As Single) As Prop()
            Return Nearby(Of Prop)(position, radius)
        End Function
        Public Shared Function GetAllVehicles() As Vehicle()
            Return Pool.Values.OfType(Of Vehicle).ToArray()
        End Function
        ''' <summary>
        ''' This method and DrawMarker below draw nothing here. In the game each call draws for the
        ''' current frame.
        ''' </summary>
        Public Shared Sub DrawLightWithRange(position As Vector3, color As Color, range As Single, intensity As Single)
        End Sub
        Public Shared Sub DrawMarker(type As MarkerType, pos As Vector3, dir As Vector3, rot As Vector3, scale As Vector3, color As Color)
        End Sub
        Public Shared Sub AddExplosion(position As Vector3, type As ExplosionType, radius As Single, cameraShake As Single)
            ' type and cameraShake are ignored here. Every non-invincible entity within radius
            ' drops to 0 health at once, with no falloff, force or fire as in the game.
            Runtime.Log("explosion at " & position.ToString())
            For Each e As Entity In Pool.Values.ToArray()
                If e.Position.DistanceTo(position) <= radius AndAlso Not e.IsInvincible Then e.Health = 0
            Next
        End Sub

        Public Shared Function Raycast(source As Vector3, target As Vector3, options As IntersectOptions) As RaycastResult
            Return RaycastCapsule(source, target, 0, options, Nothing)
        End Function
        Public Shared Function Raycast(source As Vector3, target As Vector3, options As IntersectOptions, ignoreEntity As Entity) As RaycastResult
            Return RaycastCapsule(source, target, 0, options, ignoreEntity)
        End Function
        Public Shared Function RaycastCapsule(source As Vector3, target As Vector3, radius As Single, options As IntersectOptions) As RaycastResult
            Return RaycastCapsule(source, target, radius, options, Nothing)
        End Function
        ''' <summary>The first entity whose bounding sphere the segment passes through, else the ground.</summary>
        Public Shared Function RaycastCapsule(source As Vector3, target As Vector3, radius As Single, options As IntersectOptions, ignoreEntity As Entity) As RaycastResult
            Dim seg As Vector3 = target - source
            Dim len As Single = seg.Length()
            Dim best As Single = Single.MaxValue
            Dim bestEnt As Entity = Nothing
            If len > 0 AndAlso options <> IntersectOptions.Map Then
                Dim dir As Vector3 = seg * (1 / len)
                For Each e As Entity In Pool.Values
                    If e Is ignoreEntity OrElse Not e.IsVisible Then Continue For
                    Dim size As Single = System.Math.Max(1.0F, e.Model.GetDimensions().Length() / 2)
                    ' A ray that starts inside an entity does not hit it.
                    If e.Position.DistanceTo(source) < size Then Continue For
                    Dim d As Vector3 = e.Position - source
                    Dim t As Single = d.X * dir.X + d.Y * dir.Y + d.Z * dir.Z
                    If t < 0 OrElse t > len Then Continue For
                    If (source + dir * t).DistanceTo(e.Position) <= size + radius AndAlso t < best Then
                        best = t : bestEnt = e
                    End If
                Next
                If bestEnt IsNot Nothing Then Return New RaycastResult(True, source + dir * best, bestEnt)
            End If
            If options <> IntersectOptions.Mission_Entities AndAlso (source.Z - GroundHeight) * (target.Z - GroundHeight) <= 0 AndAlso source.Z <> target.Z Then
                Dim t As Single = (source.Z - GroundHeight) / (source.Z - target.Z)
                Return New RaycastResult(True, source + seg * t, Nothing)
            End If
            Return New RaycastResult(False, target, Nothing)
        End Function
    End Class
End Namespace
