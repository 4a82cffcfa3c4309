' Fires a charged black hole and runs the time-stone freeze as a staged sequence. ReleaseBlackHole
' sends the active hole to a locked target or to a point off the aimed surface, then keeps it in
' the blackHoles list. freezeTime only sets _freezeStage, and UpdateTimeStone moves that stage
' forward using animation checks, player movement and timers kept in _stateChangedAt. Entering
' stage 4 calls StartFreeze, which stamps _freezeStartedAt and sets Game.TimeScale through
' ApplyTimeScale. Each UpdateTimeStone call takes only one branch of its ElseIf chain, so it
' advances at most one stage per call.
Imports GTA
Imports GTA.Math

Partial Public Class PortalScript
    Inherits Script

    Partial Public Class Effects

        ''' <summary>
        ''' Set only by StartFreeze and read by FreezeJustStarted, so it times the 300 ms ease-in
        ''' after stage 4 begins.
        ''' </summary>
        Dim _freezeStartedAt As Date

        Private Sub ReleaseBlackHole()
            ' Charging is signalled by a nonzero _blackHoleStage, and it is cleared first so a second
            ' call does nothing.
            If _blackHoleStage > 0 Then
                _blackHoleStage = 0
                THelper.anim_stopPedAnim(user, TokenDecoder.ChargeAnimDict, TokenDecoder.ChargeAnimName, 2)

                If _blackHoleSound IsNot Nothing Then
                    _blackHoleSound.stopPlay(True)
                    _blackHoleSound = Nothing
                End If
                Dim dir = attackDir
                Dim sendPos = Me.user.Position + dir * 25
                ' With a live target, the hole takes that target and starts from its position.
                If THelper.Exists(_blackHoleTarget) Then
                    sendPos = _blackHoleTarget.Position
                    If _activeBlackHole IsNot Nothing Then
                        _activeBlackHole.target = _blackHoleTarget
                    End If
                Else

                    ' Without a target, the hole is lifted off the aimed surface by its own size.
                    ' With the default radius of 0.5, a floor hit rises 0.75 up, and a wall hit
                    ' moves 0.55 along targetedGroundDir.
                    sendPos = targetedGroundPos
                    Dim holeRadius As Double = 0.5
                    If _activeBlackHole IsNot Nothing Then
                        holeRadius = _activeBlackHole.getSize()
                    End If
                    If targetedGround_isWall = False Then
                        sendPos += Vector3.WorldUp * CSng(holeRadius) * 1.5F
                    Else
                        sendPos += targetedGroundDir * CSng(holeRadius) * 1.1F
                    End If
                End If

                If _activeBlackHole IsNot Nothing Then
                    _activeBlackHole.sendTo(sendPos)
                    _activeBlackHole.bReleased = True
                    ' The hole stays tracked after release so the cap below can remove the oldest
                    ' one later.
                    blackHoles.Add(_activeBlackHole)
                    ' Only the oldest hole is dropped, and one per release, so the list stays
                    ' within _maxBlackHoles only if it never exceeded it before.
                    If blackHoles.Count > PortalScript._maxBlackHoles Then
                        ' remove() runs before the list entry is dropped, so the oldest hole is
                        ' cleaned up and not just forgotten.
                        blackHoles(0).remove()
                        blackHoles.RemoveAt(0)
                    End If

                    _activeBlackHole = Nothing

                End If
            End If
        End Sub

        ''' <summary>
        ''' The first call starts the sequence at stage 1. Any later call, in any stage, jumps to
        ''' stage 5, the ending sequence.
        ''' </summary>
        Sub freezeTime()
            If _freezeStage = 0 Then
                _freezeStage = 1
            Else
                _freezeStage = 5
            End If
        End Sub
        Private Sub StartFreeze()
            _freezeStartedAt = Now
            ApplyTimeScale()
        End Sub
        Private Function FreezeJustStarted() As Boolean
            Return Now.Subtract(_freezeStartedAt).TotalMilliseconds < 300
        End Function
        ''' <summary>
        ''' For example, within 300 ms of StartFreeze the scale is 0.5. After that it is 0 if
        ''' _isFrozen is set, otherwise 0.2. When _freezeStage is 0 the scale is left as it is.
        ''' </summary>
        Private Sub ApplyTimeScale()
            If _freezeStage > 0 Then
                If FreezeJustStarted() Then
                    Game.TimeScale = 0.5F
                ElseIf PortalScript._isFrozen Then
                    Game.TimeScale = 0.0F
                Else
                    Game.TimeScale = 0.2F
                End If
            End If
        End Sub

        ''' <summary>
        ''' True for stages 4 to 6, but only once the 300 ms ease-in window has passed.
        ''' </summary>
        Function timeFrozen() As Boolean
            Return (_freezeStage > 3 AndAlso Not FreezeJustStarted())
        End Function

        ''' <summary>
        ''' _freezeStage runs the freeze as stages 1 to 6, and 0 means idle.
        ''' </summary>
        Private Sub UpdateTimeStone()
            If _freezeStage > 0 Then
                timeStone.tempSizeCoef = 0.2
                timeStone.StartGlow()
                ' Any of these, or a speed over 2, counts as moving. Movement pushes stages 1, 2,
                ' 3, 5 and 6 forward early.
                Dim moving As Boolean = bJumping OrElse attackInProgress() OrElse shouldSprint() OrElse user.Velocity.Length() > 2
                ' ApplyTimeScale runs here only after the ease-in window. The 0.5 set by
                ' StartFreeze therefore lasts for those first 300 ms.
                If timeFrozen() Then
                    ApplyTimeScale()
                    liftThrown.TimeFactor = 10
                End If
                ' Stage 1 replays the raise animation until its check animation is playing or the
                ' player moves. It then records the time and moves to stage 2.
                If _freezeStage = 1 Then
                    If Not moving AndAlso Not THelper.anim_isPlayingPedAnim(user, TokenDecoder.TimeStoneRaiseCheckDict, TokenDecoder.TimeStoneRaiseCheckName, 1) Then
                        THelper.anim_playPedAnim(user, TokenDecoder.TimeStoneRaiseDict, TokenDecoder.TimeStoneRaiseName, 8, THelper.animFlags.UpperBody Or THelper.animFlags.AllowPlayerControl, False, 1, 0.0464, True)
                    Else
                        _freezeStage = 2
                        _stateChangedAt = Now
                    End If
                ElseIf _freezeStage = 2 Then
                    ' Stage 2 ends on movement, when the hold check stops playing at that phase,
                    ' or after 1000 ms. The hold animation is then slowed to 0.01 to keep the pose
                    ' while the sound and flash fire.
                    If moving OrElse Not THelper.anim_isPlayingPedAnim(user, TokenDecoder.TimeStoneHoldCheckDict, TokenDecoder.TimeStoneHoldCheckName, 0.314) OrElse Now.Subtract(_stateChangedAt).TotalMilliseconds > 1000 Then
                        THelper.anim_setAnimSpeed(user, TokenDecoder.TimeStoneHoldDict, TokenDecoder.TimeStoneHoldName, 0.01)
                        THelper.play3DSound(PortalScript._resourcesPath & TokenDecoder.TimeStoneSound & PortalScript._soundSuffix, user, False, 1, 150, False, False)
                        ' The flash is placed half a metre ahead of the left hand and has zero
                        ' push force and zero radius.
                        Dim flash As New TEnergyExplosion(user.GetBoneCoord(Bone.IK_L_Hand) + THelper.RotationToDirection(user.Rotation) * 0.5F, Me, timeStone.fxColor)
                        flash.pushForce = 0
                        flash.fxforce = 5
                        flash.fxAlphaCoef = 0.00251
                        flash.fxLightAlphaCoef = 0.25
                        flash.radius = 0
                        ' The timecycle is applied only when a name is set and the strength is
                        ' positive. Stage 4 checks the same condition.
                        If PortalScript._timeFreezeTimecycle <> "" AndAlso PortalScript._timeFreezeStrength > 0 Then
                            THelper.changeTimeCycle(PortalScript._timeFreezeTimecycle, PortalScript._timeFreezeStrength)
                        End If
                        _stateChangedAt = Now
                        _freezeStage = 3
                    End If
                ElseIf _freezeStage = 3 Then
                    ' Stage 3 waits 300 ms, or for movement, before it resumes the release
                    ' animation and starts the freeze.
                    If moving OrElse Now.Subtract(_stateChangedAt).TotalMilliseconds > 300 Then
                        THelper.anim_setAnimSpeed(user, TokenDecoder.TimeStoneReleaseDict, TokenDecoder.TimeStoneReleaseName, 1)
                        StopAnimations()
                        _freezeStage = 4
                        StartFreeze()
                    End If
                ElseIf _freezeStage = 4 Then
                    ' While stage 4 lasts, the timecycle is applied again every second. Stage 4
                    ' ends only when freezeTime is called again.
                    If Now.Subtract(_stateChangedAt).TotalMilliseconds > 1000 AndAlso PortalScript._timeFreezeTimecycle <> "" AndAlso PortalScript._timeFreezeStrength > 0 Then
                        _stateChangedAt = Now
                        THelper.changeTimeCycle(PortalScript._timeFreezeTimecycle, PortalScript._timeFreezeStrength)
                    End If
                ElseIf _freezeStage = 5 Then
                    ' Stage 5 follows the same pattern as stage 1, but uses the end animation.
                    If Not moving AndAlso Not THelper.anim_isPlayingPedAnim(user, TokenDecoder.TimeStoneEndCheckDict, TokenDecoder.TimeStoneEndCheckName, 1) Then
                        THelper.anim_playPedAnim(user, TokenDecoder.TimeStoneEndDict, TokenDecoder.TimeStoneEndName, 8, THelper.animFlags.UpperBody Or THelper.animFlags.AllowPlayerControl, False, 1, 0, True)
                    Else
                        _freezeStage = 6
                        THelper.anim_setAnimSpeed(user, TokenDecoder.TimeStoneEndSpeedDict, TokenDecoder.TimeStoneEndSpeedName, 1)
                    End If
                ElseIf _freezeStage = 6 Then
                    ' The freeze ends as soon as the player moves or the end pose stops playing
                    ' at that phase.
                    If moving OrElse Not THelper.anim_isPlayingPedAnim(user, TokenDecoder.TimeStoneFinishCheckDict, TokenDecoder.TimeStoneFinishCheckName, 0.0323582084476948) Then
                        EndTimeFreeze()
                    End If
                End If
            End If
        End Sub

    End Class

End Class
