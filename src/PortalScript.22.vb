Imports GTA
Imports GTA.Math

Partial Public Class PortalScript
    Inherits Script

    Partial Public Class Effects

        Dim _freezeStartedAt As Date

        Private Sub ReleaseBlackHole()
            ' Charging is signalled by a nonzero _attackState, and it is cleared first so a second
            ' call does nothing.
            If _attackState > 0 Then
                _attackState = 0
                THelper.anim_stopPedAnim(user, TokenDecoder.ChargeAnimDict, TokenDecoder.ChargeAnimName, 2)

                If _chargeSound3 IsNot Nothing Then
                    _chargeSound3.stopPlay(True)
                    _chargeSound3 = Nothing
                End If
                Dim dir = attackDir
                Dim gp0 = Me.user.Position + dir * 25
                If THelper.Exists(_attackTarget) Then
                    gp0 = _attackTarget.Position
                    If _activeBlackHole IsNot Nothing Then
                        _activeBlackHole.target = _attackTarget
                    End If
                Else

                    ' With no live target, the hole is aimed at the surface point and pushed off
                    ' it by its radius so it does not sit inside the surface.
                    gp0 = targetedGroundPos
                    ' The radius falls back to 0.5 when no hole is active.
                    Dim bh_rad As Double = 0.5
                    If _activeBlackHole IsNot Nothing Then
                        bh_rad = _activeBlackHole.getSize()
                    End If
                    If targetedGround_isWall = False Then
                        ' On a floor it is lifted 1.5 radii, so a radius of 0.5 gives 0.75 up.
                        gp0 += Vector3.WorldUp * CSng(bh_rad) * 1.5F
                    Else
                        ' On a wall it moves 1.1 radii along targetedGroundDir.
                        gp0 += targetedGroundDir * CSng(bh_rad) * 1.1F
                    End If
                End If

                If _activeBlackHole IsNot Nothing Then
                    _activeBlackHole.sendTo(gp0)
                    _activeBlackHole.bReleased = True
                    blackHoles.Add(_activeBlackHole)
                    ' Only the oldest hole is dropped, and one per release, so the list stays
                    ' within _maxBlackHoles only if it never exceeded it before.
                    If blackHoles.Count > PortalScript._maxBlackHoles Then
                        blackHoles(0).remove()
                        blackHoles.RemoveAt(0)
                    End If

                    ' Cleared so a later release cannot send or list the same hole twice.
                    _activeBlackHole = Nothing

                End If
            End If
        End Sub

        Sub freezeTime()
            ' The first call starts the raise stage, and any call while a freeze runs jumps to the
            ' end stage 5.
            If _throwTimer = 0 Then
                _throwTimer = 1
            Else
                _throwTimer = 5
            End If
        End Sub
        Private Sub StartFreeze()
            _freezeStartedAt = Now
            ApplyTimeScale()
        End Sub
        Private Function FreezeJustStarted() As Boolean
            ' The first 300 ms after StartFreeze count as just started.
            Return Now.Subtract(_freezeStartedAt).TotalMilliseconds < 300
        End Function
        Private Sub ApplyTimeScale()
            If _throwTimer > 0 Then
                If FreezeJustStarted() Then
                    ' For example, the scale is 0.5 for 300 ms, then 0 when _isFrozen is set,
                    ' otherwise 0.2.
                    Game.TimeScale = 0.5F
                ElseIf PortalScript._isFrozen Then
                    Game.TimeScale = 0.0F
                Else
                    Game.TimeScale = 0.2F
                End If
            End If
        End Sub

        Function timeFrozen() As Boolean
            ' Only stages 4 to 6 count as frozen, and only after the first 300 ms.
            Return (_throwTimer > 3 AndAlso Not FreezeJustStarted())
        End Function

        ''' <summary>
        ''' _throwTimer runs the freeze as stages 1 to 6, and 0 means idle.
        ''' </summary>
        Private Sub UpdateTimeStone()
            If _throwTimer > 0 Then
                timeStone.tempSizeCoef = 0.2
                timeStone.StartGlow()
                Dim moving As Boolean = bJumping OrElse attackInProgress() OrElse shouldSprint() OrElse user.Velocity.Length() > 2
                If timeFrozen() Then
                    ApplyTimeScale()
                    liftThrown.TimeFactor = 10
                End If
                If _throwTimer = 1 Then
                    If Not moving AndAlso Not THelper.anim_isPlayingPedAnim(user, TokenDecoder.TimeStoneRaiseCheckDict, TokenDecoder.TimeStoneRaiseCheckName, 1) Then
                        THelper.anim_playPedAnim(user, TokenDecoder.TimeStoneRaiseDict, TokenDecoder.TimeStoneRaiseName, 8, THelper.animFlags.UpperBody Or THelper.animFlags.AllowPlayerControl, False, 1, 0.0464, True)
                    Else
                        _throwTimer = 2
                        _stateChangedAt = Now
                    End If
                ElseIf _throwTimer = 2 Then
                    ' The hold ends on movement, when the check pose is no longer playing at that
                    ' phase, or after 1000 ms.
                    If moving OrElse Not THelper.anim_isPlayingPedAnim(user, TokenDecoder.TimeStoneHoldCheckDict, TokenDecoder.TimeStoneHoldCheckName, 0.314) OrElse Now.Subtract(_stateChangedAt).TotalMilliseconds > 1000 Then
                        ' A speed of 0.01 all but stops the hand pose while the flash plays.
                        THelper.anim_setAnimSpeed(user, TokenDecoder.TimeStoneHoldDict, TokenDecoder.TimeStoneHoldName, 0.01)
                        THelper.play3DSound(PortalScript._resourcesPath & TokenDecoder.TimeStoneSound & PortalScript._soundSuffix, user, False, 1, 150, False, False)
                        Dim flash As New TEnergyExplosion(user.GetBoneCoord(Bone.IK_L_Hand) + THelper.RotationToDirection(user.Rotation) * 0.5F, Me, timeStone.fxColor)
                        flash.pushForce = 0
                        flash.fxforce = 5
                        flash.fxAlphaCoef = 0.00251
                        flash.fxLightAlphaCoef = 0.25
                        flash.radius = 0
                        If PortalScript._timeFreezeTimecycle <> "" AndAlso PortalScript._timeFreezeStrength > 0 Then
                            THelper.changeTimeCycle(PortalScript._timeFreezeTimecycle, PortalScript._timeFreezeStrength)
                        End If
                        _stateChangedAt = Now
                        _throwTimer = 3
                    End If
                ElseIf _throwTimer = 3 Then
                    If moving OrElse Now.Subtract(_stateChangedAt).TotalMilliseconds > 300 Then
                        THelper.anim_setAnimSpeed(user, TokenDecoder.TimeStoneReleaseDict, TokenDecoder.TimeStoneReleaseName, 1)
                        StopAnimations()
                        _throwTimer = 4
                        StartFreeze()
                    End If
                ElseIf _throwTimer = 4 Then
                    ' The screen filter is reapplied once a second for as long as time stays
                    ' frozen.
                    If Now.Subtract(_stateChangedAt).TotalMilliseconds > 1000 AndAlso PortalScript._timeFreezeTimecycle <> "" AndAlso PortalScript._timeFreezeStrength > 0 Then
                        _stateChangedAt = Now
                        THelper.changeTimeCycle(PortalScript._timeFreezeTimecycle, PortalScript._timeFreezeStrength)
                    End If
                ElseIf _throwTimer = 5 Then
                    If Not moving AndAlso Not THelper.anim_isPlayingPedAnim(user, TokenDecoder.TimeStoneEndCheckDict, TokenDecoder.TimeStoneEndCheckName, 1) Then
                        THelper.anim_playPedAnim(user, TokenDecoder.TimeStoneEndDict, TokenDecoder.TimeStoneEndName, 8, THelper.animFlags.UpperBody Or THelper.animFlags.AllowPlayerControl, False, 1, 0, True)
                    Else
                        _throwTimer = 6
                        THelper.anim_setAnimSpeed(user, TokenDecoder.TimeStoneEndSpeedDict, TokenDecoder.TimeStoneEndSpeedName, 1)
                    End If
                ElseIf _throwTimer = 6 Then
                    ' The throw happens as soon as the player moves or the end pose stops playing
                    ' at that phase.
                    If moving OrElse Not THelper.anim_isPlayingPedAnim(user, TokenDecoder.TimeStoneFinishCheckDict, TokenDecoder.TimeStoneFinishCheckName, 0.0323582084476948) Then
                        ExecuteThrow()
                    End If
                End If
            End If
        End Sub

    End Class

End Class
