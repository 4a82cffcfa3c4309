' Runs a staged meteor-rain cast inside the partial Effects class. UpdateMeteorRain is meant to be
' called repeatedly: ShootState moves from 1 to 6 only when a timer or animation check passes, and
' along the way it poses the user, plays sounds and arms a series of meteor props fired at least
' 250 ms apart. Every call also ticks each active effect and removes any effect that throws.
' FinishMeteorRain ends the sequence by resetting ShootState to 0 and stopping two animations.
Imports GTA
Imports GTA.Math
Imports GTA.Native
Imports THelper

Partial Public Class PortalScript
    Inherits Script

    Partial Public Class Effects
        ''' <summary>
        ''' Start time of the current timed state (2, 3 and 6), reset on entry to each.
        ''' </summary>
        Dim _stateTimer As DateTime
        ''' <summary>
        ''' Charge sound started in state 1 and stopped in state 5, where any exception from
        ''' stopPlay is ignored.
        ''' </summary>
        Dim _snapBeginSound As THelper.T3DSoundPlayer
        Dim _burstActive As Boolean
        ''' <summary>
        ''' State 4 sets this one second in the past, so the first burst fires on its first check
        ''' instead of 250 ms later.
        ''' </summary>
        Dim _lastBurstTime As DateTime
        Dim _burstsRemaining As Byte

        Private Sub UpdateMeteorRain()
            Dim dir = attackDir
            If ShootState > 0 Then
                If Exists(currentTarget) Then
                    ' Aim follows the current target while it exists; otherwise it stays
                    ' attackDir.
                    dir = (currentTarget.Position - user.Position).Normalized
                End If
                ' Before state 4 the heading is offset by 15. From state 4 on, the user faces a
                ' point 50 units along dir.
                If ShootState < 4 Then
                    Dim head = directionToHeading(dir)
                    head += 15
                    user.Heading = head
                Else
                    Dim facePoint = user.Position + dir * 50
                    pointUserToCoord(facePoint)

                End If

                spaceStone.tempSizeCoef = 0.2
                spaceStone.StartGlow()
                powerStone.tempSizeCoef = 0.2
                powerStone.StartGlow()
                If ShootState = 1 Then
                    ' State 1 waits until the selfie animation reports playing, then freezes it
                    ' near time 0.4111 at speed 0.01 and starts the charge sound.
                    If Not anim_isPlayingPedAnim(user, "ik_take_selfie", "selfie_exit_front", 1) Then
                        anim_playPedAnim(user, "ik_take_selfie", "selfie_exit_front", 3, animFlags.unk2_air, False, 1, 0.4111, True)
                    Else
                        anim_setAnimSpeed(user, "ik_take_selfie", "selfie_exit_front", 0.01)
                        anim_setAnimTime(user, "ik_take_selfie", "selfie_exit_front", 0.4111)
                        _snapBeginSound = play3DSound(_resourcesPath & "_snap_begin" & _soundSuffix, user, False, 1, 150, False, False)

                        ShootState = 2

                        _stateTimer = Now
                    End If
                ElseIf ShootState = 2 Then
                    anim_setAnimSpeed(user, "ik_take_selfie", "selfie_exit_front", 0.01)
                    ' Adding a random amount in [0, 0.005) to the frozen time makes the held pose
                    ' jitter slightly.
                    anim_setAnimTime(user, "ik_take_selfie", "selfie_exit_front", 0.4111 + _random.NextDouble * 0.005)

                    Dim elapsedMs = Now.Subtract(_stateTimer).TotalMilliseconds
                    ' Example with _chargeDurationMs = 2000: aiming at 500 ms leads to state 3
                    ' with special mode off, and waiting past 3000 ms turns special mode on. If
                    ' both conditions hold, special mode is on.
                    If elapsedMs > _chargeDurationMs + 1000 OrElse (_isAiming AndAlso elapsedMs > 300) Then
                        ShootState = 3
                        play3DSound(_resourcesPath & "_snap_end" & _soundSuffix, user, False, 1, 150, False, False)
                        _specialModeActive = elapsedMs > _chargeDurationMs + 1000
                        _stateTimer = Now
                    End If
                ElseIf ShootState = 3 Then
                    Dim elapsedMs = Now.Subtract(_stateTimer).TotalMilliseconds
                    ' For the first 250 ms the pose stays frozen with wider jitter. After that the
                    ' selfie animation resumes and furious_f starts, and state 4 follows once
                    ' furious_f reports playing.
                    If elapsedMs > 250 Then
                        anim_setAnimSpeed(user, "ik_take_selfie", "selfie_exit_front", 1)
                        If Not anim_isPlayingPedAnim(user, "fra_0_int-27", "furious_f", 1) Then
                            anim_playPedAnim(user, "fra_0_int-27", "furious_f", 8, animFlags.unk2_air, False, 1, 0.2898, True)
                        Else
                            ShootState = 4
                        End If

                    Else
                        anim_setAnimSpeed(user, "ik_take_selfie", "selfie_exit_front", 0.01)

                        anim_setAnimTime(user, "ik_take_selfie", "selfie_exit_front", 0.4111 + _random.NextDouble * 0.01)
                    End If

                ElseIf ShootState = 4 Then
                    _burstActive = True
                    With Me
                        ._lastBurstTime = Now.Subtract(New TimeSpan(0, 0, 1))
                    End With
                    ' With _specialForceCoef 0.5 this gives Floor(3.5) = 3 bursts. CByte throws if the
                    ' product falls outside 0 to 255.
                    _burstsRemaining = CByte(System.Math.Floor(7.0 * _specialForceCoef))
                    ShootState = 5
                ElseIf ShootState = 5 Then
                    ' Once furious_f stops reporting playing at 0.3818, it is pinned at that time
                    ' and slowed down, and state 6 begins.
                    If Not anim_isPlayingPedAnim(user, "fra_0_int-27", "furious_f", 0.3818) Then
                        ShootState = 6
                        anim_setAnimSpeed(user, "fra_0_int-27", "furious_f", 0.1)
                        anim_setAnimTime(user, "fra_0_int-27", "furious_f", 0.3818)
                        Try
                            _snapBeginSound.stopPlay(True)
                        Catch
                        End Try

                        _stateTimer = Now

                    End If
                ElseIf ShootState = 6 Then
                    Dim elapsedMs = Now.Subtract(_stateTimer).TotalMilliseconds
                    ' State 6 slows the pose from 0.1 to 0.05 after 300 ms and ends the sequence
                    ' after 650 ms.
                    If elapsedMs > 650 Then
                        FinishMeteorRain()
                    ElseIf elapsedMs > 300 Then
                        anim_setAnimSpeed(user, "fra_0_int-27", "furious_f", 0.05)
                    Else
                        anim_setAnimSpeed(user, "fra_0_int-27", "furious_f", 0.1)

                    End If

                End If

            End If

            Dim restart = False
            ' The loop runs backward so that RemoveAt does not shift entries that have not been
            ' visited yet.
            For x = _activeEffects.Count - 1 To 0 Step -1

                Try
                    Dim current = _activeEffects(x)
                    current.Tick()
                Catch ex As Exception
                    _activeEffects(x).detonate()
                    _activeEffects(x).remove()
                    _activeEffects.RemoveAt(x)
                    ' Only this message leads to a respawn, and there is at most one per call
                    ' however many effects failed.
                    If ex.Message = unstableIssueText Then
                        restart = True
                    End If
                End Try


            Next
            If restart Then
                SpawnMeteorProp(False)
            End If
            If _burstActive Then
                If _burstsRemaining > 0 Then
                    If Now.Subtract(_lastBurstTime).TotalMilliseconds > 250 Then
                        _lastBurstTime = Now
                        SpawnMeteorProp(False)

                        ' In special mode a single prop is fired and the count is then zeroed.
                        ' Otherwise each burst decrements the count and clears _lastTarget.
                        If _specialModeActive Then
                            _burstsRemaining = 0
                        Else
                            _burstsRemaining -= 1
                            _lastTarget = Nothing
                        End If

                    End If


                Else


                    _burstActive = False

                End If
            End If


        End Sub
        Private Sub FinishMeteorRain()
            ' The guard means a call while no sequence is running does nothing.
            If ShootState > 0 Then
                ShootState = 0
                anim_stopPedAnim(user, TokenDecoder.FinishAnimDictA, TokenDecoder.FinishAnimNameA, 2)
                anim_stopPedAnim(user, TokenDecoder.FinishAnimDictB, TokenDecoder.FinishAnimNameB, 2)
            End If
        End Sub
    End Class
End Class
