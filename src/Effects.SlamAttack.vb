' Runs a ground-slam jump attack as a state machine held in AttackState: 0 idle, 1 airborne, 2
' impact hold, 3 recovery. BeginJumpAttack arms it only when no other attack is running, stores a
' ground point under the user and clears the user's tasks. UpdateJumpAttack must then be called
' repeatedly to pull the user toward that point, fire the impact effects once, hold the pose and
' finish through EndJumpAttack. HandleJumpLanding separately clears the ordinary jump flags,
' animations and camera effects.
Imports GTA
Imports GTA.Math
Imports GTA.Native

Partial Public Class PortalScript
    Inherits Script
    Partial Public Class Effects

        Private _recoveryTime As Short
        ''' <summary>
        ''' Lets BeginJumpAttack start after the 200 ms window has passed; it is cleared both when
        ''' an attack starts and on landing.
        ''' </summary>
        Private _jumpQueued As Boolean

        Private Sub HandleJumpLanding()
            If bJumping Then
                bJumping = False
                JumpStage = 0
                If THelper.anim_isPlayingPedAnim(user, TokenDecoder.JumpDict1, TokenDecoder.JumpClip1, 1) Then THelper.anim_stopPedAnim(user, TokenDecoder.JumpDict2, TokenDecoder.JumpClip2, 2.0)
                StopAnims()
                Disable_controls(20)
                ' Adds one unit of downward speed so the user settles instead of hovering after
                ' the jump ends.
                user.Velocity = user.Velocity + Vector3.WorldDown * 1.0F
                ' While an attack is pending the camera stays active, so the attack keeps control
                ' of it.
                If Not IsAttackPending Then THelper.deactivateCam()
                TargetEntity = Nothing
                TargetPosition = Vector3.Zero
                If bPlayer AndAlso Not CameraShakeDone Then THelper.stopShakePlayerCam()
                CameraShakeDone = True
                _jumpQueued = False
            End If
        End Sub

        Public Sub jumpAttack_load_disabled()
            'Save time
            If bJumping OrElse IsAttackPending Then
                ' This refreshes the 200 ms launch window that BeginJumpAttack checks.
                _lastJumpTime = Now
            End If
        End Sub

        Private Function HasJustLaunched() As Boolean
            Return Now.Subtract(_lastJumpTime).TotalMilliseconds < 200
        End Function

        Private Sub BeginJumpAttack()
            If Not attackInProgress() Then
                ' A jump 150 ms ago starts the attack; at 250 ms it starts only if queued.
                ' Requiring AttackState 0 prevents a restart mid-slam.
                If (GetElapsedMilliseconds(_lastJumpTime) < 200 OrElse _jumpQueued) AndAlso AttackState = 0 Then
                    AttackState = 1
                    ' Starting phase for the airborne animation below; after that it is read back
                    ' from the playing clip.
                    _animationTime = 0.31
                    _jumpQueued = False
                    user.Task.ClearAllImmediately()
                    ' Probes from one unit above the user so the ground search starts above the
                    ' feet.
                    _groundTarget = THelper.getGroundPos(user.Position + Vector3.WorldUp)
                End If
            End If
        End Sub

        Private Sub UpdateJumpAttack()
            Dim shockWaveScale As Double
            Dim holdMs As Short
            If AttackState > 0 Then
                ' When IsUserFree returns False, everything is reset before any animation or
                ' velocity is applied.
                If Not IsUserFree(False, False, False, False) Then
                    EndJumpAttack()
                    Return
                End If

                'Jumping
                If Not THelper.anim_isPlayingPedAnim(user, TokenDecoder.JumpDict3, TokenDecoder.JumpClip3, 1) Then
                    THelper.anim_playPedAnim(user, TokenDecoder.JumpDict4, TokenDecoder.JumpClip4, 8, THelper.animFlags.unk2_air, False, 1, _animationTime, True)
                Else
                    _animationTime = THelper.anim_getAnimTime(user, TokenDecoder.JumpDict5, TokenDecoder.JumpClip5)
                End If
                'Jump direction
                SetEntityVelocity(user, (_groundTarget - user.Position) * 10.0F, 1)

                If AttackState = 1 Then
                    If Not THelper.anim_isPlayingPedAnim(user, TokenDecoder.JumpDict6, TokenDecoder.SlamClip1, 1) Then
                        THelper.anim_playPedAnim(user, TokenDecoder.JumpDict7, TokenDecoder.SlamClip2, 8, THelper.animFlags.normal, False, 1, 0.31, True)
                    Else
                        AttackState = 2
                        ' Random.Next excludes its upper bound, so the suffix is 1, 2 or 3.
                        THelper.play3DSound(PortalScript._resourcesPath & TokenDecoder.SlamSoundPrefix & CStr(PortalScript._random.Next(1, 4)) & "" & PortalScript._soundSuffix, user, False, 0.8, 150, False, False)
                        lockPlayerFreeAim(False)
                        shockWaveScale = 1
                        If IsLongThrow Then shockWaveScale = 3
                        ' Charge is _smoothedSpeed / 125 clamped to 0.1..1: a speed of 50 gives
                        ' 0.4, 5 gives 0.1 and 200 gives 1. A long throw triples the shockwave, so
                        ' 0.4 becomes 1.2.
                        _chargeLevel2 = System.Math.Max(0.1, System.Math.Min(1, _smoothedSpeed / 125))
                        ReleaseCharge(-1, 1, 1, 1, 1)
                        startShockWaveFX(_chargeLevel2 * shockWaveScale, THelper.getGroundPos(user.Position) + Vector3.WorldUp * 0.2F, 0.8, False)
                        If IsLongThrow Then _recoveryTime = 1500
                        _impactTime = Now
                    End If
                ElseIf AttackState = 2 Then
                    holdMs = 500
                    If IsLongThrow Then holdMs = 1100
                    ' Freezes the clip at 0.41 for 500 ms, or 1100 ms on a long throw, before
                    ' recovery begins.
                    If GetElapsedMilliseconds(_impactTime) < holdMs Then
                        THelper.anim_setAnimTime(user, TokenDecoder.JumpDict8, TokenDecoder.SlamClip3, 0.41)
                    Else
                        'Next step
                        AttackState = 3
                        THelper.anim_setAnimSpeed(user, TokenDecoder.JumpDict9, TokenDecoder.SlamClip4, 1)
                    End If
                ElseIf AttackState = 3 Then
                    'End of jump
                    If Not THelper.anim_isPlayingPedAnim(user, TokenDecoder.JumpDict10, TokenDecoder.LandClip1, 0.47) Then EndJumpAttack()
                End If
            End If
        End Sub

    End Class

End Class
