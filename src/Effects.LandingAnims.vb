' Plays a ped's landing animations as a staged state machine held in _jumpAnimStage, and offers
' timing checks on input timers. Each call of UpdateLandingAnim checks the current stage, then
' starts or inspects an animation and may advance the stage. Every branch ends in
' StopLandingAnims, which resets the stage to 0 and stops the jump animations. shouldWalk reads
' the same stage, so walking is refused while a landing is in progress. The input helpers treat a
' timer as active when it was set less than 200 ms ago.
Imports GTA
Imports GTA.Math
Imports GTA.Native

Partial Public Class PortalScript
    Inherits Script

    Partial Public Class Effects

        ''' <summary>
        ''' _jumpAnimStage 0 means no jump animation. Each branch first waits in stage 1 until its
        ''' animation is playing. It then advances, and it calls StopLandingAnims once the final
        ''' animation is no longer playing. IsHighFall takes precedence over StopOnLanding, and the
        ''' running landing is the fallback.
        ''' </summary>
        Private Sub UpdateLandingAnim()
            If _jumpAnimStage > 0 Then
                If IsHighFall Then
                    If _jumpAnimStage = 1 Then
                        If Not anim_isPlayingPedAnim(user, TokenDecoder.HighFallCheckDict, TokenDecoder.HighFallCheckName, 1) Then
                            ' The play request repeats on each call until the check reports the
                            ' animation playing, and it starts at phase 0.359.
                            anim_playPedAnim(user, TokenDecoder.HighFallPlayDict, TokenDecoder.HighFallPlayName, 10, animFlags.unk2_air, False, 1, 0.359, True)
                        Else
                            _jumpAnimStage = 2
                            ReleaseCharge(-1, 0.2, 0.05, 0.5, 1)
                            ' LastSprintStopTime is reused here as the start time of the slowed
                            ' hold in stage 2.
                            LastSprintStopTime = Now
                        End If
                    ElseIf _jumpAnimStage = 2 Then
                        ' For the first 500 ms of stage 2, each call pins the animation at phase
                        ' 0.389 with speed 0.1, which holds the pose. After that, normal speed is
                        ' restored and stage 3 begins.
                        If Now.Subtract(LastSprintStopTime).TotalMilliseconds < 500 Then
                            anim_setAnimSpeed(user, TokenDecoder.HighFallSlowDict, TokenDecoder.HighFallSlowName, 0.1)
                            anim_setAnimTime(user, TokenDecoder.HighFallTimeDict, TokenDecoder.HighFallTimeName, 0.389)
                        Else
                            anim_setAnimSpeed(user, TokenDecoder.HighFallResumeDict, TokenDecoder.HighFallResumeName, 1)
                            _jumpAnimStage = 3
                        End If
                    ElseIf _jumpAnimStage = 3 Then
                        ' Stage 3 only waits, with end check value 0.487, and the landing ends on
                        ' the first call where that check fails.
                        If Not anim_isPlayingPedAnim(user, TokenDecoder.HighFallEndDict, TokenDecoder.HighFallEndName, 0.487) Then StopLandingAnims()
                    End If
                ElseIf StopOnLanding Then
                    If _jumpAnimStage = 1 Then
                        If Not anim_isPlayingPedAnim(user, TokenDecoder.LandStopCheckDict, TokenDecoder.LandStopCheckName, 1) Then
                            anim_playPedAnim(user, TokenDecoder.LandStopPlayDict, TokenDecoder.LandStopPlayName, 8, animFlags.unk2_air, False, 1, 0, True)
                        Else
                            _jumpAnimStage = 2
                            anim_setAnimSpeed(user, TokenDecoder.LandStopSpeedDict, TokenDecoder.LandStopSpeedName, 1)
                            ' The ground search starts one unit above the ped's position, and the
                            ' landing effects are played at the point it returns.
                            Dim groundPos As Vector3 = getGroundPos(user.Position + Vector3.WorldUp)
                            PlayLandingEffects(groundPos, False)
                        End If
                    ElseIf _jumpAnimStage = 2 Then
                        Dim animTime As Double = anim_getAnimTime(user, TokenDecoder.LandStopTimeDict, TokenDecoder.LandStopTimeName)
                        If Not anim_isPlayingPedAnim(user, TokenDecoder.LandStopEndDict, TokenDecoder.LandStopEndName, 0.487) Then StopLandingAnims()
                    End If
                Else
                    ' The animation names end in a side letter: SprintVariant 1 gives "r", and any
                    ' other value gives "l". For example, the run-landing prefix followed by "r"
                    ' is played for variant 1.
                    Dim side As String = "l"
                    If SprintVariant = 1 Then side = "r"
                    If _jumpAnimStage = 1 Then
                        If Not anim_isPlayingPedAnim(user, TokenDecoder.LandRunCheckDict, TokenDecoder.LandRunCheckPrefix & side, 1) Then
                            anim_playPedAnim(user, TokenDecoder.LandRunPlayDict, TokenDecoder.LandRunPlayPrefix & side, 8, animFlags.unk2_air, False, 1, 0, True)
                        Else
                            _jumpAnimStage = 2
                            anim_setAnimSpeed(user, TokenDecoder.LandRunSpeedDict, TokenDecoder.LandRunSpeedPrefix & side, 1)
                            Dim groundPos As Vector3 = getGroundPos(user.Position + Vector3.WorldUp)
                            PlayLandingEffects(groundPos, False)
                        End If
                    ElseIf _jumpAnimStage = 2 Then
                        Dim animTime As Double = anim_getAnimTime(user, TokenDecoder.LandRunTimeDict, TokenDecoder.LandRunTimePrefix & side)
                        ' This branch uses an end check value of 0.6, where the other two branches
                        ' use 0.487.
                        If Not anim_isPlayingPedAnim(user, TokenDecoder.LandRunEndDict, TokenDecoder.LandRunEndPrefix & side, 0.6) Then StopLandingAnims()
                    End If
                End If
            End If
        End Sub

        Private Sub StopLandingAnims()
            If _jumpAnimStage > 0 Then
                ' _jumpAnimStage is cleared before the stops, and the guard makes repeat calls do
                ' nothing.
                _jumpAnimStage = 0
                anim_stopPedAnim(user, TokenDecoder.JumpStopDict1, TokenDecoder.JumpStopName1, 2)
                anim_stopPedAnim(user, TokenDecoder.JumpStopDict2, TokenDecoder.JumpStopName2, 2)
                anim_stopPedAnim(user, TokenDecoder.JumpStopDict3, TokenDecoder.JumpStopName3, 2)
                anim_stopPedAnim(user, TokenDecoder.JumpStopDict4, TokenDecoder.JumpStopName4, 2)
            End If
        End Sub

        Private Function WasMovingForward() As Boolean
            ' Returns True when timerMoveFwd was set within the last 200 ms, for example 150 ms
            ' ago, and False at 200 ms or more.
            Return Now.Subtract(timerMoveFwd).TotalMilliseconds < 200
        End Function

        Public Sub setRunDir(ByVal psprintDir As Vector3)
            ' While the player is looking behind, the last saved direction is reused and the
            ' incoming direction is ignored.
            If bPlayer AndAlso getLookingBehind(200) Then
                sprintDir = _savedSprintDir
            Else
                sprintDir = psprintDir
                ' Z is zeroed so that sprintDir stays horizontal. Only a horizontal direction is
                ' saved for later reuse.
                sprintDir.Z = 0
                _savedSprintDir = sprintDir
            End If
        End Sub

        Public Function shouldSprint() As Boolean
            Return (Now.Subtract(timerSprinting).TotalMilliseconds < 200)
        End Function

        Public Function shouldWalk() As Boolean
            ' Walking is only possible for the player when WalkMode is nonzero.
            If bPlayer AndAlso WalkMode <> 0 Then
                If Now.Subtract(timerMoveFwd).TotalMilliseconds < 200 OrElse Now.Subtract(timerMoveBwd).TotalMilliseconds < 200 _
                    OrElse Now.Subtract(timerMoveLeft).TotalMilliseconds < 200 OrElse Now.Subtract(timerMoveRight).TotalMilliseconds < 200 Then
                    ' Even with recent movement input, walking is refused while any jump state is
                    ' active: a landing stage, JumpStage, bJumping or a charged jump.
                    If _jumpAnimStage = 0 AndAlso JumpStage = 0 AndAlso Not bJumping AndAlso Not bWasChargingJump Then Return True
                End If
            End If
            Return False
        End Function

        Private Sub EndSprintStopAnim()
            ' The guard makes repeat calls do nothing, and _stopStage is cleared before the
            ' animation is stopped.
            If _stopStage > 0 Then
                _stopStage = 0
                anim_stopPedAnim(user, TokenDecoder.ChargeStopDict, TokenDecoder.ChargeStopName, 2)
            End If
        End Sub

    End Class

End Class
