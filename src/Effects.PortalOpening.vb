' Runs a staged portal-opening sequence each tick, then ticks the live portals and explosions.
' TickAll advances the state machine held in _stage before ticking either list, and it walks both
' lists from the end so that removing an entry does not skip the next one. Stages 1 to 5 do the
' following in order: wait for the aiming animation, freeze the arm pose and spawn trail effects,
' steer the trails at the hand, open the portal, release the pose and drop the trails, then reset
' through CancelPortalOpening. _instantPortal and _hotkeysEnabled shorten or skip the waits.
Imports System.Drawing
Imports GTA
Imports GTA.Math
Imports GTA.Native
Imports System.Windows.Forms

Partial Public Class PortalScript
    Inherits Script

    Partial Public Class Effects

#Region "Methods"
        Private Sub TickAll()
            UpdatePortalOpening()

            For b As Integer = portalsList.Count - 1 To 0 Step -1
                Try
                    portalsList(b).tick()
                    ' Throwing sends a removed portal down the same catch path as a portal whose
                    ' tick failed, so both are dropped from the list.
                    If portalsList(b).bRemoved Then Throw New Exception(TokenDecoder.PortalRemovedMessage)
                Catch ex As Exception
                    portalsList.RemoveAt(b)
                End Try
            Next

            ' Explosions are dropped only when their tick throws.
            For e As Integer = _explosions.Count - 1 To 0 Step -1
                Try
                    _explosions(e).tick()
                Catch ex As Exception
                    _explosions.RemoveAt(e)
                End Try
            Next
        End Sub

        Private Sub UpdatePortalOpening()
            ' A stage of 0 means idle, so nothing here runs until a caller sets _stage.
            If (_stage > 0) Then
                _glowColor = Color.Purple
                If _instantPortal Then spaceStone.StartGlow()
                If (_stage = 1) Then
                    ' The shoot-low animation is requested again on every tick until the aim-low
                    ' animation is reported playing. An instant portal skips this wait entirely.
                    If Not (_instantPortal OrElse THelper.anim_isPlayingPedAnim(user, TokenDecoder.AimLowAnimDict, TokenDecoder.AimLowAnimName, 1.0)) Then
                        THelper.anim_playPedAnim(user, TokenDecoder.ShootLowAnimDict, TokenDecoder.ShootLowAnimName, 8.0, THelper.animFlags.unk2_air, False, 1.0, 0.0464, True)
                    Else
                        _stage = 2 'fast forward to next stage
                        _currentPortal.startOpenFX()
                        ' Hotkeys always use the second alternate sound. Otherwise an instant
                        ' portal uses the first alternate sound and a normal opening uses the
                        ' default sound.
                        If Not _hotkeysEnabled Then
                            If Not _instantPortal Then
                                THelper.play3DSound(_resourcesPath & TokenDecoder.OpenFxSound & _soundSuffix, user, False, 1.0, 150.0, False, False)
                            Else
                                THelper.play3DSound(_resourcesPath & TokenDecoder.OpenFxSoundAlt & _soundSuffix, user, False, 1.0, 150.0, False, False)
                            End If
                        Else
                            THelper.play3DSound(_resourcesPath & TokenDecoder.OpenFxSoundAlt2 & _soundSuffix, user, False, 1.0, 150.0, False, False)
                        End If
                    End If
                Else
                    If (_stage = 2) Then
                        spaceStone.StartGlow()
                        ' The sequence moves on once the arm-raise check at 0.314 no longer holds,
                        ' or at once for an instant portal. The near-zero speed and the fixed time
                        ' then hold the arm at that pose.
                        If Not (Not _instantPortal AndAlso THelper.anim_isPlayingPedAnim(user, TokenDecoder.ArmRaiseAnimDict, TokenDecoder.ArmRaiseAnimName, 0.314)) Then
                            _stage = 3
                            THelper.anim_setAnimSpeed(user, TokenDecoder.ArmRaiseSpeedAnimDict, TokenDecoder.ArmRaiseSpeedAnimName, 0.01)
                            THelper.anim_setAnimTime(user, TokenDecoder.ArmRaiseTimeAnimDict, TokenDecoder.ArmRaiseTimeAnimName, 0.314)
                            Dim handPos As Vector3 = user.GetBoneCoord(Bone.IK_L_Hand, getHandOffset())
                            ' Points from the left hand toward a spot 0.35 times the portal size
                            ' coefficient above the portal's start position.
                            Dim trailDir As Vector3 = Vector3.Normalize(_portalIniPos + Vector3.WorldUp * 0.35F * CSng(_currentPortal.getSizeCoef()) - handPos)
                            ' The loop runs for linedist values 0.1, 0.5, 0.9 and 1.3, which gives
                            ' four effects. They sit at 0.15, 0.75, 1.35 and 1.95 along the
                            ' direction, with scales 0.25, 0.5, 0.9 and 1.3.
                            For linedist As Double = 0.1 To 1.4 Step 0.4
                                _portalTrailFx.Add(THelper.ptfx_startOnEntity(THelper.ptfxPropAux, TokenDecoder.TrailFxAsset, TokenDecoder.TrailFxName, THelper.ptfxPropAuxGetOffset(handPos + trailDir * CSng(linedist) * 1.5F), New Vector3(-90.0F, 0.0F, 0.0F), System.Math.Max(0.25, linedist), 1.0, False))
                                THelper.ptfx_setColorValues(_portalTrailFx(_portalTrailFx.Count - 1), 0, 0, 0)
                            Next
                            ' This timestamp is not reset when stage 4 begins, so the timeouts in
                            ' stages 3 and 4 are both measured from this moment.
                            _portalStageTime = Now
                        End If
                    ElseIf (_stage = 3) Then
                        spaceStone.StartGlow()
                        Dim handPos As Vector3 = user.GetBoneCoord(Bone.IK_L_Hand, getHandOffset())
                        Dim trailDir As Vector3 = Vector3.Normalize(_portalIniPos + Vector3.WorldUp * 0.35F * CSng(_currentPortal.getSizeCoef()) - handPos)
                        Dim linedist As Double = 0.1
                        ' The same spacing is rebuilt in list order, so each trail keeps its place
                        ' on the line while the hand moves.
                        For Each p In _portalTrailFx
                            THelper.ptfx_setOffset(p, THelper.ptfxPropAuxGetOffset(handPos + trailDir * CSng(linedist) * 1.5F), New Vector3(-90.0F, 0.0F, 0.0F))
                            linedist += 0.4
                        Next
                        Dim diffMil As Double = Now.Subtract(_portalStageTime).TotalMilliseconds
                        ' Without the instant or hotkey shortcuts, the portal opens once more than
                        ' 1000 ms have passed since the arm was frozen.
                        If (_instantPortal OrElse diffMil > 1000 OrElse _hotkeysEnabled) Then
                            _stage = 4
                            THelper.ptfx_triggerOnEntity(THelper.ptfxPropAux, TokenDecoder.CoreGlowFxAsset, TokenDecoder.CoreGlowFxName, THelper.ptfxPropAuxGetOffset(_portalIniPos + Vector3.WorldUp * 0.35F * CSng(_currentPortal.getSizeCoef())), New Vector3(0.0F, 0.0F, 0.0F), 35.0, 1.0)
                            _currentPortal.open()
                            ' Only an instant portal opened by the player teleports right away and
                            ' clears the player's tasks.
                            If (_instantPortal AndAlso bPlayer) Then
                                Dim destCoord As Vector3
                                _currentPortal.teleportToDest(user, destCoord, destCoord)
                                HandleJumpLanding()
                                user.Task.ClearAllImmediately()
                                ' Free aim is locked only when no ground smash is running, the
                                ' user is not airborne, and the portal has no targeted entity.
                                If Not (groundSmashAttackInProgress() OrElse THelper.isEntInAir(user, 4.0, IntersectOptions.Everything, 0.5) OrElse THelper.Exists(_currentPortal.targetedEnt)) Then
                                    lockPlayerFreeAim(True)
                                End If
                            End If
                        End If
                    Else
                        If (_stage = 4) Then
                            Dim diffMil As Double = Now.Subtract(_portalStageTime).TotalMilliseconds
                            ' AndAlso binds tighter than OrElse, so the 500 ms limit applies only
                            ' with hotkeys. Example: a normal opening leaves stage 4 after 1500 ms
                            ' from the freeze, which is about 500 ms after the portal opened.
                            If (_instantPortal OrElse diffMil > 1500 OrElse _hotkeysEnabled AndAlso diffMil > 500) Then
                                _stage = 5
                                ' Sets the animation to time 0.5544 at normal speed, which undoes
                                ' the stage-2 freeze so the animation can finish.
                                THelper.anim_setAnimTime(user, TokenDecoder.AirToGroundTimeAnimDict, TokenDecoder.AirToGroundTimeAnimName, 0.5544)
                                THelper.anim_setAnimSpeed(user, TokenDecoder.AirToGroundSpeedAnimDict, TokenDecoder.AirToGroundSpeedAnimName, 1.0)
                                RemoveTrailEffects()
                            End If
                        Else
                            If (_stage = 5) Then
                                ' The sequence ends when the aim-easing check at 0.8264 fails, or
                                ' at once for an instant portal.
                                If Not (Not _instantPortal AndAlso THelper.anim_isPlayingPedAnim(user, TokenDecoder.AimEasingAnimDict, TokenDecoder.AimEasingAnimName, 0.8264)) Then
                                    CancelPortalOpening()
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        End Sub

        Private Sub RemoveTrailEffects()
            For Each p In _portalTrailFx
                THelper.ptfx_remove(p, False)
            Next
            ' Clearing keeps a later RemoveTrailEffects from removing the same handles again.
            _portalTrailFx.Clear()
        End Sub

        Private Sub CancelPortalOpening()
            ' The guard makes this call do nothing when idle, so it can be called at any time.
            If _stage > 0 Then
                _stage = 0
                THelper.anim_stopPedAnim(user,
                                 TokenDecoder.StopAnimDict, TokenDecoder.StopAnimName, 2.0)
                RemoveTrailEffects()
            End If
        End Sub
#End Region

    End Class

End Class
