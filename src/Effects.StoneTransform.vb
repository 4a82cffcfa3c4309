' Runs the reality-stone attack as a per-call stage machine held in _stoneAttackStage: 1 starts
' the wind-up animation, 2 waits for its pose check to fail, 3 holds the pose while beaming and
' catching victims, and 4 lets the animation run out before ResetStoneAttack returns the stage to
' 0. In stage 3 a caught entity goes through TrySetStoneTarget and then ReleaseStone, which either
' turns it to stone or explodes a stone it already is. _affectedHandles, _targetStone and
' _stoneChargeSound carry state between calls and are cleared on reset.
Imports System.Windows.Forms
Imports GTA
Imports GTA.Math
Imports GTA.Native


Partial Public Class PortalScript
    Inherits Script

    Partial Public Class Effects



        Private Sub UpdateStoneAttack()
            ' Nothing on a Vector3 yields the all-zero vector, and a zero result from
            ' RaycastAttack is treated as no hit.
            Dim zeroVec As Vector3 = Nothing
            If _stoneAttackStage > 0 Then
                realityStone.StartGlow()
                FaceDirection(attackDir)
                If _stoneAttackStage = 1 Then
                    ' Stage 1 requests the wind-up animation on every call until it is reported
                    ' playing, then plays it at speed 2, starts the charge sound and moves to
                    ' stage 2.
                    If Not THelper.anim_isPlayingPedAnim(user, TokenDecoder.StoneAnimDictA, TokenDecoder.StoneAnimNameA, 1) Then
                        THelper.anim_playPedAnim(user, TokenDecoder.StoneAnimDictB, TokenDecoder.StoneAnimNameB, 8, THelper.animFlags.unk2_air, False, 1, 0.096, True)
                    Else
                        THelper.anim_setAnimSpeed(user, TokenDecoder.StoneAnimDictC, TokenDecoder.StoneAnimNameC, 2)
                        THelper.play3DSound(_resourcesPath & TokenDecoder.ChargeSoundName & _soundSuffix, user, False, 1, 150, False, False)
                        _stoneAttackStage = 2
                    End If
                ElseIf _stoneAttackStage = 2 Then
                    If Not THelper.anim_isPlayingPedAnim(user, TokenDecoder.StoneAnimDictD, TokenDecoder.StoneAnimNameD, 0.3203) Then
                        _stoneAttackStage = 3
                        ' Any earlier handle in _stoneChargeSound is stopped before the loop sound
                        ' replaces it, so only one stored charge sound plays.
                        If _stoneChargeSound IsNot Nothing Then
                            _stoneChargeSound.stopPlay(True)
                            _stoneChargeSound = Nothing
                        End If
                        _stoneChargeSound = THelper.play3DSound(_resourcesPath & TokenDecoder.ChargeLoopSoundName & _soundSuffix, user, False, 1, 150, False, False)
                    End If
                ElseIf _stoneAttackStage = 3 Then
                    StartHandBeamFX(realityStone, zeroVec)
                    Dim hitPos As Vector3 = RaycastAttack(attackDir)
                    If hitPos <> zeroVec Then
                        Dim hitFlash As New TEnergyExplosion(hitPos, Me, realityStone.fxColor)
                        hitFlash.pushForce = 0
                        hitFlash.fxforce = 1.5
                        hitFlash.fxAlphaCoef = 0.025
                        hitFlash.fxLightAlphaCoef = 0.45
                        hitFlash.radius = 0
                    End If
                    ' Pinning the animation time at 0.3203 with speed 0.001 holds the pose through
                    ' stage 3, and stage 4 restores speed 1 so it can finish.
                    THelper.anim_setAnimTime(user, TokenDecoder.StoneAnimDictE, TokenDecoder.StoneAnimNameE, 0.3203)
                    THelper.anim_setAnimSpeed(user, TokenDecoder.StoneAnimDictF, TokenDecoder.StoneAnimNameF, 0.001)
                    ' A victim is caught on one call and processed on the next, then cleared, so
                    ' targets are taken up on alternate calls. _affectedHandles keeps the same
                    ' entity from being handled twice in one attack.
                    If THelper.Exists(_stoneVictim) Then
                        If Not _affectedHandles.Contains(_stoneVictim.Handle) AndAlso TrySetStoneTarget(_stoneVictim) Then
                            _affectedHandles.Add(_stoneVictim.Handle)
                            ' One flash sits half a unit ahead of the left hand and 0.1 up, and
                            ' the other 0.2 above the victim's origin. Both set pushForce and
                            ' radius to 0.
                            Dim flash As New TEnergyExplosion(user.GetBoneCoord(Bone.IK_L_Hand) + THelper.RotationToDirection(user.Rotation) * 0.5F + Vector3.WorldUp * 0.1F, Me, realityStone.fxColor)
                            flash.pushForce = 0
                            flash.fxforce = 1.5
                            flash.fxAlphaCoef = 0.005
                            flash.fxLightAlphaCoef = 0.25
                            flash.radius = 0
                            flash = New TEnergyExplosion(_stoneVictim.GetOffsetInWorldCoords(Vector3.Zero) + Vector3.WorldUp * 0.2F, Me, realityStone.fxColor)
                            flash.pushForce = 0
                            flash.fxforce = 2
                            flash.fxAlphaCoef = 0.005
                            flash.fxLightAlphaCoef = 0.01
                            flash.radius = 0
                            ReleaseStone()
                        End If
                        _stoneVictim = Nothing
                    Else
                        _stoneVictim = currentTarget
                        ' Under turn_into_water with no current target, objects also count: a ray
                        ' from 0.5 to 150 units along attackDir from the hand takes the first
                        ' visible, unattached object it hits.
                        If specialAttack = SpecialAttackType.turn_into_water AndAlso Not THelper.Exists(_stoneVictim) Then
                            Dim handPos As Vector3 = getHandPos()
                            Dim ray As RaycastResult = World.Raycast(handPos + attackDir * 0.5F, handPos + attackDir * 150.0F, IntersectOptions.Objects, user)
                            If ray.DitHitEntity AndAlso ray.HitEntity.IsVisible AndAlso Not ray.HitEntity.IsAttached() Then _stoneVictim = ray.HitEntity
                        End If
                    End If
                    ' Stage 3 ends 2500 ms after _stoneStartTime, or as soon as IsAttackReady
                    ' turns false, such as when a player lets go for 350 ms.
                    If Now.Subtract(_stoneStartTime).TotalMilliseconds > 2500 OrElse Not IsAttackReady() Then
                        _stoneAttackStage = 4
                    End If
                ElseIf _stoneAttackStage = 4 Then
                    THelper.anim_setAnimSpeed(user, TokenDecoder.StoneAnimDictG, TokenDecoder.StoneAnimNameG, 1)
                    ' The reset waits for the pose check to fail once the animation runs at normal
                    ' speed again.
                    If Not THelper.anim_isPlayingPedAnim(user, TokenDecoder.StoneAnimDictH, TokenDecoder.StoneAnimNameH, 0.692) Then ResetStoneAttack()
                End If
            End If
        End Sub

        Private Function IsAttackReady() As Boolean
            ' A non-player user stays ready until the 2500 ms limit. A player stays ready only
            ' within 350 ms of timerSpecialAttackDown, for example 200 ms after gives True and 400
            ' ms gives False.
            If Not bPlayer OrElse (Now.Subtract(timerSpecialAttackDown)).TotalMilliseconds < 350 Then
                Return True
            End If
            Return False
        End Function

        Private Function TrySetStoneTarget(target As Entity) As Boolean
            ' Only peds and vehicles qualify, unless the attack is turn_into_water, where any
            ' entity does. An entity that getStoneEnt already returns is reused, so ReleaseStone
            ' explodes it, and a new TStonePed is built only for a visible entity.
            If Not THelper.isPed(target) AndAlso Not THelper.isVehicle(target) AndAlso specialAttack <> SpecialAttackType.turn_into_water Then
                Return False
            Else
                _targetStone = getStoneEnt(target)
                If _targetStone Is Nothing Then
                    If Not target.IsVisible Then Return False
                    _targetStone = New TStonePed(target, Me)
                End If
                Return True
            End If
        End Function

        Private Sub ReleaseStone()
            If _targetStone IsNot Nothing Then
                ' A fresh target becomes stone with the current specialAttack type and is kept in
                ' _stoneTargets. One that is already stone is exploded instead, so a second hit
                ' shatters it.
                If Not _targetStone.bIsStone Then
                    THelper.play3DSound(_resourcesPath & TokenDecoder.StoneTransformSoundName & _soundSuffix, user, False, 1, 150, False, False)
                    _targetStone.type = specialAttack
                    _targetStone.turnIntoStone()
                    _stoneTargets.Add(_targetStone)
                Else
                    THelper.play3DSound(_resourcesPath & TokenDecoder.StoneExplodeSoundName & _soundSuffix, user, False, 1.2, 150, False, False)
                    _targetStone.explode()
                End If
                _targetStone = Nothing
            End If
        End Sub

        Private Sub ResetStoneAttack()
            ' The stage guard makes extra calls do nothing. Clearing _affectedHandles lets the
            ' next attack hit the same entities, and ReleaseStone settles any target still
            ' pending.
            If _stoneAttackStage > 0 Then
                _stoneAttackStage = 0
                _affectedHandles.Clear()
                THelper.anim_setAnimSpeed(user, TokenDecoder.StoneAnimDictI, TokenDecoder.StoneAnimNameI, 1)
                THelper.anim_stopPedAnim(user, TokenDecoder.StoneAnimDictJ, TokenDecoder.StoneAnimNameJ, 2)
                ReleaseStone()
                If _stoneChargeSound IsNot Nothing Then
                    _stoneChargeSound.stopPlay(True)
                    _stoneChargeSound = Nothing
                End If
                _targetStone = Nothing
            End If
        End Sub
    End Class
End Class
