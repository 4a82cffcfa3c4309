' Moves the wearer and its grabs toward the current target. sprintToTarget runs once a frame: it
' faces the target, keeps a looping run animation, follows the ground height ahead, and ramps the
' speed. After 2 s it calls stopSprintToTarget, which resets speed and timing for the next sprint.
' The grab members step grabEntWithMind_step from 0 to 1 and then to 3, and thrownEnt throws
' either through that grab or through liftThrown. UpdateGrabPose holds an air pose while a grab is
' in steps 1–2.
Imports GTA
Imports GTA.Math

Partial Public Class PortalScript
    Inherits Script

    Partial Public Class Effects

        Private Sub PlaySprintAnim()
            ' Starts the loop only when it is not already playing; otherwise it just restores
            ' normal playback speed.
            If Not THelper.anim_isPlayingPedAnim(user, _animDict, _animName2, 1.0) Then
                THelper.anim_playPedAnim(user, _animDict, _animName2, 8.0, THelper.animFlags.repeat, False, 1.0, 0.0, True)
                _isAnimPlaying = True
            Else
                THelper.anim_setAnimSpeed(user, _animDict, _animName2, 1.0)
            End If
        End Sub

        Public Sub stopSprintToTarget()
            ' Guarded by _isAnimPlaying, so a repeated call does nothing. Rearming
            ' _sprintJustStarted makes the next sprint restart its 2 s clock at speed 15.
            If _isAnimPlaying Then
                _isAnimPlaying = False
                THelper.anim_stopPedAnim(user, _animDict, _animName2, 2.0)
                _sprintSpeed = 15.0
                _sprintJustStarted = True
                ClampVelocity(8.0)
            End If
        End Sub

        Public Function sprintToTarget(pTargetPos As Vector3) As Boolean
            ' Refuses without touching the timer, so a blocked sprint does not use up its 2 s.
            If (IsAttackPending OrElse bJumping) Then Return False
            If _sprintJustStarted Then
                _sprintJustStarted = False
                _sprintStartTime = Now
            End If

            Dim Elapsed As TimeSpan = Now.Subtract(_sprintStartTime)
            If Elapsed.TotalMilliseconds > 2000 Then
                stopSprintToTarget()
                Return False
            End If

            Dim targetDir = Vector3.Normalize(pTargetPos - user.Position)
            FaceDirection(targetDir)

            PlaySprintAnim()

            Dim moveDir = targetDir

            ' Casts against the map only, from the user to a point 2 m ahead and 3 m down.
            Dim raycastHit = World.Raycast(user.Position, user.GetOffsetInWorldCoords(Vector3.RelativeFront * 2) + Vector3.WorldDown * 3, IntersectOptions.Map)
            If (raycastHit.DitHitAnything AndAlso Not user.IsRagdoll) Then
                ' The vertical part becomes the ground ahead minus a point 0.9 m below the user;
                ' the direction is not renormalised. User Z 10 and hit Z 9.5 give +0.4.
                moveDir.Z = CSng((user.Position.Z - 0.9 - raycastHit.HitCoords.Z) * -1.0)
            End If
            ' _smoothedZ persists across frames and moves 10% toward the new value each call,
            ' which damps jumps in terrain height.
            _smoothedZ += (moveDir.Z - _smoothedZ) * 0.1
            moveDir.Z = CSng(_smoothedZ)

            'add speed
            Dim speed = _sprintSpeed

            ' sprintTempSpeed is a one-shot override, cleared once used; the ramped speed keeps
            ' growing underneath.
            If sprintTempSpeed <> 0 Then
                speed = sprintTempSpeed
                sprintTempSpeed = 0.0
            End If

            SetEntityVelocity(user, moveDir * CSng(speed), 1.0)

            ' Rising 0.4 per call from 15, it passes 60 after 113 calls and stops growing.
            If _sprintSpeed < 60 Then _sprintSpeed += 0.4
            Return True
        End Function

        Public Sub thrownEnt()
            If grabEntWithMind_step > 0 Then
                StartGrabThrow()
            Else
                ' Aims 50 m along attackDir unless a target exists, in which case it aims at the
                ' target.
                Dim pEndPos As Vector3 = user.Position + attackDir * 50
                If THelper.Exists(currentTarget) Then pEndPos = currentTarget.Position
                PlayEffortSound(False)
                ' The strength is at least 0.75. A damage coefficient of 1 gives 2, which
                ' liftThrown turns into a speed of 100 × objTossSpeed.
                liftThrown.detachAndApplyVelocity(pEndPos, System.Math.Max(0.75, 2 * _baseDamageCoef))
            End If
        End Sub

        Public Sub startJumpAttackTarget()
            Dim distance As Double = (currentTarget.Position.DistanceTo(user.Position))
            If (distance > 0) Then
                JumpToTarget()
            End If
        End Sub

        Private Function HasGrabbedProp() As Boolean
            Return THelper.Exists(_heldPole)
        End Function

        Public Sub startgrabEntWithMind()

            ' Only starts from step 0. The target is moved out of currentTarget even if it no
            ' longer exists; the step advances only when it does.
            If grabEntWithMind_step = 0 Then
                grabEntWithMindTarget = currentTarget
                currentTarget = Nothing

                If THelper.Exists(grabEntWithMindTarget) Then
                    grabEntWithMind_step = 1
                End If
            End If

        End Sub

        Private Sub StartGrabThrow()
            ' Only steps 1 and 2 advance to 3; step 0 and later steps are left alone.
            If grabEntWithMind_step > 0 AndAlso grabEntWithMind_step < 3 Then
                grabEntWithMind_step = 3
            End If
        End Sub

        Private Sub UpdateGrabPose()
            If grabEntWithMind_step > 2 OrElse Not _animStopPending Then

            Else
                ' The pose is only applied while the wearer is idle: not sprinting, walking,
                ' charging or in a jump, and not attacking.
                If Not (shouldSprint() OrElse shouldWalk() OrElse bWasChargingJump OrElse bJumping OrElse attackInProgress()) Then
                    If Not THelper.anim_isPlayingPedAnim(user, TokenDecoder.AirAnimDict1, TokenDecoder.AirAnimName1, 1.0) Then

                        THelper.anim_playPedAnim(user, TokenDecoder.AirAnimDict2, TokenDecoder.AirAnimName2, 8.0, THelper.animFlags.unk2_air, False, 1.0, 0.01, True)
                    Else
                        ' Once the air animation is running, this nearly stops its playback and
                        ' sets its time to 0.1275, holding that point.
                        If Not THelper.anim_isPlayingPedAnim(user, TokenDecoder.AirAnimDict3, TokenDecoder.AirAnimName3, 0.1275) Then
                            THelper.anim_setAnimSpeed(user, TokenDecoder.AirAnimDict4, TokenDecoder.AirAnimName4, 0.01)
                            THelper.anim_setAnimTime(user, TokenDecoder.AirAnimDict5, TokenDecoder.AirAnimName5, 0.1275)
                        End If
                    End If

                End If

            End If
        End Sub

    End Class
End Class
