' Developer in-game helpers. Each routine does its work only while its own boolean flag is set,
' and all of them are evaluated again on every call. DrawScreenPointer and UpdateEntityDeletion
' both cast a 100-unit ray along the gameplay camera. The pointer labels what the ray hits and
' draws a wireframe box around it. Deletion mode removes the aimed entity when Delete is pressed.
' Backspace switches off the hash-lookup and deletion modes. ApplyVehicleMultipliers writes engine
' and axle settings to every vehicle, but only on calls where mRefCounter is a multiple of 1000.
Imports System.Media
Imports System.Drawing
Imports System.Windows.Forms
Imports GTA
Imports GTA.Math
Imports GTA.Native

Partial Public Class CacheScript
    Inherits Script

    ''' <summary>
    ''' While True, UpdateEntityDeletion shows its hint and acts on the aimed entity on every call;
    ''' pressing Backspace there sets it back to False.
    ''' </summary>
    Private _delEntity As Boolean

    Private Sub HandleKey(sender As Object, e As KeyEventArgs)
    End Sub

    ''' <summary>
    ''' While bHandleGetEntityPos is on, THelper.getHashFromTarget(True) runs before the Backspace
    ''' check, so the call that turns the mode off still performs one lookup.
    ''' </summary>
    Private Sub UpdateHashTarget()
        If bHandleGetEntityPos Then
            THelper.getHashFromTarget(True)
            If THelper._iskeyPressed(Keys.Back) = True Then
                bHandleGetEntityPos = False
            End If
        End If
    End Sub

    Private Sub DrawScreenPointer()
        If bShowTargetInfo Then
            ' No entity is excluded here, unlike the deletion ray, so the player character can be
            ' the hit.
            Dim hit As RaycastResult = World.Raycast(GameplayCamera.Position, GameplayCamera.Position + GameplayCamera.Direction * 100.0F, IntersectOptions.Everything)

            If hit.DitHitAnything Then
                ' Shifts the hit-point lines down by 0.1 when the entity block is drawn, so the
                ' two blocks don't overlap. For example, the hit-position line moves from 0.04 to
                ' 0.14.
                Dim yPlus As Double = 0
                ' A hit entity that fails THelper.Exists falls to the Else branch and is labelled
                ' as terrain.
                If hit.DitHitEntity AndAlso THelper.Exists(hit.HitEntity) Then
                    THelper.draw3dText("X", hit.HitEntity.Position + Vector3.WorldUp, Nothing, Color.Red, True, True, 0.3, 0)
                    ' Halves the box for peds and vehicles; every other entity keeps the full
                    ' multiplier.
                    Dim sizeMult As Double = 1.0

                    If THelper.isPed(hit.HitEntity) Then
                        THelper.draw3dText("Ped", hit.HitCoords, New Vector2(0, 0.02), Nothing, True, True, 0.3, 0)
                        sizeMult = 0.5
                    ElseIf THelper.isVehicle(hit.HitEntity) Then
                        THelper.draw3dText(Texts.VehicleLabel, hit.HitCoords, New Vector2(0, 0.02), Nothing, True, True, 0.3, 0)

                        sizeMult = 0.5
                    Else
                        THelper.draw3dText(Texts.UnknownLabel, hit.HitCoords, New Vector2(0, 0.02), Nothing, True, True, 0.3, 0)
                    End If

                    THelper.draw3dText(Texts.ModelLabel & hit.HitEntity.Model.Hash, hit.HitCoords, New Vector2(0, 0.04), Nothing, True, True, 0.3, 0)


                    THelper.draw3dText(Texts.EntityPositionLabel & hit.HitEntity.Position.ToString(), hit.HitCoords, New Vector2(0, 0.06), Nothing, True, True, 0.3, 0)

                    THelper.draw3dText(Texts.EntityDistance3DLabel & hit.HitEntity.Position.DistanceTo(Game.Player.Character.Position), hit.HitCoords, New Vector2(0, 0.08), Nothing, True, True, 0.3, 0)

                    THelper.draw3dText(Texts.EntityDistance2DLabel & THelper.getDistance2D(hit.HitEntity.Position, Game.Player.Character.Position), hit.HitCoords, New Vector2(0, 0.1), Nothing, True, True, 0.3, 0)

                    yPlus = 0.1

                    ' Normalising and then scaling by the vector's own length gives back the model
                    ' dimensions times sizeMult. Dimensions (2, 4, 1.5) on a vehicle become
                    ' half-extents (1, 2, 0.75), so the box matches the model. A non-ped,
                    ' non-vehicle model gets half-extents equal to its full dimensions.
                    Dim Dim_ As Vector3 = Vector3.Normalize(hit.HitEntity.Model.GetDimensions()) * CSng(hit.HitEntity.Model.GetDimensions().Length() * sizeMult)

                    ' Each relative axis vector is scaled by one half-extent. Sums such as topR +
                    ' leftR + frontR then name the eight corners in entity-local space.
                    Dim topR As Vector3 = Vector3.RelativeTop * Dim_.Z
                    Dim bottomR As Vector3 = Vector3.RelativeBottom * Dim_.Z
                    Dim leftR As Vector3 = Vector3.RelativeLeft * Dim_.X
                    Dim rightR As Vector3 = Vector3.RelativeRight * Dim_.X
                    Dim frontR As Vector3 = Vector3.RelativeFront * Dim_.Y
                    Dim backR As Vector3 = Vector3.RelativeBack * Dim_.Y

                    ' Four edges of the front face, with each corner converted to world space
                    ' through the entity's current position and rotation.
                    THelper.draw3dLine(hit.HitEntity.GetOffsetInWorldCoords(topR + leftR + frontR), hit.HitEntity.GetOffsetInWorldCoords(topR + rightR + frontR), 255, 255, 255, 255)
                    THelper.draw3dLine(hit.HitEntity.GetOffsetInWorldCoords(topR + rightR + frontR), hit.HitEntity.GetOffsetInWorldCoords(bottomR + rightR + frontR), 255, 255, 255, 255)
                    THelper.draw3dLine(hit.HitEntity.GetOffsetInWorldCoords(bottomR + rightR + frontR), hit.HitEntity.GetOffsetInWorldCoords(bottomR + leftR + frontR), 255, 255, 255, 255)
                    THelper.draw3dLine(hit.HitEntity.GetOffsetInWorldCoords(bottomR + leftR + frontR), hit.HitEntity.GetOffsetInWorldCoords(topR + leftR + frontR), 255, 255, 255, 255)

                    ' The same four edges for the back face.
                    THelper.draw3dLine(hit.HitEntity.GetOffsetInWorldCoords(topR + leftR + backR), hit.HitEntity.GetOffsetInWorldCoords(topR + rightR + backR), 255, 255, 255, 255)
                    THelper.draw3dLine(hit.HitEntity.GetOffsetInWorldCoords(topR + rightR + backR), hit.HitEntity.GetOffsetInWorldCoords(bottomR + rightR + backR), 255, 255, 255, 255)
                    THelper.draw3dLine(hit.HitEntity.GetOffsetInWorldCoords(bottomR + rightR + backR), hit.HitEntity.GetOffsetInWorldCoords(bottomR + leftR + backR), 255, 255, 255, 255)
                    THelper.draw3dLine(hit.HitEntity.GetOffsetInWorldCoords(bottomR + leftR + backR), hit.HitEntity.GetOffsetInWorldCoords(topR + leftR + backR), 255, 255, 255, 255)

                    ' Four edges joining matching front and back corners, which completes the
                    ' twelve-edge box.
                    THelper.draw3dLine(hit.HitEntity.GetOffsetInWorldCoords(topR + leftR + frontR), hit.HitEntity.GetOffsetInWorldCoords(topR + leftR + backR), 255, 255, 255, 255)
                    THelper.draw3dLine(hit.HitEntity.GetOffsetInWorldCoords(topR + rightR + frontR), hit.HitEntity.GetOffsetInWorldCoords(topR + rightR + backR), 255, 255, 255, 255)
                    THelper.draw3dLine(hit.HitEntity.GetOffsetInWorldCoords(bottomR + leftR + frontR), hit.HitEntity.GetOffsetInWorldCoords(bottomR + leftR + backR), 255, 255, 255, 255)
                    THelper.draw3dLine(hit.HitEntity.GetOffsetInWorldCoords(bottomR + rightR + frontR), hit.HitEntity.GetOffsetInWorldCoords(bottomR + rightR + backR), 255, 255, 255, 255)

                    ' Lines from the entity origin to all eight corners.
                    THelper.draw3dLine(hit.HitEntity.Position, hit.HitEntity.GetOffsetInWorldCoords(topR + rightR + frontR), 255, 255, 255, 255)
                    THelper.draw3dLine(hit.HitEntity.Position, hit.HitEntity.GetOffsetInWorldCoords(topR + leftR + frontR), 255, 255, 255, 255)
                    THelper.draw3dLine(hit.HitEntity.Position, hit.HitEntity.GetOffsetInWorldCoords(topR + rightR + backR), 255, 255, 255, 255)
                    THelper.draw3dLine(hit.HitEntity.Position, hit.HitEntity.GetOffsetInWorldCoords(topR + leftR + backR), 255, 255, 255, 255)
                    THelper.draw3dLine(hit.HitEntity.Position, hit.HitEntity.GetOffsetInWorldCoords(bottomR + rightR + frontR), 255, 255, 255, 255)
                    THelper.draw3dLine(hit.HitEntity.Position, hit.HitEntity.GetOffsetInWorldCoords(bottomR + leftR + frontR), 255, 255, 255, 255)
                    THelper.draw3dLine(hit.HitEntity.Position, hit.HitEntity.GetOffsetInWorldCoords(bottomR + rightR + backR), 255, 255, 255, 255)
                    THelper.draw3dLine(hit.HitEntity.Position, hit.HitEntity.GetOffsetInWorldCoords(bottomR + leftR + backR), 255, 255, 255, 255)

                Else
                    THelper.draw3dText(Texts.TerrainLabel, hit.HitCoords, New Vector2(0, 0.02), Nothing, True, True, 0.3, 0)
                End If


                ' These hit-point lines are drawn for any hit, whether an entity or terrain.
                THelper.draw3dText(Texts.HitPositionLabel & hit.HitCoords.ToString(), hit.HitCoords, New Vector2(0, 0.04 + yPlus), Nothing, True, True, 0.3, 0)

                THelper.draw3dText(Texts.HitDistance3DLabel & hit.HitCoords.DistanceTo(Game.Player.Character.Position), hit.HitCoords, New Vector2(0, 0.06 + yPlus), Nothing, True, True, 0.3, 0)

                THelper.draw3dText(Texts.HitDistance2DLabel & THelper.getDistance2D(hit.HitCoords, Game.Player.Character.Position), hit.HitCoords, New Vector2(0, 0.08 + yPlus), Nothing, True, True, 0.3, 0)

                ' Checked again because the entity block above may have been skipped, while handle
                ' and offset still need a live entity.
                If THelper.Exists(hit.HitEntity) Then
                    THelper.draw3dText(Texts.EntityHandleLabel & hit.HitEntity.Handle, hit.HitCoords, New Vector2(0, 0.1 + yPlus), Nothing, True, True, 0.3, 0)

                    ' Converts the hit point into the entity's local frame. Each axis is then
                    ' rounded to two decimals, for example 0.4567 becomes 0.46.
                    Dim coords As Vector3 = hit.HitEntity.GetOffsetFromWorldCoords(hit.HitCoords)
                    coords.X = CSng(System.Math.Round(coords.X, 2))
                    coords.Y = CSng(System.Math.Round(coords.Y, 2))
                    coords.Z = CSng(System.Math.Round(coords.Z, 2))

                    THelper.draw3dText(Texts.OffsetLabel & coords.ToString(), hit.HitCoords, New Vector2(0, 0.12 + yPlus), Nothing, True, True, 0.3, 0)
                End If

            End If

            ' Crosshair one unit in front of the camera, drawn even when the ray hits nothing.
            THelper.draw3dText("X", GameplayCamera.Position + GameplayCamera.Direction, Nothing, Nothing, True, True, 0.3, 0)

        End If
    End Sub

    Private Sub UpdateEntityDeletion()
        If _delEntity Then

            ' The 100 ms subtitle is shown again on every call, so it stays on screen while the
            ' mode is active.
            UI.ShowSubtitle(Texts.DeleteModeHint, 100)

            ' The player character is excluded so that aiming never selects the player.
            Dim hit As RaycastResult = World.Raycast(GameplayCamera.Position, GameplayCamera.Position + GameplayCamera.Direction * 100.0F, IntersectOptions.Everything, Game.Player.Character)

            If hit.DitHitEntity Then
                Dim ent As Entity = hit.HitEntity

                ' Marker text 1.5 units above the entity, with a vertical line from 0.1 to 1.4
                ' units beneath it.
                THelper.draw3dText(Texts.EntityLabel, ent.Position + Vector3.WorldUp * 1.5F, Nothing, Nothing, True, True, 0.3, 0)

                THelper.draw3dLine(ent.Position + Vector3.WorldUp * 0.1F, ent.Position + Vector3.WorldUp * 1.4F, 255, 255, 255, 255)

                ' Script.Wait pauses this script, so a confirmed deletion keeps it busy for at
                ' least 300 ms before this call returns.
                If THelper._iskeyPressed(Keys.Delete) Then
                    UI.ShowSubtitle(Texts.DeletingObject, 1000)
                    Script.Wait(100)
                    ent.Delete()
                    Script.Wait(200)
                End If

            End If

            ' Checked whether or not anything was hit, so the mode can always be left.
            If THelper._iskeyPressed(Keys.Back) Then
                _delEntity = False
            End If

        End If
    End Sub

    Private Sub ApplyVehicleMultipliers()
        ' Runs only on frames where mRefCounter is a multiple of 1000 (0, 1000, 2000 and so on),
        ' so the loop over all vehicles stays rare.
        If mRefCounter Mod 1000 <> 0 Then Return
        ' Skipped whenever the player cannot control the character.
        If Not Game.Player.CanControlCharacter Then Return


        ' The vehicle enumeration runs only if at least one of the three options is enabled.
        If bSetAllVehEnginePowerMulti OrElse bSetAllVehEngineTorqueMulti OrElse bSetAllVehStrongAxles Then
            For Each vehi As Vehicle In World.GetAllVehicles()
                ' An exception on one vehicle is swallowed, and the loop goes on to the next
                ' vehicle.
                Try
                    If THelper.Exists(vehi) Then
                        If bSetAllVehEnginePowerMulti Then
                            ' CSng converts the stored value to Single, as the multiplier property
                            ' requires.
                            vehi.EnginePowerMultiplier = CSng(allVehEnginePower)
                        End If
                        If bSetAllVehEngineTorqueMulti Then
                            vehi.EngineTorqueMultiplier = CSng(allVehEngineTorque)
                        End If

                        If bSetAllVehStrongAxles Then
                            ' Calls the native with this vehicle and the bSetAllVehHasStrAxles flag.
                            Native.Function.Call(Hash.SET_VEHICLE_HAS_STRONG_AXLES, vehi, bSetAllVehHasStrAxles)
                        End If
                    End If
                Catch
                End Try
            Next
        End If


    End Sub

End Class
