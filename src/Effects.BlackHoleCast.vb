' Drives several power effects for the user ped: ending a soul drain, recruiting peds, slow
' motion, stone glows and a staged black-hole cast. blackHoleCreate only arms the cast by setting
' _blackHoleStage to 1 and recording the target and start time. Each UpdateBlackHoles call then
' ticks every hole in blackHoles, pulls nearby pairs together and merges them. It then advances
' the cast stage by stage: intro animation, spawning _activeBlackHole at the hand, growing it, and
' handing it to ReleaseBlackHole.
Imports GTA
Imports System.Windows.Forms
Imports GTA.Math
Imports System.Media
Imports NAudio
Imports NAudio.Wave
Imports GTA.Native

Partial Public Class PortalScript
    Inherits Script

    Partial Public Class Effects
        Private Sub StopSoulDrain()
            ' Setting _soulStage back to zero first makes repeat calls do nothing. The sound is
            ' cleared to Nothing so a later drain cannot stop a sound that has already ended.
            If _soulStage > 0 Then
                _soulStage = 0
                THelper.anim_stopPedAnim(user, TokenDecoder.StopChargeAnimDict, TokenDecoder.StopChargeAnimName, 2)
                If THelper.Exists(_soulVictim) Then
                    THelper.anim_stopPedAnim(_soulVictim, TokenDecoder.StopHeldAnimDict, TokenDecoder.StopHeldAnimName, 2)
                End If
                If (Not (_soulSound Is Nothing)) Then
                    _soulSound.stopPlay(True)
                    _soulSound = Nothing
                End If
            End If
        End Sub
        Private Sub RecruitPed(ByVal b As Ped)
            ' Only peds outside the user's current group are changed. They get their tasks
            ' cleared, an advanced rifle with 1000 rounds, and the user's relationship group, but
            ' they are not added to the group itself.
            If (Not user.CurrentPedGroup.Contains(b)) Then
                b.Task.ClearAllImmediately()
                b.Weapons.Give(WeaponHash.AdvancedRifle, 1000, True, True)
                b.RelationshipGroup = user.RelationshipGroup
            End If
        End Sub
        Private Sub RefreshNearbyPeds()
            ' Runs at most once per second, measured from _lastScanTime. Errors from any ped are
            ' swallowed so the loop reaches the rest.
            If ((Now.Subtract(_lastScanTime).TotalMilliseconds > 1000)) Then
                _lastScanTime = Now
                For Each p In _nearbyPeds
                    Try
                        If THelper.Exists(p) AndAlso p.IsAlive Then
                        End If
                    Catch
                    End Try
                Next
            End If
        End Sub
        Sub slowMoTime()
            ' Slow motion is skipped while time is frozen. A scale of 0.35 runs the game at about
            ' a third of normal speed, and _slowMoActive records that this method set it.
            If timeFrozen() = False Then
                Game.TimeScale = 0.35
                Me.mindStone.StartGlow()
                Me.timeStone.StartGlow()
                _slowMoActive = True
            End If
        End Sub
        Sub restoreSlowMoTime()
            ' Resets the scale only when slowMoTime set it, so a scale set elsewhere is left
            ' alone.
            If _slowMoActive Then
                _slowMoActive = False
                Game.TimeScale = 1
            End If
        End Sub
        Private Sub GlowPowerStoneWhenCharged()
            ' The power stone glows only once charging has lasted over 200 ms.
            If (bChargingAttack AndAlso ((Now.Subtract(_chargeStartTime).TotalMilliseconds > 200))) Then
                powerStone.StartGlow()
            End If
        End Sub
        Sub blackHoleCreate(ByVal eTarget As Entity)
            ' Ignored while a cast is already running. Clearing tasks while jumping lets the cast
            ' animation take over, and the start time feeds the 2500 ms limit in stage 3.
            If _blackHoleStage = 0 Then
                _blackHoleStage = 1
                _blackHoleTarget = eTarget
                If bJumping Then
                    user.Task.ClearAllImmediately()
                End If
                _blackHoleStartTime = Now
            End If
        End Sub
        Function blackHoleCreate_inProgress() As Boolean
            Return (_blackHoleStage > 0)
        End Function
        Private Sub UpdateBlackHoles()
            ' Both loops run backwards so RemoveAt does not shift indices that are still to be
            ' visited.
            For a As Integer = blackHoles.Count - 1 To 0 Step -1
                Try
                    blackHoles(a).tick()
                    For i As Integer = blackHoles.Count - 1 To 0 Step -1
                        Dim ba As TBlackHole = blackHoles(i)
                        If ba IsNot blackHoles(a) Then
                            ' Holes closer than five times the size of hole a attract each other.
                            ' Each step scales with the other hole's size over its own, so larger
                            ' holes move less. Example: distance 4 and equal sizes move each hole
                            ' 10/4*0.3 = 0.75 units.
                            If ba.pos.DistanceTo(blackHoles(a).pos) < blackHoles(a).getSize * 5 Then
                                ba.changePos(ba.pos + Vector3.Normalize(blackHoles(a).pos - ba.pos) * (10 / ba.pos.DistanceTo(blackHoles(a).pos)) * 0.3 * (blackHoles(a).getSize / ba.getSize))
                                blackHoles(a).changePos(blackHoles(a).pos + Vector3.Normalize(ba.pos - blackHoles(a).pos) * (10 / ba.pos.DistanceTo(blackHoles(a).pos)) * 0.3 * (ba.getSize / blackHoles(a).getSize))
                                ' Holes merge when closer than 0.8 times either size, and the
                                ' larger one gains half the smaller one's size. Example: sizes 2
                                ' and 1 give 2.5. On equal sizes, ba absorbs hole a.
                                If ba.pos.DistanceTo(blackHoles(a).pos) < blackHoles(a).getSize * 0.8 OrElse ba.pos.DistanceTo(blackHoles(a).pos) < ba.getSize * 0.8 Then
                                    Dim c As Double = 0
                                    If ba.getSize < blackHoles(a).getSize Then
                                        blackHoles(a).setSize(blackHoles(a).getSize + ba.getSize * 0.5)
                                        Dim v As Vector3 = ba.pos
                                        c = blackHoles(a).getSize
                                        ba.remove()
                                        blackHoles.RemoveAt(i)
                                        ' Leaving the inner loop is required because a removed
                                        ' index would make further lookups invalid.
                                        Exit For
                                    Else
                                        ba.setSize(ba.getSize + blackHoles(a).getSize * 0.5)
                                        Dim v As Vector3 = blackHoles(a).pos
                                        c = ba.getSize
                                        blackHoles(a).remove()
                                        blackHoles.RemoveAt(a)
                                        Exit For
                                    End If
                                End If
                            End If
                        End If
                    Next
                Catch ex As Exception
                    ' Any failure drops hole a from the list, and a failing remove call is
                    ' ignored.
                    Try
                        blackHoles(a).remove()
                    Catch
                    End Try
                    blackHoles.RemoveAt(a)
                End Try
            Next
            If _blackHoleStage > 0 Then
                spaceStone.StartGlow()
                ' Aims from the hand toward the target when it still exists, otherwise along
                ' attackDir.
                Dim tdir As Vector3 = attackDir
                If THelper.Exists(_blackHoleTarget) Then
                    tdir = Vector3.Normalize(_blackHoleTarget.Position - getHandPos())
                End If
                FaceDirection(tdir)
                If _blackHoleStage = 1 Then
                    ' Stage 1 starts the intro animation. On a later call where it is already
                    ' playing, it speeds the animation to 2, plays the impact sound and moves to
                    ' stage 2.
                    If (Not THelper.anim_isPlayingPedAnim(user, TokenDecoder.IntroCheckAnimDict, TokenDecoder.IntroCheckAnimName, 1)) Then
                        THelper.anim_playPedAnim(user, TokenDecoder.IntroPlayAnimDict, TokenDecoder.IntroPlayAnimName, 8, THelper.animFlags.unk2_air, False, 1, 0.096, True)
                    Else
                        THelper.anim_setAnimSpeed(user, TokenDecoder.IntroSpeedAnimDict, TokenDecoder.IntroSpeedAnimName, 2)
                        THelper.play3DSound(PortalScript._resourcesPath & TokenDecoder.ImpactSoundName & PortalScript._soundSuffix, user, False, 1, 150, False, False)
                        _blackHoleStage = 2
                    End If
                ElseIf _blackHoleStage = 2 Then
                    ' Stage 2 waits until the cast check fails. It then replaces any earlier cast
                    ' sound and spawns the hole 0.2 units above the hand.
                    If (Not THelper.anim_isPlayingPedAnim(user, TokenDecoder.CastCheckAnimDict, TokenDecoder.CastCheckAnimName, 0.3203)) Then
                        _blackHoleStage = 3
                        If (Not _blackHoleSound Is Nothing) Then
                            _blackHoleSound.stopPlay(True)
                            _blackHoleSound = Nothing
                        End If
                        _blackHoleSound = THelper.play3DSound(PortalScript._resourcesPath & TokenDecoder.StartSoundName & PortalScript._soundSuffix, user, False, 1, 150, False, False)
                        _activeBlackHole = New TBlackHole(getHandPos() + Vector3.WorldUp * 0.2, Me)
                    End If
                ElseIf _blackHoleStage = 3 Then
                    ' Stage 3 pins the animation at 0.3203 with almost no speed and grows the hole
                    ' by 0.02 per call, so 50 calls add 1.0. It ends after 2500 ms from
                    ' blackHoleCreate or when IsAttackReady returns False.
                    THelper.anim_setAnimTime(user, TokenDecoder.CastTimeAnimDict, TokenDecoder.CastTimeAnimName, 0.3203)
                    THelper.anim_setAnimSpeed(user, TokenDecoder.CastHoldAnimDict, TokenDecoder.CastHoldAnimName, 0.001)
                    _activeBlackHole.setSize(_activeBlackHole.getSize + 0.02)
                    If (Now.Subtract(_blackHoleStartTime).TotalMilliseconds > 2500) OrElse (Not IsAttackReady()) Then
                        _blackHoleStage = 4
                    End If
                ElseIf _blackHoleStage = 4 Then
                    ' Stage 4 restores normal animation speed and passes the hole to
                    ' ReleaseBlackHole.
                    THelper.anim_setAnimSpeed(user, TokenDecoder.ReleaseSpeedAnimDict, TokenDecoder.ReleaseSpeedAnimName, 1)
                    ReleaseBlackHole()
                End If
            End If
        End Sub
    End Class
End Class
