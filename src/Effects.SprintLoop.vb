' Runs the per-frame sprint and walk movement for the ped in user: it picks a start clip or a
' looping clip, sets its speed, and drives velocity, pitch and lean from the ground ahead.
' UpdateSprint calls StopSprint whenever movement ends or becomes invalid. StopSprint sets
' _stopStage, and later frames of UpdateSprint step through it to play the landing clips.
' attackInProgress vetoes movement while any attack, lift, grab or shot stage is active, and also
' writes its answer into _jumpRequested. ClampVelocity caps speed after a stop. The clamp is
' skipped for the player until StopSprint clears _stopRequested.
Imports GTA, GTA.Native, GTA.Math, THelper

Partial Public Class PortalScript
    Inherits Script

    Partial Public Class Effects

        Private Sub UpdateSprint()
            If user.IsAlive Then
                ' shouldWalk is only asked when sprinting is false, so at most one of the two
                ' flags is set.
                Dim sprinting As Boolean = shouldSprint()
                Dim walking As Boolean = False
                If Not sprinting Then walking = shouldWalk()
                If (sprinting OrElse walking) AndAlso Not attackInProgress() Then
                    ' Throttles the flee call to at most once every 500 ms while moving.
                    If Now.Subtract(_lastFleeTime).TotalMilliseconds > 500 Then
                        _lastFleeTime = Now
                        MakeNearbyPedsFlee(user.Position, 20)
                    End If
                    EndSprintStopAnim()
                    Dim moveDir As Vector3 = sprintDir
                    ' Casts against map geometry only, from the ped to a point 2 units ahead and 3
                    ' units down, to find the ground in front.
                    Dim ray As RaycastResult = World.Raycast(user.Position, user.GetOffsetInWorldCoords(Vector3.RelativeFront * 2.0F) + Vector3.WorldDown * 3.0F, IntersectOptions.Map)
                    If ray.DitHitAnything AndAlso Not user.IsRagdoll Then
                        ' Sets Z to hitZ + 0.9 - pedZ, which aims to keep the ped 0.9 above the
                        ' ground ahead. For example, pedZ 10 and hitZ 9.5 give +0.4, while hitZ 8
                        ' gives -1.1.
                        moveDir.Z = CSng((user.Position.Z - 0.9 - ray.HitCoords.Z) * -1)
                    Else
                        StopSprint()
                        Return
                    End If
                    ' A jump past its first stage ends the sprint, even when ground was found.
                    If bJumping AndAlso JumpStage > 1 Then
                        StopSprint()
                        Return
                    End If
                    ' Marks the sprint as active so StopSprint has work to do later, and makes
                    ' ClampVelocity skip the player until then.
                    _stopRequested = True
                    _sprintActive = True
                    If user.IsGettingUp Then user.Task.ClearAllImmediately()
                    Dim animDict As String = _sprintAnimDict
                    Dim animName As String = _sprintAnimName
                    Dim blendSpeed As Double = 8
                    Dim animSpeed As Double = -1
                    Dim flags As THelper.animFlags = THelper.animFlags.repeat
                    If Not sprinting Then animName = TokenDecoder.WalkAnimName
                    ' Only true sprinting sets _effectActive, so the landing stages after a stop
                    ' never run after plain walking.
                    _effectActive = sprinting
                    If IsSprinting Then
                        If _sprintStartAnim = "" Then
                            ' The heavy start uses a shorter end time (0.339) and a faster rate
                            ' (1.35) than the normal start (0.55 and 1.1). Which normal clip plays
                            ' is picked by a 50/50 random draw.
                            If _smoothedSpeed > 130 AndAlso canGrabEnt() Then
                                THelper.addExplosion(user.Position + Vector3.WorldDown * 30.0F, THelper.TExplosionType.Bullet, 1, 0, False, True, Nothing)
                                _sprintStartDict = TokenDecoder.HeavyStartDict
                                _sprintStartAnim = TokenDecoder.HeavyStartAnim
                                _sprintAnimTime = 0.339
                                _sprintAnimSpeed = 1.35
                                _sprintAnimFlags = THelper.animFlags.normal
                            Else
                                _sprintStartDict = TokenDecoder.SprintStartDict
                                If PortalScript._random.NextDouble() < 0.5 Then
                                    _sprintStartAnim = TokenDecoder.SprintStartAnimA
                                Else
                                    _sprintStartAnim = TokenDecoder.SprintStartAnimB
                                End If
                                _sprintAnimTime = 0.55
                                _sprintAnimSpeed = 1.1
                                _sprintAnimFlags = THelper.animFlags.normal
                            End If
                            ReleaseCharge(0.2, 0.1, 0, 1, 1)
                        End If
                        animDict = _sprintStartDict
                        animName = _sprintStartAnim
                        blendSpeed = 6
                        animSpeed = _sprintAnimSpeed
                        flags = _sprintAnimFlags
                    Else
                        _sprintStartAnim = ""
                        Dim heading As Double = THelper.directionToHeading(sprintDir)
                        Dim headingDelta As Double = _lastSprintHeading - heading
                        If headingDelta < -1 Then
                            _lastTurnLeftTime = Now
                        ElseIf headingDelta > 1 Then
                            _lastTurnRightTime = Now
                        End If
                        _lastSprintHeading = heading
                    End If
                    ' The clip is (re)started only when it is not already playing. Otherwise the
                    ' code only adjusts its speed. When _effectFinished is set, speed tuning is
                    ' skipped but movement still runs.
                    If Not _effectFinished AndAlso Not THelper.anim_isPlayingPedAnim(user, animDict, animName, 1) Then
                        THelper.anim_playPedAnim(user, animDict, animName, blendSpeed, flags, False, 1, 0, True)
                    Else
                        If Not _effectFinished Then
                            If animSpeed <> -1 Then
                                THelper.anim_setAnimSpeed(user, animDict, animName, animSpeed)
                            Else
                                ' Scales the clip rate with the sprint level and clamps it to
                                ' 0.75–1.1. For example, level 3 of max 4 with scale 1.2 gives
                                ' 0.9.
                                Dim speed As Double = System.Math.Min(1.1, System.Math.Max(0.75, sprintLevel / _sprintMaxLevel * _sprintAnimSpeedScale))
                                If walking Then speed = 1
                                THelper.anim_setAnimSpeed(user, animDict, animName, speed)
                            End If
                            ' Once the start clip no longer reports playing at _sprintAnimTime,
                            ' IsSprinting clears and the next frame plays the loop clip.
                            If IsSprinting AndAlso Not THelper.anim_isPlayingPedAnim(user, animDict, animName, _sprintAnimTime) Then
                                IsSprinting = False
                            End If
                        End If
                        ' Eases the vertical component 10% of the way toward its target each
                        ' frame. A jump from 0 to 1 reads 0.1, then 0.19.
                        _smoothedZ += (moveDir.Z - _smoothedZ) * 0.1
                        moveDir.Z = CSng(_smoothedZ)
                        Dim lean As Double = 0
                        ' A heading change of more than 1 in the last 100 ms gives a lean of ±15.
                        ' Walking halves it, and the lean is eased 10% per frame.
                        If Now.Subtract(_lastTurnLeftTime).TotalMilliseconds < 100 Then
                            lean = -15
                        ElseIf Now.Subtract(_lastTurnRightTime).TotalMilliseconds < 100 Then
                            lean = 15
                        End If
                        If walking Then lean *= 0.5
                        _sprintLean += (lean - _sprintLean) * 0.1
                        user.Rotation = THelper.directionToRotation(sprintDir, _sprintLean)
                        If walking Then sprintLevel = _walkLevel
                        ' Velocity is set before the level grows, so each increase takes effect on
                        ' the next frame. Walking pins the level to _walkLevel and never speeds it
                        ' up.
                        SetEntityVelocity(user, moveDir * CSng(_maxJumpSpeed) * CSng(sprintLevel), 1)
                        If Not walking Then sprintLevel += 0.0225 * _sprintAcceleration
                        If sprintLevel > _sprintMaxLevel Then sprintLevel = _sprintMaxLevel
                    End If
                    _effectFinished = False
                Else
                    ' Runs when neither movement applies or an attack is in progress. The landing
                    ' stage machine below continues from what StopSprint set.
                    StopSprint()
                    If _effectActive AndAlso _stopStage > 0 Then
                        If _stopStage = 1 Then
                            ' Stage 1 keeps playing the landing clip until a jump charge exists or
                            ' the check clip is playing. It then moves to stage 2 and resets that
                            ' clip's speed to 1.
                            If Not bWasChargingJump AndAlso Not THelper.anim_isPlayingPedAnim(user, TokenDecoder.LandCheckDict, TokenDecoder.LandCheckAnim, 1) Then
                                THelper.anim_playPedAnim(user, TokenDecoder.LandDict, TokenDecoder.LandAnim, 8, THelper.animFlags.unk2_air, False, 1, 0, True)
                            Else
                                _stopStage = 2
                                THelper.anim_setAnimSpeed(user, TokenDecoder.LandSpeedDict, TokenDecoder.LandSpeedAnim, 1)
                            End If
                        ElseIf _stopStage = 2 Then
                            ' Stage 2 ends the stop animation 500 ms after the time StopSprint
                            ' recorded.
                            If Now.Subtract(_stopStageTime).TotalMilliseconds > 500 Then EndSprintStopAnim()
                        End If
                    End If
                    If shouldWalk() Then FaceDirection(attackDir)
                End If
            End If
        End Sub

        ''' <summary>
        ''' The _sprintActive guard makes this run once per sprint, however many frames call it.
        ''' </summary>
        Private Sub StopSprint()
            If _sprintActive Then
                ' This must come before ClampVelocity, because that call returns early for the
                ' player while _stopRequested is True.
                _stopRequested = False
                _sprintActive = False
                ' Stops both the loop clip and the stop clip with a blend speed of 2 before the
                ' velocity cap.
                anim_stopPedAnim(user, _sprintAnimDict, _sprintAnimName, 2)
                anim_stopPedAnim(user, _sprintAnimDict, TokenDecoder.SprintStopAnim, 2)
                ' Caps speed at 8 units. For example, a length-12 velocity becomes its unit
                ' direction times 8.
                ClampVelocity(8)
                If Not bJumping Then
                    ' Only sprints whose level exceeded 1.5 get the landing stages. A stop during
                    ' a jump keeps the level and skips the stages.
                    If sprintLevel > 1.5 Then
                        _stopStage = 1
                    End If
                    sprintLevel = sprintMinLevel
                    _stopStageTime = Now
                End If
            End If
        End Sub

        ''' <summary>
        ''' True only when grabbing is possible, no jump is active or charging, no sprint is wanted
        ''' and the jump animation stage is 0.
        ''' </summary>
        Public Function inIdleAnims() As Boolean
            Return canGrabEnt() AndAlso Not bJumping AndAlso Not bWasChargingJump AndAlso
            Not shouldSprint() AndAlso _jumpAnimStage = 0
        End Function

        ''' <summary>
        ''' Any active stage counter, lift or throw, a pending melee attack, or a mind-grab step
        ''' above 2 counts as an attack.
        ''' </summary>
        Public Function attackInProgress() As Boolean
            Dim ret As Boolean = AttackState > 0 OrElse
            liftThrown.IsLifting() OrElse
            liftThrown.IsThrowing() OrElse
            Not _meleeAttack Is Nothing OrElse
            _liftStatus > 0 OrElse
            _poleGrabStage > 0 OrElse
            _dronePhase > 0 OrElse
            _beamStage > 0 OrElse
            ShootState > 0 OrElse
            _animStage > 0 OrElse
            _stage > 0 OrElse
            _stoneAttackStage > 0 OrElse
            _soulStage > 0 OrElse
            _blackHoleStage > 0 OrElse
            grabEntWithMind_step > 2 OrElse
            TargetState > 0
            ' Has the side effect of copying the result into _jumpRequested each time it is
            ' called.
            _jumpRequested = ret
            Return ret
        End Function

        ''' <summary>
        ''' Ragdolled peds are left untouched. Otherwise the speed is lowered to maxSpeed and the
        ''' direction is kept.
        ''' </summary>
        Private Sub ClampVelocity(maxSpeed As Double)
            If Not user.IsRagdoll Then
                If bPlayer AndAlso _stopRequested Then
                    Exit Sub
                End If
                Dim v As Vector3 = user.Velocity
                If v.Length() > maxSpeed Then
                    user.Velocity = GTA.Math.Vector3.Normalize(v) * CSng(maxSpeed)
                End If
            End If
        End Sub

    End Class

End Class
