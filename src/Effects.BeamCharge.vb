' Runs a staged beam charge for the user ped and keeps a hidden helper prop on it. UpdateGloveBeam
' is called repeatedly. It starts and layers animations, freezes the pose, and from stage 5 onward
' fires beam effects, ray hits, glow and a one-shot hand explosion. It hands off to
' PlayChargeRelease after 7000 ms, or 500 ms after an attack request. RaycastAttack feeds it hit
' points, throttled by _lastRaycastTime. StopParticleEffects empties _handBeamFx. EnsureHandProp
' creates the prop if needed and attaches it, yielding with Wait.
Imports GTA
Imports GTA.Math

Partial Public Class PortalScript
    Inherits Script

    Partial Public Class Effects

#Region "Special"
        ''' <summary>
        ''' Written only on entering stage 5, so it holds the default DateTime until then.
        ''' </summary>
        Private _beamStageTime As DateTime

        ''' <summary>
        ''' Staged charge driven by _beamStage 1 to 5; at 0 nothing runs. Each call advances at
        ''' most one stage.
        ''' </summary>
        Private Sub UpdateGloveBeam()
            ' Never assigned, so it stays the zero vector; it matches the Nothing that
            ' RaycastAttack returns for a miss or a throttled call.
            Dim emptyVector As Vector3
            If _beamStage > 0 Then

                ' Yaw 25 degrees to the side of attackDir and point at a spot 50 units away along
                ' it; for a yaw of 0 the target lies 50 units out at a yaw of 25.
                Dim aimRot = THelper.directionToRotation(attackDir, 0)
                aimRot.Z = aimRot.Z + 25
                Dim targetPos = user.Position + THelper.RotationToDirection(aimRot) * 50
                Me.pointUserToCoord(targetPos)

                If _beamStage = 1 Then
                    ' AnimDict02 is requested again on each call until the AnimDict01 check
                    ' reports playing; only then does stage 2 start with its sound.
                    If Not THelper.anim_isPlayingPedAnim(user, TokenDecoder.AnimDict01, TokenDecoder.AnimName01, 1) Then
                        THelper.anim_playPedAnim(user, TokenDecoder.AnimDict02, TokenDecoder.AnimName02, 8, THelper.animFlags.unk2_air, False, 1, 0, True)
                    Else
                        _beamStage = 2
                        THelper.play3DSound(_resourcesPath & TokenDecoder.SoundName01 & _soundSuffix, user, False, 1, 150, False, False)
                    End If
                ElseIf _beamStage = 2 Then
                    'continue playing jump anim until anim is finished
                    THelper.anim_setAnimSpeed(user, TokenDecoder.AnimDict03, TokenDecoder.AnimName03, 1)
                    ' Stage 2 lasts while the AnimDict04 check with argument 0.111 still reports
                    ' playing.
                    If Not THelper.anim_isPlayingPedAnim(user, TokenDecoder.AnimDict04, TokenDecoder.AnimName04, 0.111) Then
                        _beamStage = 3
                    End If
                ElseIf _beamStage = 3 Then
                    ' Two animations are layered, the air-flagged one first and then the upperbody
                    ' one, and stage 4 begins only once both report playing.
                    If Not THelper.anim_isPlayingPedAnim(user, TokenDecoder.AnimDict05, TokenDecoder.AnimName05, 1) Then
                        THelper.anim_playPedAnim(user, TokenDecoder.AnimDict06, TokenDecoder.AnimName06, 5, THelper.animFlags.unk2_air, False, 1, 0.36, True)
                    Else
                        If Not THelper.anim_isPlayingPedAnim(user, TokenDecoder.AnimDict07, TokenDecoder.AnimName07, 1) Then
                            THelper.anim_playPedAnim(user, TokenDecoder.AnimDict08, TokenDecoder.AnimName08, 6, THelper.animFlags.upperbody, False, 1, 0.2542, True)
                        Else
                            _beamStage = 4
                        End If
                    End If
                ElseIf _beamStage = 4 Then
                    ' If the 0.56 check no longer reports playing, speed 0.01 and time 0.56 nearly
                    ' freeze that animation at that point.
                    If Not THelper.anim_isPlayingPedAnim(user, TokenDecoder.AnimDict09, TokenDecoder.AnimName09, 0.56) Then
                        THelper.anim_setAnimSpeed(user, TokenDecoder.AnimDict10, TokenDecoder.AnimName10, 0.01)
                        THelper.anim_setAnimTime(user, TokenDecoder.AnimDict11, TokenDecoder.AnimName11, 0.56)
                    End If

                    ' Entering stage 5 resets _beamStageTime; the 80, 500 and 7000 ms checks below all
                    ' count from here.
                    If Not THelper.anim_isPlayingPedAnim(user, TokenDecoder.AnimDict12, TokenDecoder.AnimName12, 0.2679) Then
                        _beamStage = 5
                        THelper.anim_setAnimSpeed(user, TokenDecoder.AnimDict13, TokenDecoder.AnimName13, 0.01)
                        THelper.anim_setAnimTime(user, TokenDecoder.AnimDict14, TokenDecoder.AnimName14, 0.2679)

                        ' The handle is kept in _beamSound.
                        _beamSound = THelper.play3DSound(_resourcesPath & TokenDecoder.SoundName02 & _soundSuffix, user, False, 1, 150, False, False)
                        _beamStageTime = Now()
                    End If
                ElseIf _beamStage = 5 Then

                    ' Speed and time are reapplied on each call, so both poses stay pinned at 0.56
                    ' and 0.2679, the values set in stage 4.
                    THelper.anim_setAnimSpeed(user, TokenDecoder.AnimDict15, TokenDecoder.AnimName15, 0.01)
                    THelper.anim_setAnimTime(user, TokenDecoder.AnimDict16, TokenDecoder.AnimName16, 0.56)
                    THelper.anim_setAnimSpeed(user, TokenDecoder.AnimDict17, TokenDecoder.AnimName17, 0.01)
                    THelper.anim_setAnimTime(user, TokenDecoder.AnimDict18, TokenDecoder.AnimName18, 0.2679)

                    StartHandBeamFX(powerStone, emptyVector)
                    ' Because RaycastAttack returns zero on misses and throttled calls, explosions
                    ' spawn at most once per 150 ms, and only on a hit.
                    Dim hitPos = Me.RaycastAttack(attackDir)
                    If hitPos <> emptyVector Then
                        SpawnExplosion(hitPos, 1, powerStone.fxColor)
                    End If

                    ' One-shot: the flag is cleared on the first call past 80 ms, so one explosion
                    ' with zero push force and zero radius is created at the hand.
                    If _explosionPending AndAlso (Now() - _beamStageTime).TotalMilliseconds > 80 Then
                        _explosionPending = False
                        Dim explosion As New TEnergyExplosion(getHandPos(), Me, Me.powerStone.fxColor) With {
                            .pushForce = 0,
                            .fxforce = 0.65,
                            .maxTimeAlive = 100,
                            .fxColor = Me.powerStone.fxColor,
                            .radius = 0
                        }
                    End If

                    ' Upper limit of the hold: after 7000 ms in stage 5 the charge releases on its
                    ' own.
                    If (Now() - _beamStageTime).TotalMilliseconds > 7000 Then
                        Me.PlayChargeRelease()
                    End If
                End If

                ' Stages 4 and 5 refresh the stone glow with a size factor of 5 on every call.
                If _beamStage > 3 Then
                    _glowColor = powerStone.fxColor

                    powerStone.tempSizeCoef = 5
                    powerStone.StartGlow()
                End If

                ' A requested attack is held until stage 5 has lasted 500 ms (_beamStageTime is set on
                ' entering it) before release.
                If _attackRequested AndAlso _beamStage = 5 Then
                    ' A request made in stages 1 to 4 stays pending, because the flag is cleared
                    ' only here.
                    If (Now() - _beamStageTime).TotalMilliseconds > 500 Then
                        _attackRequested = False
                        Me.PlayChargeRelease()
                    End If
                End If
            End If
        End Sub

        ''' <summary>
        ''' The ray starts 0.5 units along the direction from the left-hand bone and ends 150 units
        ''' out, or 0.5 past attackPos when that is set. Only a hit resets the 150 ms timer, so a
        ''' miss retries on the next call.
        ''' </summary>
        Private Function RaycastAttack(direction As Vector3) As Vector3
            If (Now() - _lastRaycastTime).TotalMilliseconds > 150 Then

                Dim handPos = user.GetBoneCoord(Bone.IK_L_Hand, getHandOffset())
                Dim rayEnd = handPos + direction * 150
                If attackPos <> Vector3.Zero Then
                    rayEnd = attackPos + direction * 0.5
                End If
                Dim rayHit As RaycastResult = World.Raycast(handPos + direction * 0.5, rayEnd, IntersectOptions.Everything, user)
                If rayHit.DitHitAnything Then
                    _lastRaycastTime = Now()

                    ' The last argument is true only when specialAttack is turn_into_water.
                    Me.SpawnImpactEffects(rayHit.HitCoords, 0.2, specialAttack = SpecialAttackType.turn_into_water)

                    Return rayHit.HitCoords
                End If
            End If
            ' Nothing becomes the zero vector here, which callers read as no hit.
            Return Nothing
        End Function


        ''' <summary>
        ''' Stops every effect handle, then clears the list so no stopped handles remain.
        ''' </summary>
        Private Sub StopParticleEffects()
            For Each i In _handBeamFx
                THelper.ptfx_stop(i)
            Next
            _handBeamFx.Clear()
        End Sub
#End Region

#Region "Create weapon"

        ''' <summary>
        ''' Returns False only if the prop still does not exist after the creation attempt.
        ''' </summary>
        Private Function EnsureHandProp() As Boolean
            If Not THelper.Exists(_handProp) Then

                Dim model As New Model(TokenDecoder.PropModel01)
                model.Request()
                _handProp = World.CreateProp(model, THelper.getCreationPos(15, 15, True), False, False)
                ' Yields one tick after creation, before the prop is checked again.
                Wait(0)
            End If
            If THelper.Exists(_handProp) Then
                ' The head-bone attach, 10 ms wait, detach, collision change and physical attach
                ' run only while the prop is not attached to the user.
                If Not _handProp.IsAttachedTo(user) Then
                    _handProp.AttachTo(user, user.GetBoneIndex(Bone.SKEL_Head), Vector3.Zero, New Vector3(0, 0, 0))
                    Wait(10)
                    _handProp.Detach()
                    THelper.setCollision(_handProp, False, True)
                    THelper.attachEntToEntPhysically(_handProp, user, 0, 0, Vector3.Zero, Vector3.Zero, Vector3.Zero, False, 0, False, False, False, 0)
                End If
                ' The prop stays invisible, and the setter is written only when it is visible.
                If _handProp.IsVisible Then
                    _handProp.IsVisible = False
                End If
                Return True
            End If
            Return False
        End Function
#End Region

    End Class

End Class
