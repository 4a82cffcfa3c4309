Imports System.Runtime.InteropServices
Imports System.Drawing
Imports GTA
Imports GTA.Math
Imports GTA.Native
Imports Microsoft.VisualBasic.DateAndTime
Imports GTA.Player

Partial Class PortalScript
    Inherits Script


#Region "Methods"

#Region "Powers"

    ''' <summary> Draws the reticle and picks the entity the player is aiming at as the current target. The target is picked only every 100 ms. </summary>
    Private Sub AcquireTarget()

        DrawWaypointReticle()

        ' DrawWaypointReticle runs on every call, before the throttle, so the reticle keeps spinning
        ' smoothly while target picking runs only when more than 100 ms have passed.
        If Now.Subtract(_lastTargetPickTime).TotalMilliseconds <= 100 Then
            Exit Sub
        Else
            _lastTargetPickTime = Now
        End If

        ' The current target is kept during an attack, except while the glove or stone shot is in
        ' progress, so those two can still retarget.
        If _playerEffects.attackInProgress() AndAlso Not _playerEffects.gloveShoot_inProgress() AndAlso Not _playerEffects.turnIntoStoneShoot_inProgress() Then Exit Sub
        If _playerEffects.bChargingSpecialAttack AndAlso _playerEffects.grabEntWithMind_step > 0 Then Exit Sub
        ' The teleport car crash keeps its locked target while charging.
        If _playerEffects.bChargingSpecialAttack AndAlso THelper.Exists(_playerEffects.currentTarget) AndAlso _playerEffects.specialAttack = SpecialAttackType.teleport_car_crash Then Exit Sub

        Dim camPos As Vector3 = THelper.getPlayerCamPos()
        Dim direction As Vector3 = Vector3.Normalize(TargetPosition - camPos)

        ' The search radius is 75, doubled to 150 while falling or jumping.
        Dim radius As Byte = 75

        If _playerEffects.falling() OrElse _playerEffects.bJumping Then
            radius = 150
        End If

        THelper.reloadEntitiesAround(Game.Player.Character, radius, True, False, 100)

        '-------------------------------------------Get potential targets in camera direction

        Dim potentialTargets As New List(Of Integer)

        ' The thrown entity, and any passengers if it is a vehicle, are passed to the
        ' targeted-entity search as extra candidates.
        If THelper.Exists(_playerEffects.liftThrown.thrownEntity) Then

            potentialTargets.Add(_playerEffects.liftThrown.thrownEntity.Handle)

            'Thrown vehicle passengers are also potential targets

            If THelper.isVehicle(_playerEffects.liftThrown.thrownEntity) Then

                For Each p As Ped In THelper.getVehPassengers(_playerEffects.liftThrown.thrownEntity)
                    Try
                        If THelper.Exists(p) Then potentialTargets.Add(p.Handle)
                    Catch
                    End Try
                Next

            End If

        End If

        '-------------------------------------------Get current target

        _playerEffects.currentTarget = GetLampPole()

        ' A usable lamp pole aimed at directly takes priority over the general entity search.
        If Not THelper.Exists(_playerEffects.currentTarget) Then
            _playerEffects.currentTarget = THelper.getTargetedEntity(Nothing, 2, True, True, True, potentialTargets, True, camPos, direction, True, True, False)
        End If

        If THelper.Exists(_playerEffects.currentTarget) Then

            Dim ray As RaycastResult = World.Raycast(GameplayCamera.Position, _playerEffects.currentTarget.Position, IntersectOptions.Everything, Game.Player.Character)

            ' The target is dropped when another entity blocks the line from the gameplay camera.
            ' A ray that hits no entity keeps the target.
            If ray.DitHitEntity AndAlso Not THelper.entityIs(ray.HitEntity, _playerEffects.currentTarget) Then _playerEffects.currentTarget = Nothing

        End If

        '-------------------------------------------If target is invisible, set to Nothing unless it has a stone statue around it

        If THelper.Exists(_playerEffects.currentTarget) AndAlso Not _playerEffects.currentTarget.IsVisible AndAlso _playerEffects.getStoneEnt(_playerEffects.currentTarget) Is Nothing Then _playerEffects.currentTarget = Nothing

    End Sub

    ''' <summary> Returns normalized direction vector from player camera to target position </summary>
    Private Function GetAimDirection() As Vector3
        Return Vector3.Normalize(TargetPosition - THelper.getPlayerCamPos())
    End Function

    ''' <summary> Draws a spinning reticle and its label toward the map waypoint, setting the portal position when the player aims at it </summary>
    Private Sub DrawWaypointReticle()

        '-------------------------------------------Get waypoint ground position

        _defaultPortalPos = Vector3.Zero

        ' The ground is probed from 25000 units above the waypoint. A zero result means there is
        ' no ground position, and nothing is drawn.
        Dim entPos As Vector3 = THelper.getGroundPos(World.GetWaypointPosition + Vector3.WorldUp * 25000)

        If entPos <> Vector3.Zero Then

            ' The cursor is drawn 100 units from the camera toward the waypoint ground, so its
            ' projected spot stays on screen-space direction whatever the real distance.
            Dim cursorPos As Vector3 = THelper.getPlayerCamPos() + Vector3.Normalize(entPos - THelper.getPlayerCamPos()) * 100
            Dim cursorPos2d As Vector2 = THelper.Convert3dTo2d(cursorPos)

            Dim defSize As New Vector2(0.0979F, 0.0979F)
            Dim gSize As Vector2 = defSize * 0.25

            ' The aim ray is taken out to the same distance as the waypoint, so the two points can
            ' be compared.
            Dim v1 As Vector3 = THelper.getPlayerCamPos() + GetAimDirection() * THelper.getPlayerCamPos().DistanceTo(entPos)

            Dim color As Color = Color.White
            Dim raySpeed As Double = 0.25

            ' The player counts as aiming at the waypoint when the aim point is within 2.5% of the
            ' distance, e.g. within 10 units for a waypoint 400 units away.
            If v1.DistanceTo(entPos) < entPos.DistanceTo(THelper.getPlayerCamPos()) * 0.025 Then

                ' The portal spot is 1.2 units above the ground found 150 units above the
                ' waypoint.
                _defaultPortalPos = THelper.getGroundPos(entPos + Vector3.WorldUp * 150) + Vector3.WorldUp * 1.2

                gSize *= 1.35

                raySpeed = 1.0

            End If

            ' The reticle turns 0.425 degrees per call, or 1.7 while aimed at.
            _waypointReticleAngle += 1.7 * raySpeed

            ' This keeps the angle in 0 to 360.
            If _waypointReticleAngle > 360 Then _waypointReticleAngle = (_waypointReticleAngle Mod 360)

            'Targeting cursor

            THelper.drawTextureAuxSpinSizeFix(_resourcesPath + TokenDecoder.ReticleTexture, cursorPos2d, gSize, _waypointReticleAngle, color, 100, 0, 0, 1, Nothing)

            'Reticle label

            cursorPos2d += New Vector2(0.0, 0.005)
            THelper.drawTextureAuxSpinSizeFix(_resourcesPath + TokenDecoder.ReticleLabelTexture, cursorPos2d, gSize, 0, color, 100, 0, 0, 1, Nothing)

        End If

    End Sub

    ''' <summary> Detects if the player is aiming at a usable lamp pole and returns its entity object </summary>
    Private Function GetLampPole() As Prop

        Dim ray As RaycastResult = World.Raycast(GameplayCamera.Position, TargetPosition, IntersectOptions.Everything, Game.Player.Character)

        If ray.DitHitEntity AndAlso _playerEffects.isLampPole(ray.HitEntity) AndAlso _playerEffects.isLampPoleOk(ray.HitEntity) Then
            Return ray.HitEntity
        End If

        Return Nothing

    End Function

    ''' <summary> Runs the aiming camera: the next camera button cycles predefined camera offsets and the mouse wheel changes the camera distance, both saved to the settings file </summary>
    Private Sub UpdateAimCamera()

        If Not THelper.bShowPowersSelectionWheel Then

            If Not _cameraMode = 0 AndAlso Game.Player.Character.IsAlive Then

                Dim speed As Vector3 = Game.Player.Character.Velocity

                If speed.Length < 5 AndAlso Not _playerEffects.shouldSprint() AndAlso Not _playerEffects.shouldWalk() AndAlso Not _playerEffects.attackInProgress() AndAlso Not THelper.getLookingBehind(200) AndAlso _playerEffects.inIdleAnims() Then

                    Dim camDir As Vector3 = THelper.getPlayerCamDir()
                    camDir.Z = 0

                    Dim currentDir As Vector3 = THelper.HeadingToDirection(Game.Player.Character.Heading)
                    currentDir.Z = 0

                    ' The heading eases 25% of the way toward the flat camera direction on each
                    ' call, only while standing idle.
                    currentDir += (camDir - currentDir) * 0.25
                    Game.Player.Character.Heading = THelper.directionToHeading(currentDir)

                End If

                THelper.toggleControl(THelper.controls.INPUT_NEXT_CAMERA, False)

                Dim sign As Short = 1

                ' A value of -1 means the camera mode has not been read yet. 4 is the default when
                ' none is saved.
                If _camPreset = -1 Then
                    _camPreset = 4
                    _camPreset = CShort(_settingsIni.ReadInt(TokenDecoder.CamModeReadSection, TokenDecoder.CamModeReadKey, _camPreset, True))
                End If

                If THelper.isButtonJustPressed(THelper.controls.INPUT_NEXT_CAMERA, False) Then

                    _camPreset += 1

                    ' Modes cycle 0 to 5.
                    If _camPreset > 5 Then
                        _camPreset = 0
                    End If

                    _settingsIni.WriteRawValue(TokenDecoder.CamModeWriteSection, TokenDecoder.CamModeWriteKey, CStr(_camPreset))

                End If

                Dim res As Short = _camPreset

                ' Modes 3 to 5 repeat presets 0 to 2 with the right offset negated. For example,
                ' mode 4 gives distance 4 and a right offset of -1.4.
                If res > 2 Then
                    sign = -1
                    res -= 3
                End If

                If res = 2 Then
                    THelper.camDist = 6
                    THelper.camZOff = 1.4
                    THelper.camTempRightOff = 1.4 * sign
                ElseIf res = 1 Then
                    THelper.camDist = 4
                    THelper.camZOff = 1.5
                    THelper.camTempRightOff = 1.4 * sign
                ElseIf res = 0 Then
                    THelper.camDist = 1.65
                    THelper.camZOff = 1.8
                    THelper.camTempRightOff = 1.4 * sign
                End If

                ' Zero means the saved wheel distance has not been read yet; once read, it is the
                ' camera distance coefficient the wheel changes below.
                If _savedCamDistCoef = 0 Then
                    _savedCamDistCoef = _settingsIni.ReadDouble(TokenDecoder.CamSpeedSection, TokenDecoder.CamSpeedKey, 1, True)
                    THelper.camDistCoef = _savedCamDistCoef
                End If

                ' Weapon switching is disabled so the scroll input only changes the camera
                ' distance.
                THelper.toggleControl(THelper.controls.INPUT_SELECT_NEXT_WEAPON, False)
                THelper.toggleControl(THelper.controls.INPUT_SELECT_PREV_WEAPON, False)

                'Detect mouse scroll to modify camera distance coef

                If THelper.isButtonJustPressed(THelper.controls.INPUT_CELLPHONE_SCROLL_BACKWARD, False) Then

                    THelper.camDistCoef -= 0.125

                    ' The distance coefficient never goes below 1. Scrolling forward has no upper
                    ' limit.
                    If THelper.camDistCoef < 1 Then THelper.camDistCoef = 1

                    _settingsIni.WriteRawValue(TokenDecoder.CamDistDecSection, TokenDecoder.CamDistDecKey, CStr(THelper.camDistCoef))

                ElseIf THelper.isButtonJustPressed(THelper.controls.INPUT_CELLPHONE_SCROLL_FORWARD, False) Then

                    THelper.camDistCoef += 0.125
                    _settingsIni.WriteRawValue(TokenDecoder.CamDistIncSection, TokenDecoder.CamDistIncKey, CStr(THelper.camDistCoef))

                End If

                THelper.camAttachIniZDesired = 50.0

                If _cameraMode = 1 Then THelper.camTick(Game.Player.Character, 1) Else If _cameraMode = 2 Then THelper.camTickV2(Game.Player.Character, 1)

            Else

                ' This runs when aiming mode is 0 or the player is dead.
                THelper.deactivateCam()

            End If

        End If

    End Sub

#End Region

#End Region

End Class
