Imports System.Drawing
Imports System.IO
Imports System.Windows.Forms
Imports GTA
Imports GTA.Math
Imports GTA.Native

''' <summary>
''' Shared helpers for the scripts: input, entities, geometry, drawing, messages, logs, camera,
''' particle effects and sounds. Every member is Shared.
''' </summary>
Public Class THelper

#Region "Enums"
    ''' <summary>The game's control indices.</summary>
    Public Enum controls
        INPUT_NEXT_CAMERA = 0
        INPUT_CHARACTER_WHEEL = 19
        INPUT_SPRINT = 21
        INPUT_JUMP = 22
        INPUT_ENTER = 23
        INPUT_ATTACK = 24
        INPUT_AIM = 25
        INPUT_LOOK_BEHIND = 26
        INPUT_MOVE_UP_ONLY = 32
        INPUT_MOVE_DOWN_ONLY = 33
        INPUT_MOVE_LEFT_ONLY = 34
        INPUT_MOVE_RIGHT_ONLY = 35
        INPUT_DUCK = 36
        INPUT_SELECT_WEAPON = 37
        INPUT_PICKUP = 38
        INPUT_COVER = 44
        INPUT_RELOAD = 45
        INPUT_TALK = 46
        INPUT_CONTEXT = 51
        INPUT_VEH_AIM = 68
        INPUT_VEH_ATTACK = 69
        INPUT_VEH_EXIT = 75
        INPUT_VEH_LOOK_BEHIND = 79
        INPUT_VEH_CIN_CAM = 80
        INPUT_VEH_NEXT_RADIO = 81
        INPUT_VEH_PREV_RADIO = 82
        INPUT_VEH_RADIO_WHEEL = 85
        INPUT_MELEE_ATTACK_LIGHT = 140
        INPUT_PARACHUTE_DEPLOY = 144
        INPUT_PARACHUTE_DETACH = 145
        INPUT_SELECT_WEAPON_UNARMED = 157
        INPUT_SELECT_WEAPON_MELEE = 158
        INPUT_SELECT_WEAPON_HANDGUN = 159
        INPUT_SELECT_WEAPON_SHOTGUN = 160
        INPUT_SELECT_WEAPON_SMG = 161
        INPUT_SELECT_WEAPON_AUTO_RIFLE = 162
        INPUT_SELECT_WEAPON_SNIPER = 163
        INPUT_SELECT_WEAPON_HEAVY = 164
        INPUT_SELECT_WEAPON_SPECIAL = 165
        INPUT_CELLPHONE_UP = 172
        INPUT_CELLPHONE_DOWN = 173
        INPUT_CELLPHONE_LEFT = 174
        INPUT_CELLPHONE_RIGHT = 175
        INPUT_CELLPHONE_CANCEL = 177
        INPUT_FRONTEND_DOWN = 187
        INPUT_FRONTEND_UP = 188
        INPUT_FRONTEND_PAUSE = 199
        INPUT_FRONTEND_ACCEPT = 201
        INPUT_FRONTEND_CANCEL = 202
        INPUT_INTERACTION_MENU = 244
        INPUT_ATTACK2 = 257
    End Enum
    ''' <summary>Ped bone ids, each shown by getBoneName.</summary>
    Public Enum bones
        root = 0
        head = 31086
        neck = 39317
        spine = 11816
        spine0 = 23553
        spine1 = 24816
        spine2 = 24817
        spine3 = 24818
        r_hand = 28422
        r_foreArm = 18905
        r_knee = 36864
        r_foot = 24806
        l_hand = 60309
        l_foreArm = 57005
        l_knee = 63931
        l_foot = 57717
    End Enum
    Public Enum TDecalTypes
        burn1 = 4421
        burn2 = 4422
        burn3 = 4423
    End Enum
    Public Enum pedType
        Male = 4
    End Enum
    Public Enum TPainType
        pain_pos_puke = 28
    End Enum
#End Region

#Region "Input and controls"
    ''' <summary>The key is held right now.</summary>
    Public Shared Function _iskeyPressed(k As Keys) As Boolean
        Return Game.IsKeyPressed(k)
    End Function
    Public Shared Function usingController() As Boolean
        Return Not Native.Function.Call(Of Boolean)(Hash._IS_INPUT_DISABLED, 2)
    End Function
    ''' <summary>Pad: hold the character wheel and press context to open or close a menu.</summary>
    Public Shared Function control_showMenuPressed() As Boolean
        Return usingController() AndAlso isButtonPressed(controls.INPUT_CHARACTER_WHEEL) AndAlso isButtonJustPressed(controls.INPUT_CONTEXT, False)
    End Function
    ''' <summary>Pad: Sprint selects the menu item (TMenu disables the control while a pad is used).</summary>
    Public Shared Function control_selectMenuItemPressed() As Boolean
        Return usingController() AndAlso isDisabledButtonJustPressed(controls.INPUT_SPRINT, False)
    End Function
    ''' <summary>False disables the control for this frame; True enables it again.</summary>
    Public Shared Sub toggleControl(c As controls, bEnable As Boolean)
        Native.Function.Call(If(bEnable, Hash.ENABLE_CONTROL_ACTION, Hash.DISABLE_CONTROL_ACTION), 0, CInt(c), True)
    End Sub
    ''' <summary>Blocks the phone, and the arrows when the menu moves with them, while a menu is open.</summary>
    Public Shared Sub toggleMenuControl(bEnable As Boolean)
        toggleControl(controls.INPUT_CELLPHONE_CANCEL, bEnable)
        toggleControl(controls.INPUT_FRONTEND_PAUSE, bEnable)
        For Each c As controls In {controls.INPUT_CELLPHONE_UP, controls.INPUT_CELLPHONE_DOWN, controls.INPUT_CELLPHONE_LEFT, controls.INPUT_CELLPHONE_RIGHT}
            toggleControl(c, bEnable)
        Next
    End Sub
    ''' <summary>
    ''' The control is read whether or not the script disabled it this frame: the drones disable
    ''' the camera, aim and attack controls for the game and read them themselves.
    ''' </summary>
    Public Shared Function isButtonPressed(c As controls) As Boolean
        Return Native.Function.Call(Of Boolean)(Hash.IS_DISABLED_CONTROL_PRESSED, 0, CInt(c))
    End Function
    ''' <summary>The second argument is False at every caller; its meaning can't be seen, so it is not used.</summary>
    Public Shared Function isButtonJustPressed(c As controls, bUnused As Boolean) As Boolean
        Return Native.Function.Call(Of Boolean)(Hash.IS_DISABLED_CONTROL_JUST_PRESSED, 0, CInt(c))
    End Function
    Public Shared Function isDisabledButtonJustPressed(c As controls, bUnused As Boolean) As Boolean
        Return Native.Function.Call(Of Boolean)(Hash.IS_DISABLED_CONTROL_JUST_PRESSED, 0, CInt(c))
    End Function
    ''' <summary>Shows the controls held this frame.</summary>
    Public Shared Sub showButtonPressed()
        Dim held As New List(Of String)
        For Each c As controls In [Enum].GetValues(GetType(controls))
            If Native.Function.Call(Of Boolean)(Hash.IS_DISABLED_CONTROL_PRESSED, 0, CInt(c)) Then held.Add(c.ToString() & " (" & CInt(c) & ")")
        Next
        If held.Count > 0 Then UI.ShowSubtitle(String.Join(", ", held), 500)
    End Sub
    Public Shared Function getMouseChange_X(bController As Boolean) As Double
        Return Native.Function.Call(Of Double)(Hash.GET_DISABLED_CONTROL_NORMAL, 0, 1) * If(bController, 5, 10)
    End Function
    Public Shared Function getMouseChange_Y(bController As Boolean) As Double
        Return Native.Function.Call(Of Double)(Hash.GET_DISABLED_CONTROL_NORMAL, 0, 2) * If(bController, 5, 10)
    End Function
#End Region

#Region "Entities"
    Public Shared Function Exists(e As Entity) As Boolean
        Return e IsNot Nothing AndAlso e.Exists()
    End Function
    Public Shared Function blipExists(b As Blip) As Boolean
        Return b IsNot Nothing
    End Function
    Public Shared Function isPed(e As Entity) As Boolean
        Return Exists(e) AndAlso TypeOf e Is Ped
    End Function
    Public Shared Function isVehicle(e As Entity) As Boolean
        Return Exists(e) AndAlso TypeOf e Is Vehicle
    End Function
    Public Shared Function isObject(e As Entity) As Boolean
        Return Exists(e) AndAlso TypeOf e Is Prop
    End Function
    Public Shared Function entityIs(a As Entity, b As Entity) As Boolean
        Return a IsNot Nothing AndAlso b IsNot Nothing AndAlso a.Handle = b.Handle
    End Function
    Public Shared Function isCop(e As Entity) As Boolean
        Return isPed(e) AndAlso Native.Function.Call(Of Integer)(Hash.GET_PED_TYPE, e) = 6
    End Function
    Public Shared Function pedListContains(l As List(Of Ped), handle As Integer) As Boolean
        Return l.Exists(Function(p) p IsNot Nothing AndAlso p.Handle = handle)
    End Function
    Public Shared Function getRoomOfEntity(e As Entity) As Integer
        Return Native.Function.Call(Of Integer)(Hash.GET_ROOM_KEY_FROM_ENTITY, e)
    End Function
    Public Shared Function hasEntClearLOSToEnt(a As Entity, b As Entity, flags As Integer) As Boolean
        Return Native.Function.Call(Of Boolean)(Hash.HAS_ENTITY_CLEAR_LOS_TO_ENTITY, a, b, flags)
    End Function
    Public Shared Function hasEntityBeenDamagedByEnt(victim As Entity, attacker As Entity, p As Integer) As Boolean
        If Not Exists(victim) OrElse Not Exists(attacker) Then Return False
        Return Native.Function.Call(Of Boolean)(Hash.HAS_ENTITY_BEEN_DAMAGED_BY_ENTITY, victim, attacker, p)
    End Function
    Public Shared Sub clearEntityLastDamageEntity(e As Entity)
        If Exists(e) Then Native.Function.Call(Hash.CLEAR_ENTITY_LAST_DAMAGE_ENTITY, e)
    End Sub
    Public Shared Function realExplosionInArea(pos As Vector3, radius As Double) As Boolean
        Return Native.Function.Call(Of Boolean)(Hash.IS_EXPLOSION_IN_SPHERE, -1, pos.X, pos.Y, pos.Z, radius)
    End Function
    Public Shared Sub setEntityProofs(e As Entity, bullet As Boolean, fire As Boolean, explosion As Boolean, collision As Boolean, melee As Boolean, p6 As Boolean, p7 As Boolean, drown As Boolean)
        Native.Function.Call(Hash.SET_ENTITY_PROOFS, e, bullet, fire, explosion, collision, melee, p6, p7, drown)
    End Sub
    Public Shared Sub setCollision(e As Entity, bCollision As Boolean, bKeepPhysics As Boolean)
        Native.Function.Call(Hash.SET_ENTITY_COLLISION, e, bCollision, bKeepPhysics)
    End Sub

    Private Shared releaseQueue As New List(Of KeyValuePair(Of Entity, Date))
    ''' <summary>Releases the entity to the game once the delay has passed (see helper_tick).</summary>
    Public Shared Sub MarkAsNoLongerNeeded(e As Entity, delayMs As Integer)
        If Exists(e) Then releaseQueue.Add(New KeyValuePair(Of Entity, Date)(e, Now.AddMilliseconds(delayMs)))
    End Sub
    ''' <summary>Per-tick housekeeping: the delayed releases.</summary>
    Public Shared Sub helper_tick()
        For i As Integer = releaseQueue.Count - 1 To 0 Step -1
            If Now >= releaseQueue(i).Value Then
                If Exists(releaseQueue(i).Key) Then releaseQueue(i).Key.MarkAsNoLongerNeeded()
                releaseQueue.RemoveAt(i)
            End If
        Next
    End Sub
#End Region

#Region "Models and spawning"
    Public Shared Function getHashKey(s As String) As Integer
        Return Native.Function.Call(Of Integer)(Hash.GET_HASH_KEY, s)
    End Function
    ''' <summary>A hash of -1 means the name's hash. With bWait, waits up to the timeout for the load.</summary>
    Public Shared Sub requestModel(sName As String, lHash As Long, timeoutMs As Integer, bWait As Boolean)
        Dim m As New Model(If(lHash = -1, getHashKey(sName), CInt(lHash)))
        m.Request()
        Dim start As Date = Now
        While bWait AndAlso Not m.IsLoaded AndAlso Now.Subtract(start).TotalMilliseconds < timeoutMs
            Script.Wait(10)
        End While
    End Sub
    Public Shared Function modelLoaded(sName As String, lHash As Long) As Boolean
        Return New Model(If(lHash = -1, getHashKey(sName), CInt(lHash))).IsLoaded
    End Function
    Public Shared Function createVehicle(iHash As Integer, pos As Vector3, heading As Double, bNetwork As Boolean, bScriptHost As Boolean) As Vehicle
        Dim v As Vehicle = World.CreateVehicle(New Model(iHash), pos)
        If v IsNot Nothing Then v.Heading = heading
        Return v
    End Function
    Public Shared Function createPed(iHash As Integer, pos As Vector3, heading As Double, bNetwork As Boolean, bScriptHost As Boolean) As Ped
        Dim p As Ped = World.CreatePed(New Model(iHash), pos)
        If p IsNot Nothing Then p.Heading = heading
        Return p
    End Function
    Public Shared Function createProp(iHash As Integer, pos As Vector3, bNetwork As Boolean, bScriptHost As Boolean, bDynamic As Boolean, i1 As Integer, i2 As Integer) As Prop
        Return World.CreateProp(New Model(iHash), pos, bDynamic, False)
    End Function
    Public Shared Function createPedInsideVeh(iHash As Integer, v As Vehicle, t As pedType, seat As VehicleSeat) As Ped
        Return Native.Function.Call(Of Ped)(Hash.CREATE_PED_INSIDE_VEHICLE, v, CInt(t), iHash, CInt(seat), False, False)
    End Function
    ''' <summary>A point a distance in front of the player, between the two numbers, on the ground.</summary>
    Public Shared Function getCreationPos(minDist As Double, maxDist As Double) As Vector3
        Dim p As Ped = Game.Player.Character
        Return getGroundPos(p.GetOffsetInWorldCoords(New Vector3(0, CSng(System.Math.Max(minDist, maxDist)), 2)))
    End Function
#End Region

#Region "Geometry"
    Public Shared Function RotationToDirection(rot As Vector3) As Vector3
        Dim z As Double = rot.Z * System.Math.PI / 180, x As Double = rot.X * System.Math.PI / 180
        Return New Vector3(CSng(-System.Math.Sin(z) * System.Math.Abs(System.Math.Cos(x))), CSng(System.Math.Cos(z) * System.Math.Abs(System.Math.Cos(x))), CSng(System.Math.Sin(x)))
    End Function
    Public Shared Function directionToRotation(dir As Vector3, roll As Double) As Vector3
        dir = Vector3.Normalize(dir)
        Return New Vector3(CSng(System.Math.Asin(dir.Z) * 180 / System.Math.PI), CSng(roll), CSng(directionToHeading(dir)))
    End Function
    Public Shared Function directionToHeading(dir As Vector3) As Double
        Return System.Math.Atan2(-dir.X, dir.Y) * 180 / System.Math.PI
    End Function
    Public Shared Function HeadingToDirection(heading As Double) As Vector3
        Dim h As Double = heading * System.Math.PI / 180
        Return New Vector3(CSng(-System.Math.Sin(h)), CSng(System.Math.Cos(h)), 0)
    End Function
    ''' <summary>Signed difference b - a, in -180..180.</summary>
    Public Shared Function headingDiff(a As Double, b As Double) As Double
        Dim d As Double = (b - a) Mod 360
        If d > 180 Then d -= 360
        If d < -180 Then d += 360
        Return d
    End Function
    Private Shared ReadOnly rnd As New Random()
    Public Shared Function around3D(v As Vector3, r As Double) As Vector3
        Dim d As New Vector3(CSng(rnd.NextDouble() * 2 - 1), CSng(rnd.NextDouble() * 2 - 1), CSng(rnd.NextDouble() * 2 - 1))
        Return v + Vector3.Normalize(d) * CSng(rnd.NextDouble() * r)
    End Function
    Public Shared Function getDistance2D(a As Vector3, b As Vector3) As Double
        Return System.Math.Round(a.DistanceTo2D(b), 2)
    End Function
    Public Shared Function getGroundPos(v As Vector3) As Vector3
        Dim r As RaycastResult = World.Raycast(v, v + Vector3.WorldDown * 1000, IntersectOptions.Map)
        If r.DitHitAnything Then Return r.HitCoords
        Return v
    End Function
    ''' <summary>World to screen, as 0..1 fractions; (-1, -1) when behind the camera.</summary>
    Public Shared Function Convert3dTo2d(pos As Vector3) As Vector2
        Dim camPos As Vector3 = getPlayerCamPos(), camDir As Vector3 = getPlayerCamDir()
        Dim d As Vector3 = pos - camPos
        Dim fwd As Single = d.X * camDir.X + d.Y * camDir.Y + d.Z * camDir.Z
        If fwd <= 0 Then Return New Vector2(-1, -1)
        Dim right As New Vector3(camDir.Y, -camDir.X, 0)
        right = Vector3.Normalize(right)
        Dim up As Vector3 = New Vector3(right.Y * camDir.Z - right.Z * camDir.Y, right.Z * camDir.X - right.X * camDir.Z, right.X * camDir.Y - right.Y * camDir.X)
        Dim x As Single = (d.X * right.X + d.Y * right.Y + d.Z * right.Z) / fwd
        Dim y As Single = (d.X * up.X + d.Y * up.Y + d.Z * up.Z) / fwd
        Return New Vector2(0.5F + x * 0.5F, 0.5F - y * 0.5F * 16 / 9)
    End Function
    Public Shared Function getEntityBoneCoord(e As Entity, boneName As String) As Vector3
        Dim i As Integer = Native.Function.Call(Of Integer)(Hash.GET_ENTITY_BONE_INDEX_BY_NAME, e, boneName)
        If i = -1 Then Return e.Position
        Return Native.Function.Call(Of Vector3)(Hash.GET_WORLD_POSITION_OF_ENTITY_BONE, e, i)
    End Function
    Public Shared Function getPedBonePos(e As Entity, boneId As Integer, offset As Vector3) As Vector3
        If isPed(e) Then Return CType(e, Ped).GetBoneCoord(CType(boneId, Bone)) + offset
        Return e.Position + offset
    End Function
    Public Shared Function getPedBoneIndex(p As Ped, boneId As Integer) As Integer
        Return p.GetBoneIndex(CType(boneId, Bone))
    End Function
    ''' <summary>Peds are attached at the bone index, other entities at 0. The flags follow the attach native's order.</summary>
    Public Shared Sub attachEntToEnt(e1 As Entity, e2 As Entity, i As Integer, boneIndex As Integer, off As Vector3, rot As Vector3, b1 As Boolean, b2 As Boolean, b3 As Boolean, b4 As Boolean, b5 As Boolean)
        e1.AttachTo(e2, boneIndex, off, rot)
    End Sub
    ''' <summary>
    ''' The entity of the list best lined up with the ray pos + dir, within the tolerance (in metres
    ''' off the ray per metre along it), else Nothing. Only entities ahead of pos count.
    ''' </summary>
    Public Shared Function getTargetedEntity(l As List(Of Entity), tolerance As Double, b1 As Boolean, b2 As Boolean, b3 As Boolean, x As Object, b4 As Boolean, pos As Vector3, dir As Vector3, b5 As Boolean, Optional b6 As Boolean = False, Optional b7 As Boolean = False) As Entity
        Dim best As Entity = Nothing
        Dim bestOff As Double = Double.MaxValue
        dir = Vector3.Normalize(dir)
        For Each e As Entity In l
            If Not Exists(e) Then Continue For
            Dim d As Vector3 = e.Position - pos
            Dim along As Double = d.X * dir.X + d.Y * dir.Y + d.Z * dir.Z
            If along <= 0 Then Continue For
            Dim off As Double = (pos + dir * CSng(along)).DistanceTo(e.Position) / along
            If off <= tolerance AndAlso off < bestOff Then
                best = e : bestOff = off
            End If
        Next
        Return best
    End Function
    Public Shared Sub orderListByDistance(l As List(Of Entity), pos As Vector3, bAscending As Boolean)
        l.Sort(Function(a, b) a.Position.DistanceTo(pos).CompareTo(b.Position.DistanceTo(pos)) * If(bAscending, 1, -1))
    End Sub
#End Region

#Region "Camera"
    Public Shared camDist As Double = 0
    Public Shared camDistCoef As Double = 0
    Public Shared camRightOff As Double = 0
    Public Shared camZOff As Double = 0
    Public Shared camForcedDir As Vector3 = Vector3.Zero
    Public Shared camInitialDir As Vector3 = Vector3.Zero
    Public Shared camInitialPos As Vector3 = Vector3.Zero
    Private Shared cam As Camera = Nothing

    Public Shared Function getPlayerCamPos() As Vector3
        If cam IsNot Nothing Then Return cam.Position
        Return GameplayCamera.Position
    End Function
    Public Shared Function getPlayerCamDir() As Vector3
        If cam IsNot Nothing Then Return cam.Direction
        Return GameplayCamera.Direction
    End Function
    ''' <summary>
    ''' Creates the scripted camera at camInitialPos the first time, then keeps it behind the
    ''' target: camDist back (times camDistCoef), camRightOff right and camZOff up, looking along
    ''' camForcedDir when it is set, else at the target.
    ''' </summary>
    Public Shared Sub camTick(target As Entity, p As Double)
        If Not Exists(target) Then Return
        If cam Is Nothing Then
            cam = World.CreateCamera(camInitialPos, Vector3.Zero, 50)
            cam.Direction = If(camInitialDir = Vector3.Zero, target.Position - camInitialPos, camInitialDir)
            World.RenderingCamera = cam
        End If
        Dim dir As Vector3 = If(camForcedDir <> Vector3.Zero, camForcedDir, cam.Direction)
        Dim right As Vector3 = Vector3.Normalize(New Vector3(dir.Y, -dir.X, 0))
        cam.Position = target.Position - Vector3.Normalize(dir) * CSng(camDist * System.Math.Max(1, camDistCoef)) + right * CSng(camRightOff) + Vector3.WorldUp * CSng(camZOff)
        If camForcedDir <> Vector3.Zero Then cam.Direction = camForcedDir
    End Sub
    Public Shared Sub deactivateCam()
        If cam Is Nothing Then Return
        World.RenderingCamera = Nothing
        cam.Destroy()
        cam = Nothing
    End Sub
    Public Shared Sub changeTimeCycle(sName As String, strength As Double)
        Native.Function.Call(Hash.SET_TIMECYCLE_MODIFIER, sName)
        Native.Function.Call(Hash.SET_TIMECYCLE_MODIFIER_STRENGTH, strength)
    End Sub
    Public Shared Sub clearTimeCycle()
        Native.Function.Call(Hash.CLEAR_TIMECYCLE_MODIFIER)
    End Sub
#End Region

#Region "Drawing"
    ''' <summary>Text at the point's place on screen, moved by the offset; Nothing colour is white.</summary>
    Public Shared Sub draw3dText(sText As String, pos As Vector3, off As Vector2, col As Color, centered As Boolean, shadow As Boolean, size As Double, font As Integer)
        Dim s As Vector2 = Convert3dTo2d(pos)
        If s.X < 0 OrElse s.X > 1 OrElse s.Y < 0 OrElse s.Y > 1 Then Return
        TMenu.drawText(sText, s.X + off.X, s.Y + off.Y, col, centered, shadow, size, font)
    End Sub
    Public Shared Sub draw3dLine(a As Vector3, b As Vector3, r As Integer, g As Integer, bl As Integer, alpha As Integer)
        Native.Function.Call(Hash.DRAW_LINE, a.X, a.Y, a.Z, b.X, b.Y, b.Z, r, g, bl, alpha)
    End Sub
    ''' <summary>A bundle of n lines from a to b, spread w apart around the straight one.</summary>
    Public Shared Sub drawRays(a As Vector3, b As Vector3, n As Integer, w As Double, bCenter As Boolean, r As Integer, g As Integer, bl As Integer, alpha As Integer, x As Integer)
        If bCenter Then draw3dLine(a, b, r, g, bl, alpha)
        For i As Integer = 1 To n - 1
            Dim ang As Double = i * 2 * System.Math.PI / (n - 1)
            Dim o As New Vector3(CSng(System.Math.Cos(ang) * w), CSng(System.Math.Sin(ang) * w), 0)
            draw3dLine(a + o, b + o, r, g, bl, alpha)
        Next
    End Sub
    Public Shared Sub drawTargetIndicator(e As Entity, bShow As Boolean, col As Color, col2 As Object, size As Double)
        If bShow AndAlso Exists(e) Then World.DrawMarker(MarkerType.UpsideDownCone, e.Position + Vector3.WorldUp * 1.5F, Vector3.Zero, Vector3.Zero, New Vector3(1, 1, 1) * CSng(size * 0.5), col)
    End Sub
    Public Shared Sub drawTargetIndicatorV2(e As Entity, size As Double, t As MarkerType, r As Integer, g As Integer, b As Integer, alpha As Integer)
        If Exists(e) Then World.DrawMarker(t, e.Position + Vector3.WorldUp * 2.0F, Vector3.Zero, Vector3.Zero, New Vector3(1, 1, 1) * CSng(size), Color.FromArgb(alpha, r, g, b))
    End Sub
    Public Shared Sub drawTextWithRect(sText As String, x As Double, y As Double, sizeCoef As Double, font As Integer)
        TMenu.drawRect(x + 0.05, y + 0.012, 0.1 * sizeCoef, 0.03 * sizeCoef, Color.FromArgb(150, 0, 0, 0))
        TMenu.drawText(sText, x, y, Color.White, False, True, 0.3 * sizeCoef, font)
    End Sub
    ''' <summary>An image file at a screen place and size given as fractions; id tells draws of the same file apart.</summary>
    Public Shared Sub drawTextureAux(sFile As String, pos As Vector2, size As Vector2, rot As Double, col As Color, level As Integer, id As Integer, p8 As Integer, p9 As Integer, center As Vector2)
        UI.DrawTexture(sFile, id, level, 100, New Point(CInt(pos.X * 1280), CInt(pos.Y * 720)), New Size(CInt(size.X * 1280), CInt(size.Y * 720)), CSng(rot / 360), col)
    End Sub
    Public Shared Sub drawTextureAuxSpin(sFile As String, pos As Vector2, size As Vector2, rot As Double, col As Color, level As Integer, id As Integer, p8 As Integer, p9 As Integer, center As Vector2)
        drawTextureAux(sFile, pos, size, rot, col, level, id, p8, p9, center)
    End Sub
#End Region

#Region "Messages, logs and names"
    ''' <summary>
    ''' A modal message box drawn in the game; the script waits until it is answered. Accept
    ''' returns True; Cancel returns False (with one button, Cancel closes it too). A "|" or a line
    ''' break starts a new line. The last argument is True at every caller and is read as "block
    ''' the game's controls while the box is open".
    ''' </summary>
    Public Shared Function showMessage(sText As String, sTitle As String, bTwoButtons As Boolean, sOkCaption As String, bBlockControls As Boolean) As Boolean
        Dim lines As New List(Of String)(sText.Replace(vbCrLf, "|").Split("|"c))
        lines.Add("")
        lines.Add(If(bTwoButtons, "Enter: " & sOkCaption & "    Backspace: Cancel", "Enter: " & sOkCaption))
        While True
            Script.Wait(0)
            If isDisabledButtonJustPressed(controls.INPUT_FRONTEND_ACCEPT, False) Then Return True
            If isDisabledButtonJustPressed(controls.INPUT_FRONTEND_CANCEL, False) Then Return False
            If bBlockControls Then
                toggleControl(controls.INPUT_FRONTEND_ACCEPT, False)
                toggleControl(controls.INPUT_FRONTEND_CANCEL, False)
            End If
            Dim y As Double = 0.3
            TMenu.drawRect(0.5, 0.45, 0.45, 0.05 + lines.Count * 0.03, Color.FromArgb(220, 0, 0, 0))
            TMenu.drawText(sTitle, 0.3, y, Color.FromArgb(255, 154, 232, 255), False, True, 0.45)
            For Each l As String In lines
                y += 0.03
                TMenu.drawText(l, 0.3, y, Color.White, False, True, 0.35)
            Next
        End While
        Return False
    End Function
    ''' <summary>
    ''' Appends the text to .\scripts\ plus the file name ("" is the calling script's own log). The
    ''' second argument is True at every caller and is read as "append"; bTimeStamp puts the date and
    ''' time before the text; bShow also shows it on screen. The last number is 0 at every caller
    ''' and is not used.
    ''' </summary>
    <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)>
    Public Shared Sub logMsg(sText As String, bAppend As Boolean, bTimeStamp As Boolean, bShow As Boolean, sFile As String, iUnused As Integer)
        If sFile = "" Then sFile = Reflection.Assembly.GetCallingAssembly().GetName().Name & ".log"
        Try
            Using w As New StreamWriter(".\scripts\" & sFile, bAppend)
                w.WriteLine(If(bTimeStamp, Now.ToString("yyyy-MM-dd HH:mm:ss") & " ", "") & sText)
            End Using
            If bShow Then UI.Notify(sText)
        Catch
        End Try
    End Sub
    ''' <summary>The calling script's name: its assembly's name, as its .qualanix file is named.</summary>
    <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)>
    Public Shared Function getScriptname() As String
        Return Reflection.Assembly.GetCallingAssembly().GetName().Name
    End Function
    Private Shared ReadOnly drawableNames() As String = {"Head", "Beard/Mask", "Hair", "Torso", "Legs", "Hands/Bags", "Feet", "Teeth/Accessories", "Undershirt", "Body armor", "Decals", "Jacket/Tops", "Emblem"}
    Public Shared Function getDrawableName(i As Integer) As String
        If i >= 0 AndAlso i < drawableNames.Length Then Return drawableNames(i)
        Return CStr(i)
    End Function
    Public Shared Function getBoneName(id As Integer) As String
        If [Enum].IsDefined(GetType(bones), id) Then Return CType(id, bones).ToString()
        Return "bone " & id
    End Function
    ''' <summary>Shows the model hash of the entity in front of the camera.</summary>
    Public Shared Sub getHashFromTarget(bShow As Boolean)
        Dim r As RaycastResult = World.Raycast(getPlayerCamPos(), getPlayerCamPos() + getPlayerCamDir() * 100, IntersectOptions.Everything, Game.Player.Character)
        If bShow AndAlso Exists(r.HitEntity) Then
            draw3dText("Model hash: " & r.HitEntity.Model.Hash, r.HitEntity.Position, New Vector2(0, 0), Color.White, True, True, 0.3, 0)
        End If
    End Sub
    Private Shared timeOutStart As Date = Now
    Public Shared Sub resetTimeOut()
        timeOutStart = Now
    End Sub
    Public Shared Function timedOut(ms As Integer) As Boolean
        Return Now.Subtract(timeOutStart).TotalMilliseconds >= ms
    End Function
#End Region

#Region "Clothes and weapons"
    Private Shared savedClothes As New Dictionary(Of Integer, List(Of Integer()))
    Private Shared savedWeapons As New Dictionary(Of Integer, WeaponHash)
    ''' <summary>Keeps the ped's components (0..11) and props (0..7) under the model hash.</summary>
    Public Shared Sub saveUserClothes(p As Ped, modelHash As Integer)
        Dim l As New List(Of Integer())
        For slot As Integer = 0 To 11
            l.Add({0, slot, Native.Function.Call(Of Integer)(Hash.GET_PED_DRAWABLE_VARIATION, p, slot), Native.Function.Call(Of Integer)(Hash.GET_PED_TEXTURE_VARIATION, p, slot)})
        Next
        For slot As Integer = 0 To 7
            l.Add({1, slot, Native.Function.Call(Of Integer)(Hash.GET_PED_PROP_INDEX, p, slot), Native.Function.Call(Of Integer)(Hash.GET_PED_PROP_TEXTURE_INDEX, p, slot)})
        Next
        savedClothes(modelHash) = l
    End Sub
    Public Shared Sub restoreUserClothes(p As Ped, modelHash As Integer)
        If Not savedClothes.ContainsKey(modelHash) Then Return
        For Each c As Integer() In savedClothes(modelHash)
            If c(0) = 0 Then
                Native.Function.Call(Hash.SET_PED_COMPONENT_VARIATION, p, c(1), c(2), c(3), 2)
            ElseIf c(2) = -1 Then
                Native.Function.Call(Hash.CLEAR_PED_PROP, p, c(1))
            Else
                Native.Function.Call(Hash.SET_PED_PROP_INDEX, p, c(1), c(2), c(3), True)
            End If
        Next
    End Sub
    Public Shared Sub saveUserWeapons(p As Ped, modelHash As Integer)
        savedWeapons(modelHash) = p.Weapons.Current.Hash
    End Sub
    Public Shared Sub restorePedWeapons(p As Ped, modelHash As Integer)
        If savedWeapons.ContainsKey(modelHash) Then Native.Function.Call(Hash.GIVE_WEAPON_TO_PED, p, BitConverter.ToInt32(BitConverter.GetBytes(CUInt(savedWeapons(modelHash))), 0), 9999, False, True)
    End Sub
#End Region

#Region "Particles, decals, sounds and combat"
    Public Shared Sub ptfx_requestAsset(sAsset As String)
        Native.Function.Call(Hash.REQUEST_NAMED_PTFX_ASSET, sAsset)
    End Sub
    ''' <summary>Starts a looped effect on the entity and returns its handle. The last number is the effect's bone.</summary>
    Public Shared Function ptfx_startOnEntity(e As Entity, sFx As String, sAsset As String, off As Vector3, rot As Vector3, scale As Double, iBone As Integer) As Integer
        Native.Function.Call(Hash._SET_PTFX_ASSET_NEXT_CALL, sAsset)
        Return Native.Function.Call(Of Integer)(Hash.START_PARTICLE_FX_LOOPED_ON_ENTITY, sFx, e, off.X, off.Y, off.Z, rot.X, rot.Y, rot.Z, scale, False, False, False)
    End Function
    Public Shared Sub ptfx_triggerOnEntity(e As Entity, sFx As String, sAsset As String, off As Vector3, rot As Vector3, scale As Double, iBone As Integer)
        Native.Function.Call(Hash._SET_PTFX_ASSET_NEXT_CALL, sAsset)
        Native.Function.Call(Hash.START_PARTICLE_FX_NON_LOOPED_ON_ENTITY, sFx, e, off.X, off.Y, off.Z, rot.X, rot.Y, rot.Z, scale, False, False, False)
    End Sub
    Public Shared Sub ptfx_stop(handle As Integer)
        Native.Function.Call(Hash.STOP_PARTICLE_FX_LOOPED, handle, False)
    End Sub
    ''' <summary>A handle of -1 sets the alpha of the next non-looped effects.</summary>
    Public Shared Sub ptfx_setAlpha(handle As Integer, alpha As Double)
        If handle = -1 Then
            Native.Function.Call(Hash.SET_PARTICLE_FX_NON_LOOPED_ALPHA, alpha)
        Else
            Native.Function.Call(Hash.SET_PARTICLE_FX_LOOPED_ALPHA, handle, alpha)
        End If
    End Sub
    Public Shared Sub ptfx_setColor(handle As Integer, r As Double, g As Double, b As Double)
        Native.Function.Call(Hash.SET_PARTICLE_FX_LOOPED_COLOUR, handle, r / 255, g / 255, b / 255, False)
    End Sub
    Public Shared Sub ptfx_setOffset(handle As Integer, off As Vector3, rot As Vector3)
        Native.Function.Call(Hash.SET_PARTICLE_FX_LOOPED_OFFSETS, handle, off.X, off.Y, off.Z, rot.X, rot.Y, rot.Z)
    End Sub
    Public Shared Sub addDecal(pos As Vector3, t As TDecalTypes, w As Double, h As Double, timeout As Double, alpha As Double, r As Double, g As Double, b As Double)
        Native.Function.Call(Hash.ADD_DECAL, CInt(t), pos.X, pos.Y, pos.Z, 0.0, 0.0, -1.0, 0.0, 1.0, 0.0, w, h, r, g, b, alpha, timeout, False, False, False)
    End Sub
    ''' <summary>A weapon hash of -1 fires the default bullet (the pistol's).</summary>
    Public Shared Sub fireSingleBullet(from As Vector3, target As Vector3, owner As Ped, dmg As Integer, speed As Integer, weaponHash As Integer, b1 As Boolean, b2 As Boolean, b3 As Boolean, b4 As Boolean)
        If weaponHash = -1 Then weaponHash = getHashKey("WEAPON_PISTOL")
        Native.Function.Call(Hash.SHOOT_SINGLE_BULLET_BETWEEN_COORDS, from.X, from.Y, from.Z, target.X, target.Y, target.Z, dmg, b1, weaponHash, owner, b2, b3, speed)
    End Sub
    Public Shared Sub getSoundID(ByRef id As Integer)
        id = Native.Function.Call(Of Integer)(Hash.GET_SOUND_ID)
    End Sub
    Public Shared Sub playSoundFromEntity(id As Integer, sName As String, e As Entity, sSet As String)
        Native.Function.Call(Hash.PLAY_SOUND_FROM_ENTITY, id, sName, e, sSet, False, 0)
    End Sub
    ''' <summary>Stops the sound; the id is given back to the game only with bRelease.</summary>
    Public Shared Sub releaseSoundID(id As Integer, bStop As Boolean, bRelease As Boolean)
        If bStop Then Native.Function.Call(Hash.STOP_SOUND, id)
        If bRelease Then Native.Function.Call(Hash.RELEASE_SOUND_ID, id)
    End Sub
    Public Shared Sub playPainSound(p As Ped, t As TPainType)
        Native.Function.Call(Hash.PLAY_PAIN, p, CInt(t), 0, 0)
    End Sub
#End Region

#Region "3D sounds"
    Private Shared sounds As New List(Of T3DSoundPlayer)
    ''' <summary>A sound file played from an entity, louder as the camera nears it.</summary>
    Public Class T3DSoundPlayer
        Public player As New TMp3Player
        Public entity As Entity
        Public bLoop As Boolean
        Public volume As Double
        Public maxDistance As Double

        Public Sub stopPlay()
            player.stopMedia()
            player.CloseClip()
            sounds.Remove(Me)
        End Sub
        ''' <summary>
        ''' Volume falls off linearly with the distance from the camera and is silent past
        ''' maxDistance; balance follows the side of the camera the entity is on. A looped sound is
        ''' restarted when it ends; an ended sound, or one whose entity is gone, is released.
        ''' </summary>
        Friend Sub update()
            If Not Exists(entity) OrElse (player.hasEnded() AndAlso Not bLoop) Then
                stopPlay()
                Return
            End If
            If player.hasEnded() Then player.playMedia(True)
            Dim toSource As Vector3 = entity.Position - getPlayerCamPos()
            Dim dist As Double = toSource.Length()
            If dist > maxDistance Then
                player.basicAudio.put_Volume(-10000)
            Else
                player.setVolume(volume * (1 - dist / maxDistance))
            End If
            Dim camDir As Vector3 = getPlayerCamDir()
            Dim right As Vector3 = Vector3.Normalize(New Vector3(camDir.Y, -camDir.X, 0))
            If dist > 0 Then player.setBalance((toSource.X * right.X + toSource.Y * right.Y) / dist)
        End Sub
    End Class
    ''' <summary>Starts a sound file at the entity. The last flag is False at every caller and is not used.</summary>
    Public Shared Function play3DSound(sFile As String, e As Entity, bLoop As Boolean, volume As Double, maxDistance As Double, bUnused As Boolean) As T3DSoundPlayer
        Dim s As New T3DSoundPlayer With {.entity = e, .bLoop = bLoop, .volume = volume, .maxDistance = maxDistance}
        s.player.openMedia(sFile)
        s.player.playMedia(True)
        sounds.Add(s)
        s.update()
        Return s
    End Function
    Public Shared Sub update3DSoundPos()
        For Each s As T3DSoundPlayer In sounds.ToArray()
            s.update()
        Next
    End Sub
    Public Shared Sub clear3dSounds()
        For Each s As T3DSoundPlayer In sounds.ToArray()
            s.stopPlay()
        Next
    End Sub
#End Region

#Region "Activation"
    ''' <summary>
    ''' The activation client: asks the mod author's activation service about this machine's code
    ''' and opens its login, free day and survey pages in the browser. The service's address is
    ''' activation_service_url in [general] of .\Scripts\NIB_Patreon.ini.
    ''' </summary>
    Public Class TAnimsTry
        Public animDisplayName As String = ""
        Public animID As String = ""
        Public menus As New List(Of TMenu)
        ''' <summary>While True (a game load in progress) the start-up message is held back.</summary>
        Public koWorking As Boolean = False
        Public bfreeday As Boolean = False
        Public nextFreeDay As String = ""
        Private result As String = ""
        Private bAnswered As Boolean = False

        Private Function serviceUrl() As String
            Dim ini As New CustomIniFile(".\Scripts\NIB_Patreon.ini")
            Return ini.settingsGetString("activation_service_url", "general", "http://mods-author.example/activation/", True)
        End Function
        Private Function machineCode() As String
            Return CUInt((Environment.MachineName & Environment.UserName).GetHashCode() And &H7FFFFFFF).ToString("X8")
        End Function
        Private Function pageUrl(sPage As String) As String
            Return serviceUrl() & sPage & "?id=" & Uri.EscapeDataString(animID) & "&code=" & machineCode()
        End Function
        ''' <summary>Asks the service and waits up to 5 s for the answer; "timeout" when none came.</summary>
        Private Function query(sPage As String) As String
            result = "timeout"
            bAnswered = False
            Try
                Dim wc As New Net.WebClient()
                AddHandler wc.DownloadStringCompleted, Sub(sender As Object, e As Net.DownloadStringCompletedEventArgs)
                                                           If Not (e.Cancelled OrElse e.Error IsNot Nothing) Then result = e.Result.Trim()
                                                           bAnswered = True
                                                       End Sub
                wc.DownloadStringAsync(New Uri(pageUrl(sPage)))
            Catch
                Return result
            End Try
            Dim StartDate As Date = Now
            While Not bAnswered AndAlso Now.Subtract(StartDate).TotalMilliseconds < 5000
                Script.Wait(5)
            End While
            Return result
        End Function
        Private Function message(sText As String, bTwoButtons As Boolean) As Boolean
            Dim res As Boolean = showMessage(sText, animDisplayName, bTwoButtons, "Ok", True)
            For Each m As TMenu In menus
                m.timerIgnoreNextKey = Now
            Next
            Return res
        End Function

        ''' <summary>Tells the player once the script loads that this machine is activated.</summary>
        Public Sub showLgOkMsg()
            If Not koWorking AndAlso query("check") = "1" Then UI.Notify(animDisplayName & ": activated, thank you!")
        End Sub
        ''' <summary>Asks the service whether this machine is activated; with bShow, shows the code and the answer.</summary>
        Public Function check(bShow As Boolean) As Boolean
            Dim res As String = query("check")
            If bShow Then
                message("Your code: " & machineCode() & "||" & If(res = "1", "Activated.", If(res = "0", "Not activated.", "Can't reach the activation service.")), False)
            End If
            Return res = "1"
        End Function
        Public Function checkConn() As Boolean
            Dim res As String = query("conn")
            UI.ShowSubtitle("")
            If res <> "ok" Then
                message("Can't reach the activation service, check your connection.", False)
                Return False
            End If
            Return True
        End Function
        Public Function startAuxProcess() As Boolean
            Return startProcess(pageUrl("login"))
        End Function
        Public Function startFreeDay() As Boolean
            Return startProcess(pageUrl("freeday"))
        End Function
        Public Function startSur() As Boolean
            Return startProcess(pageUrl("survey"))
        End Function
        Public Function startProcess(sUrl As String) As Boolean
            Return New TEvsaLin().startProcess(sUrl)
        End Function
        ''' <summary>The service answers "1;text" when a free day is offered now, else "0;text" with the next date.</summary>
        Public Sub getNextFreeDay()
            Dim res() As String = query("nextfreeday").Split(New Char() {";"c}, 2)
            bfreeday = res(0) = "1"
            nextFreeDay = If(res.Length = 2, res(1), "Can't reach the activation service, check your connection.")
        End Sub
    End Class
#End Region

End Class
