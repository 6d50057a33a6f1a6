' Stand-in for the game scripting API's GTA.Native namespace (v2 layout): Function.Call answers by
' hash the natives whose result a job depends on (screen text and rectangles, ped clothes and props,
' controls, models, screen effects and such) and records the rest in Function.Calls.
Imports System.Drawing
Imports GTA.Math
Imports GtaStandIn

Namespace GTA.Native
    Public Enum Hash As ULong
        ACTIVATE_FRONTEND_MENU = &HEF01D36B9C9D0C7BUL
        SET_PLAYER_MODEL = &HA1CADD00108836UL
        _IS_PED_PROP_VALID = &H2B16A3BFF1FBCE49UL
        SET_PED_INTO_VEHICLE = &HF75B0D629E1C063DUL
        CLEAR_ALL_PED_PROPS = &HCD8A7537A9B52F06UL
        CLEAR_PED_PROP = &H943E5B8E078E76EUL
        CREATE_OBJECT_NO_OFFSET = &H9A294B2138ABB884UL
        DELETE_ALL_TRAINS = &H736A718577F39C7DUL
        DISABLE_PED_PAIN_AUDIO = &HA9A41C1E940FB0E8UL
        DRAW_RECT = &H3A618A217E5154F0UL
        GET_PED_DRAWABLE_VARIATION = &H67F3780DD425D4FCUL
        GET_PED_PROP_INDEX = &H898CC20EA75BACD8UL
        GET_PED_PROP_TEXTURE_INDEX = &HE131A28626F81AB2UL
        GET_PED_TEXTURE_VARIATION = &H4A355E041E004E6UL
        GET_TIME_SINCE_LAST_ARREST = &H5063F92F07C2A316UL
        GET_TIME_SINCE_LAST_DEATH = &HC7034807558DDFCAUL
        IS_PED_COMPONENT_VARIATION_VALID = &HE825F6B6CEA7671DUL
        IS_SCREEN_FADED_OUT = &HB16FCE9DDC7BA182UL
        REMOVE_PARTICLE_FX_IN_RANGE = &HDD19FA1C6D657305UL
        REQUEST_MODEL = &H963D27A58DF860ACUL
        SET_PED_COMPONENT_VARIATION = &H262B14F48D29DE80UL
        SET_PED_DEFAULT_COMPONENT_VARIATION = &H45EEE61580806D63UL
        SET_PED_PROP_INDEX = &H93376B65A266EB5FUL
        SET_PED_RANDOM_COMPONENT_VARIATION = &HC8A9481A01E63C28UL
        SET_RANDOM_TRAINS = &H80D9F74197EA47D9UL
        SET_VEHICLE_HAS_STRONG_AXLES = &H92F0CF722BC4202FUL
        STOP_CURRENT_PLAYING_AMBIENT_SPEECH = &H7A73D05A607734C7UL
        STOP_PED_SPEAKING = &H9D64D7405520E3D3UL
        _START_SCREEN_EFFECT = &H2206BF9A37B7F724UL
        _STOP_ALL_SCREEN_EFFECTS = &HB4EDDC19532BFB85UL
        _STOP_SCREEN_EFFECT = &H68E835A1D0DC0E3UL
        ' Natives the stand-in answers for the project's helpers.
        IS_CONTROL_PRESSED = &HF3A21BCD95725A4AUL
        IS_CONTROL_JUST_PRESSED = &H580417101DDB492FUL
        IS_DISABLED_CONTROL_JUST_PRESSED = &H91AEF906BCA88877UL
        DISABLE_CONTROL_ACTION = &HFE99B66D079CF6BCUL
        ENABLE_CONTROL_ACTION = &H351220255D64C155UL
        GET_HASH_KEY = &HD24D37CC275948CCUL
        HAS_MODEL_LOADED = &H98A4EB5D89A0C952UL
        SET_TEXT_FONT = &H66E0276CC5F6B9DAUL
        SET_TEXT_COLOUR = &HBE6B23FFA53FB442UL
        _SET_TEXT_ENTRY = &H25FBB336DF1804CBUL
        ADD_TEXT_COMPONENT_SUBSTRING_PLAYER_NAME = &H6C188BE134E074AAUL
        _DRAW_TEXT = &HCD015E5BB0D96A57UL
        _IS_INPUT_DISABLED = &HA571D46727E2B718UL
        IS_DISABLED_CONTROL_PRESSED = &HE2587F8CBBD87B1DUL
        GET_DISABLED_CONTROL_NORMAL = &H11E65974A982637CUL
        GET_PED_TYPE = &HFF059E1E4C01E63CUL
        GET_ROOM_KEY_FROM_ENTITY = &H47C2A06D4F5F424BUL
        HAS_ENTITY_CLEAR_LOS_TO_ENTITY = &HFCDFF7B72D23A1ACUL
        HAS_ENTITY_BEEN_DAMAGED_BY_ENTITY = &HC86D67D52A707CF8UL
        CLEAR_ENTITY_LAST_DAMAGE_ENTITY = &HA72CD9CA74A5ECBAUL
        IS_EXPLOSION_IN_SPHERE = &HAB0F816885B0E483UL
        SET_ENTITY_PROOFS = &HFAEE099C6F890BB8UL
        SET_ENTITY_COLLISION = &H1A9205C1B9EE827FUL
        CREATE_PED_INSIDE_VEHICLE = &H7DD959874C1FD534UL
        GET_ENTITY_BONE_INDEX_BY_NAME = &HFB71170B7E76ACBAUL
        GET_WORLD_POSITION_OF_ENTITY_BONE = &H44A8FCB8ED227738UL
        DRAW_LINE = &H6B7256074AE34680UL
        SET_TIMECYCLE_MODIFIER = &H2C933ABF17A1DF41UL
        SET_TIMECYCLE_MODIFIER_STRENGTH = &H82E7FFCD5B2326B3UL
        CLEAR_TIMECYCLE_MODIFIER = &HF07E7745A236711UL
        GIVE_WEAPON_TO_PED = &HBF0FD6E56C964FCBUL
        REQUEST_NAMED_PTFX_ASSET = &HB80D8756B4668AB6UL
        _SET_PTFX_ASSET_NEXT_CALL = &H6C38AF3693A69A91UL
        START_PARTICLE_FX_LOOPED_ON_ENTITY = &H1AE42C1660FD6517UL
        START_PARTICLE_FX_NON_LOOPED_ON_ENTITY = &HD53A3B8DA0809D2UL
        STOP_PARTICLE_FX_LOOPED = &H8F75998877616996UL
        SET_PARTICLE_FX_NON_LOOPED_ALPHA = &H77168D722C58B2FCUL
        SET_PARTICLE_FX_LOOPED_ALPHA = &H726845132380142EUL
        SET_PARTICLE_FX_LOOPED_COLOUR = &H7F8F6405F4777AF6UL
        SET_PARTICLE_FX_LOOPED_OFFSETS = &HF7DDEBEC43483C43UL
        ADD_DECAL = &HB302244A1839BDADUL
        SHOOT_SINGLE_BULLET_BETWEEN_COORDS = &H867654CBC7606F2CUL
        GET_SOUND_ID = &H430386FE9BF80B45UL
        PLAY_SOUND_FROM_ENTITY = &HE65F427EB70AB1EDUL
        STOP_SOUND = &HA3B0C41BA5CC0BB5UL
        RELEASE_SOUND_ID = &H353FC880830B88FAUL
        PLAY_PAIN = &HBC9AE166038A5CECUL
    End Enum

    Public Class InputArgument
        Public ReadOnly Value As Object
        Private Sub New(value As Object)
            Me.Value = value
        End Sub
        Public Shared Widening Operator CType(v As Integer) As InputArgument
            Return New InputArgument(v)
        End Operator
        Public Shared Widening Operator CType(v As Short) As InputArgument
            Return New InputArgument(CInt(v))
        End Operator
        Public Shared Widening Operator CType(v As Byte) As InputArgument
            Return New InputArgument(CInt(v))
        End Operator
        Public Shared Widening Operator CType(v As Double) As InputArgument
            Return New InputArgument(v)
        End Operator
        Public Shared Widening Operator CType(v As Single) As InputArgument
            Return New InputArgument(CDbl(v))
        End Operator
        Public Shared Widening Operator CType(v As Boolean) As InputArgument
            Return New InputArgument(v)
        End Operator
        Public Shared Widening Operator CType(v As String) As InputArgument
            Return New InputArgument(v)
        End Operator
        Public Shared Widening Operator CType(v As Entity) As InputArgument
            Return New InputArgument(v)
        End Operator
        Public Shared Widening Operator CType(v As Ped) As InputArgument
            Return New InputArgument(v)
        End Operator
        Public Shared Widening Operator CType(v As Vehicle) As InputArgument
            Return New InputArgument(v)
        End Operator
        Public Shared Widening Operator CType(v As Prop) As InputArgument
            Return New InputArgument(v)
        End Operator
        Public Shared Widening Operator CType(v As Player) As InputArgument
            Return New InputArgument(v)
        End Operator
        Public Overrides Function ToString() As String
            If TypeOf Value Is Entity Then Return DirectCast(Value, Entity).Describe()
            Return Convert.ToString(Value, Globalization.CultureInfo.InvariantCulture)
        End Function
    End Class

    Public NotInheritable Class [Function]
        Public Shared ReadOnly Calls As New List(Of String)
        Private Shared pendingText As String = ""
        Private Shared nextId As Integer = 0
        Private Shared textColor As Color = Color.White

        Public Shared Sub [Call](hash As Hash, ParamArray args As InputArgument())
            Run(hash, args)
        End Sub
        Public Shared Function [Call](Of T)(hash As Hash, ParamArray args As InputArgument()) As T
            Dim r As Object = Run(hash, args)
            ' A native the stub only records returns Nothing here, so Call(Of T) gives the default
            ' of T (0, False or Nothing) where the game would return a real answer,
            ' IS_EXPLOSION_IN_SPHERE for one.
            If r Is Nothing Then Return Nothing
            If TypeOf r Is T Then Return DirectCast(r, T)
            Return CType(Convert.ChangeType(r, GetType(T)), T)
        End Function

        Private Shared Function I(args As InputArgument(), n As Integer) As Integer
            Return CInt(args(n).Value)
        End Function
        Private Shared Function Ped(args As InputArgument(), n As Integer) As Ped
            Return TryCast(args(n).Value, Ped)
        End Function

        Private Shared Function Run(hash As Hash, args As InputArgument()) As Object
            Select Case hash
                Case Hash.SET_TEXT_COLOUR
                    textColor = Color.FromArgb(I(args, 3), I(args, 0), I(args, 1), I(args, 2))
                Case Hash._SET_TEXT_ENTRY
                    pendingText = ""
                Case Hash.ADD_TEXT_COMPONENT_SUBSTRING_PLAYER_NAME
                    pendingText &= CStr(args(0).Value)
                Case Hash._DRAW_TEXT
                    Runtime.DrawnTexts.Add(New DrawnText With {.Text = pendingText, .X = CDbl(args(0).Value), .Y = CDbl(args(1).Value), .Color = textColor})
                Case Hash.DRAW_RECT, Hash.SET_TEXT_FONT, &H7C837F9A01C34C9UL, &HC02F4DBFB51D988BUL, &H465C84BC39F1C351UL, &H441603240D202FA6UL
                    ' Rectangles and text settings only shape what is drawn.
                Case Hash.IS_CONTROL_PRESSED
                    Return Runtime.ControlPressed(I(args, 1), False)
                Case Hash.IS_CONTROL_JUST_PRESSED
                    Return Runtime.ControlJustPressed(I(args, 1), False)
                Case Hash._IS_INPUT_DISABLED
                    ' Always True, as if keyboard and mouse were in use; the game answers by the
                    ' input device last used.
                    Return True
                Case Hash.IS_DISABLED_CONTROL_PRESSED
                    Return Runtime.ControlPressed(I(args, 1), True)
                Case Hash.IS_DISABLED_CONTROL_JUST_PRESSED
                    Return Runtime.ControlJustPressed(I(args, 1), True)
                Case Hash.DISABLE_CONTROL_ACTION
                    Runtime.SetControlEnabled(I(args, 1), False)
                Case Hash.ENABLE_CONTROL_ACTION
                    Runtime.SetControlEnabled(I(args, 1), True)
                Case Hash.GET_HASH_KEY
                    Return Models.HashOf(CStr(args(0).Value))
                Case Hash.REQUEST_MODEL
                    Call New Model(I(args, 0)).Request()
                Case Hash.HAS_MODEL_LOADED
                    Return New Model(I(args, 0)).IsLoaded
                Case Hash.GET_PED_DRAWABLE_VARIATION, Hash.GET_PED_TEXTURE_VARIATION, Hash.GET_PED_PROP_INDEX, Hash.GET_PED_PROP_TEXTURE_INDEX
                    Dim p As Ped = Ped(args, 0)
                    Dim bag As Dictionary(Of Integer, Integer()) = If(hash = Hash.GET_PED_DRAWABLE_VARIATION OrElse hash = Hash.GET_PED_TEXTURE_VARIATION, p.Components, p.Props)
                    Dim v() As Integer = Nothing
                    If Not bag.TryGetValue(I(args, 1), v) Then v = If(bag Is p.Props, {-1, -1}, {0, 0})
                    Return If(hash = Hash.GET_PED_DRAWABLE_VARIATION OrElse hash = Hash.GET_PED_PROP_INDEX, v(0), v(1))
                Case Hash.IS_PED_COMPONENT_VARIATION_VALID
                    ' Each slot has drawables 0..9 with textures 0..3.
                    Return I(args, 2) >= 0 AndAlso I(args, 2) < 10 AndAlso I(args, 3) >= 0 AndAlso I(args, 3) < 4
                Case Hash.SET_PED_COMPONENT_VARIATION
                    Ped(args, 0).Components(I(args, 1)) = {I(args, 2), I(args, 3)}
                    Runtime.Log("component " & I(args, 1) & " of " & Ped(args, 0).Describe() & " = " & I(args, 2) & "/" & I(args, 3))
                Case Hash.SET_PED_DEFAULT_COMPONENT_VARIATION
                    Ped(args, 0).Components.Clear()
                    Runtime.Log("default clothes on " & Ped(args, 0).Describe())
                Case Hash.SET_PED_RANDOM_COMPONENT_VARIATION
                    ' The second argument is ignored and slots 0 to 11 all get random values; the
                    ' game picks only variations valid for the ped's model.
                    Dim r As New Random()
                    For slot As Integer = 0 To 11
                        Ped(args, 0).Components(slot) = {r.Next(10), r.Next(4)}
                    Next
                    Runtime.Log("random clothes on " & Ped(args, 0).Describe())
                Case Hash.SET_PED_PROP_INDEX
                    Ped(args, 0).Props(I(args, 1)) = {I(args, 2), I(args, 3)}
                    Runtime.Log("prop " & I(args, 1) & " of " & Ped(args, 0).Describe() & " = " & I(args, 2) & "/" & I(args, 3))
                Case Hash.CLEAR_PED_PROP
                    Ped(args, 0).Props.Remove(I(args, 1))
                    Runtime.Log("prop " & I(args, 1) & " of " & Ped(args, 0).Describe() & " removed")
                Case Hash.CLEAR_ALL_PED_PROPS
                    Ped(args, 0).Props.Clear()
                    Runtime.Log("all props of " & Ped(args, 0).Describe() & " removed")
                Case Hash.SET_PLAYER_MODEL
                    ' The player becomes a new ped of that model, where the old one stood.
                    Dim player As Player = DirectCast(args(0).Value, Player)
                    Dim old As Ped = player.Character
                    Dim p As Ped = World.CreatePed(New Model(I(args, 1)), old.Position)
                    If p IsNot Nothing Then
                        p.Position = old.Position
                        p.Heading = old.Heading
                        player.Character = p
                        old.Delete()
                        Runtime.Log("player is now " & p.Describe())
                    End If
                Case Hash._IS_PED_PROP_VALID
                    ' Each prop slot has props 0..9 with textures 0..3.
                    Return I(args, 2) >= 0 AndAlso I(args, 2) < 10 AndAlso I(args, 3) >= 0 AndAlso I(args, 3) < 4
                Case Hash.CREATE_OBJECT_NO_OFFSET
                    Return World.CreateProp(New Model(I(args, 0)), New Vector3(CSng(args(1).Value), CSng(args(2).Value), CSng(args(3).Value)), False, False)
                Case Hash.SET_VEHICLE_HAS_STRONG_AXLES
                    DirectCast(args(0).Value, Vehicle).StrongAxles = CBool(args(1).Value)
                    Runtime.Log("strong axles " & CBool(args(1).Value) & " on " & DirectCast(args(0).Value, Vehicle).Describe())
                Case Hash.DELETE_ALL_TRAINS
                    ' Only vehicles of the freight model are removed; the game deletes every
                    ' train, carriages included.
                    For Each v As Vehicle In World.GetAllVehicles()
                        If New Model("freight").Hash = v.Model.Hash Then v.Delete()
                    Next
                Case Hash.IS_SCREEN_FADED_OUT
                    Return Runtime.ScreenFadedOut
                Case Hash.GET_TIME_SINCE_LAST_ARREST
                    ' Always -1 here; the game returns milliseconds since the player's last
                    ' arrest, and -1 only when there has been none.
                    Return -1
                Case Hash.GET_TIME_SINCE_LAST_DEATH
                    If World.LastDeath = DateTime.MinValue Then Return -1
                    Return CInt(DateTime.Now.Subtract(World.LastDeath).TotalMilliseconds)
                Case Hash.SET_PED_INTO_VEHICLE
                    Ped(args, 0).theVehicle = DirectCast(args(1).Value, Vehicle)
                    Runtime.Log(Ped(args, 0).Describe() & " got into " & Ped(args, 0).theVehicle.Describe())
                Case Hash._START_SCREEN_EFFECT
                    Runtime.ScreenEffects.Add(CStr(args(0).Value))
                    Runtime.Log("screen effect " & CStr(args(0).Value) & " started")
                Case Hash._STOP_SCREEN_EFFECT
                    Runtime.ScreenEffects.Remove(CStr(args(0).Value))
                    Runtime.Log("screen effect " & CStr(args(0).Value) & " stopped")
                Case Hash._STOP_ALL_SCREEN_EFFECTS
                    Runtime.ScreenEffects.Clear()
                    Runtime.Log("all screen effects stopped")
                Case Hash.GET_PED_TYPE
                    ' Only the s_m_y_cop_01 model gets the other value; the game reports the ped's
                    ' own type, whatever its model.
                    Return If(Ped(args, 0).Model.Hash = New Model("s_m_y_cop_01").Hash, 6, 4)
                Case Hash.HAS_ENTITY_CLEAR_LOS_TO_ENTITY
                    ' Always True: walls and other entities never block the line of sight here,
                    ' unlike in the game.
                    Return True
                Case Hash.GET_ENTITY_BONE_INDEX_BY_NAME
                    ' Always 0, even for a bone name the entity lacks, where the game returns -1.
                    Return 0
                Case Hash.GET_WORLD_POSITION_OF_ENTITY_BONE
                    ' The stand-in's entities have no skeleton: every bone is at the entity's place.
                    Return DirectCast(args(0).Value, Entity).Position
                Case Hash.CREATE_PED_INSIDE_VEHICLE
                    Dim v As Vehicle = DirectCast(args(0).Value, Vehicle)
                    ' Ped type (1) and seat (3) are ignored: the ped is only linked to the
                    ' vehicle, not placed in a seat as the game does.
                    Dim p As Ped = World.CreatePed(New Model(I(args, 2)), v.Position)
                    If p IsNot Nothing Then p.theVehicle = v
                    Return p
                Case Hash.SHOOT_SINGLE_BULLET_BETWEEN_COORDS
                    ' The bullet hits the first entity between the two points, other than its owner.
                    Dim owner As Entity = TryCast(args(9).Value, Entity)
                    ' Only the owner (9) and damage (6) are used: no weapon, speed or sound, and
                    ' the damage goes straight to the health of a live, non-invincible entity.
                    Dim r As RaycastResult = World.Raycast(New Vector3(CSng(args(0).Value), CSng(args(1).Value), CSng(args(2).Value)), New Vector3(CSng(args(3).Value), CSng(args(4).Value), CSng(args(5).Value)), IntersectOptions.Everything, owner)
                    If r.DitHitEntity AndAlso Not r.HitEntity.IsInvincible AndAlso r.HitEntity.IsAlive Then
                        r.HitEntity.Health = System.Math.Max(0, r.HitEntity.Health - I(args, 6))
                        r.HitEntity.LastDamager = owner
                        Runtime.Log("bullet hit " & r.HitEntity.Describe() & ", health " & r.HitEntity.Health)
                    End If
                Case Hash.HAS_ENTITY_BEEN_DAMAGED_BY_ENTITY
                    Dim victim As Entity = TryCast(args(0).Value, Entity)
                    Return victim IsNot Nothing AndAlso victim.LastDamager IsNot Nothing AndAlso victim.LastDamager.Equals(args(1).Value)
                Case Hash.CLEAR_ENTITY_LAST_DAMAGE_ENTITY
                    DirectCast(args(0).Value, Entity).LastDamager = Nothing
                Case &H23703CD154E83B88UL
                    ' The heli mission task: the pilot (0) flies the vehicle (1) to the point (4, 5, 6) at the speed (8).
                    Dim task As Tasks = Ped(args, 0).Task
                    task.FlightVehicle = DirectCast(args(1).Value, Vehicle)
                    task.FlightTarget = New Vector3(CSng(args(4).Value), CSng(args(5).Value), CSng(args(6).Value))
                    task.FlightSpeed = CSng(args(8).Value)
                Case Hash.GET_SOUND_ID, Hash.START_PARTICLE_FX_LOOPED_ON_ENTITY
                    ' Sound ids and looped effect handles come from one shared counter and nothing
                    ' is played or shown; any further arguments are ignored.
                    nextId += 1
                    Return nextId
                Case Else
                    SyncLock Calls
                        ' Calls is a log kept only by this stub, with no counterpart in the game
                        ' scripting API; once it holds over 1000 entries the oldest is dropped
                        ' before each add.
                        If Calls.Count > 1000 Then Calls.RemoveAt(0)
                        Calls.Add("0x" & CULng(hash).ToString("X16") & "(" & String.Join(", ", args.Select(Function(a) a.ToString())) & ")")
                    End SyncLock
            End Select
            Return Nothing
        End Function
    End Class
End Namespace
