' Tracks peds affected by stones and runs a staged soul drain aimed at one victim. The lookup
' helpers search the stone list, and UpdateStonePeds ticks each entry and drops any that has
' exploded or thrown. stealEntSoul only arms the drain: it sets _soulStage to 1 and records the
' victim and both timestamps. UpdateSoulShots must then be called repeatedly, because it moves the
' stage from 1 through 4 one step per call while driving animations, sounds, damage and hand
' particles.
Imports GTA
Imports GTA.Math

Partial Public Class PortalScript
    Inherits GTA.Script

    Partial Public Class Effects
        ''' <summary>
        ''' Linear search that returns the first stone entry whose victim matches e, or Nothing when
        ''' no entry matches.
        ''' </summary>
        Function getStoneEnt(e As Entity) As TStonePed
            For Each s In _stoneTargets
                If THelper.entityIs(s.victim, e) Then
                    Return s
                End If
            Next
            Return Nothing
        End Function

        Function isStone(ByVal e As Entity) As Boolean
            Return Not getStoneEnt(e) Is Nothing
        End Function

        Private Sub UpdateStonePeds()
            ' Iterates backwards so RemoveAt does not shift entries that have not yet been
            ' visited.
            For i = _stoneTargets.Count - 1 To 0 Step -1
                Try
                    _stoneTargets(i).tick()
                    If _stoneTargets(i).bExploded Then
                        _stoneTargets.RemoveAt(i)
                    End If
                Catch ex As Exception
                    ' An entry whose tick throws is still exploded before removal, so it ends the
                    ' same way as a normal explosion.
                    _stoneTargets(i).explode()
                    _stoneTargets.RemoveAt(i)
                End Try
            Next
        End Sub

        Sub stealEntSoul(ByVal e As Entity)
            If THelper.Exists(e) Then
                ' For a vehicle, the first passenger that exists, is visible and has health above
                ' zero becomes the target. If there is no such passenger, e stays the vehicle and
                ' the ped check below returns.
                If THelper.isVehicle(e) Then
                    For Each p In THelper.getVehPassengers(e)
                        If THelper.Exists(p) AndAlso p.IsVisible AndAlso p.Health > 0 Then
                            e = p
                            Exit For
                        End If
                    Next
                End If
                ' Only a ped is drained, so any other target returns without starting.
                If Not THelper.isPed(e) Then
                    Return
                End If
                ' Health exactly 0 still passes. A drained victim is later forced to -100, so it
                ' is rejected here on a repeat attempt.
                If e.Health < 0 Then Return
                ' A new drain starts only when idle (0), winding up (2) or ending (4). During
                ' stages 1 and 3 the current victim is kept and the new target is ignored.
                If _soulStage = 0 OrElse
                    _soulStage = 2 OrElse
                    _soulStage = 4 Then

                    _soulStage = 1
                    _soulVictim = e
                    If bJumping Then user.Task.ClearAllImmediately()
                    ' Both timers restart, so the damage cadence and the 2500 ms limit in stage 3
                    ' count from this call.
                    _lastSoulDamageTime = Now
                    _soulStartTime = Now
                End If
            End If
        End Sub

        Function stealSoulShoot_inProgress() As Boolean
            ' True for every stage from 1 to 4, including the wind-down in stage 4.
            Return _soulStage > 0
        End Function

        Private Sub UpdateSoulShots()
            ' Hand particle effects are ticked on every call, whether or not a drain is running.
            ' Any effect that throws is finished and dropped.
            For m = _handEffects.Count - 1 To 0 Step -1
                Try
                    _handEffects(m).tick()
                Catch ex As Exception
                    _handEffects(m).finish()
                    _handEffects.RemoveAt(m)
                End Try
            Next

            If _soulStage > 0 Then
                soulStone.StartGlow()
                ' If the victim vanishes mid-drain, the drain is stopped before the ray below is
                ' computed.
                If Not THelper.Exists(_soulVictim) Then
                    StopSoulDrain()
                    Return
                End If
                ' Unit direction from the hand to the victim. It is used to turn the user and, in
                ' stage 3, to aim the beam and raycast.
                Dim ray = Vector3.Normalize(_soulVictim.Position - getHandPos())
                FaceDirection(ray)
                Dim nsCoord As Vector3
                If _soulStage = 1 Then
                    ' Stage 1 takes at least two calls. The first call starts the user's
                    ' animation; a later call, once it is playing, speeds it to 2, plays a sound
                    ' and moves to stage 2.
                    If Not THelper.anim_isPlayingPedAnim(user, TokenDecoder.dOV4s1pjY49K9brzSapRX13dy6fC0WYRbXRGWG6fC0WYRbXRGWGAUgpraDVjeE4A, TokenDecoder.PABYPRKkwRqoBPABYPRKkwRqo6QUgHqDvYlPRT6sRLxyosY0cQNAsRLxyosY0cQA, 1) Then
                        THelper.anim_playPedAnim(user, TokenDecoder.me, TokenDecoder.t1fPWCNZmKFr0KW98lAslavYW7OqoptcwmCWbP6OqoptcwmCWbPAlJKBCO1aO59A, 8, THelper.animFlags.unk2_air, False, 1, 0.096, True)
                    Else
                        THelper.anim_setAnimSpeed(user, TokenDecoder.gfxF1cVaQgvL1gfxF1cVaQgvL7Y6UcmOcmyGWa6dTrHdzSnbqjuAdTrHdzSnbqjA, TokenDecoder.Xve0enpbNSqZ2TGiiQNzbN0aT7TGiiQNzbN0aT6mkQ2IB5nbAQ5Ap3Y67NSQzBKA, 2)
                        THelper.play3DSound(PortalScript._resourcesPath + TokenDecoder.p3Y67NSQzBKO32YwUsBfcQ9T177VO9jnVaOMgw67VO9jnVaOMgwAyLsWYamQ9LFA + PortalScript._soundSuffix, user, False, 1, 150, False, False)
                        _soulStage = 2
                    End If
                Else
                    If _soulStage = 2 Then
                        ' Stage 2 waits until this check with 0.3203 fails, then enters stage 3.
                        ' Any earlier drain sound is stopped first, so only one sound is held in
                        ' _soulSound.
                        If Not THelper.anim_isPlayingPedAnim(user, TokenDecoder.vI7bi9woaYyV4vI7bi9woaYyV7H8jvOa8AmWb86L5IAF9NAo4eSAL5IAF9NAo4eA, TokenDecoder.QaZLyxipdhv45juS1oZYp8G3z7juS1oZYp8G3z6VNPNSLj0LrjeAajcTbZt0lRPA, 0.3203) Then
                            _soulStage = 3

                            If Not _soulSound Is Nothing Then
                                _soulSound.stopPlay(True)
                                _soulSound = Nothing
                            End If

                            _soulSound = THelper.play3DSound(PortalScript._resourcesPath + TokenDecoder.ajcTbZt0lRPY6aC6QWMCqw0aB7WXmVLw1qecmU6WXmVLw1qecmUAjAHDulm1RCKA + PortalScript._soundSuffix, user, False, 1, 150, False, False)

                            THelper.playPainSound(DirectCast(_soulVictim, Ped), THelper.TPainType.pain_long)
                        End If
                    Else

                        If _soulStage = 3 Then
                            StartHandBeamFX(soulStone, ray)
                            Dim endPos = RaycastAttack(ray)
                            ' nsCoord is never assigned, so it holds the zero vector. An explosion
                            ' is created only when RaycastAttack returns a non-zero position.
                            If endPos <> nsCoord Then
                                Dim cb = New TEnergyExplosion(endPos, Me, soulStone.fxColor) With {
                                    .pushForce = 0, .fxforce = 1.5, .fxAlphaCoef = 0.025, .fxLightAlphaCoef = 0.45, .radius = 0}
                            End If
                            ' Pins the user's animation time at 0.3203, the same value that ended
                            ' stage 2, and nearly freezes it with speed 0.001 for as long as the
                            ' drain lasts.
                            THelper.anim_setAnimTime(user, TokenDecoder.nKuuvLb1Kns17nKuuvLb1Kns17AoRF17grYNgh647uKVLprvwYbA47uKVLprvwYA, TokenDecoder.vdbgc7G2qYyE8yZlMSk42S69X7yZlMSk42S69X6ERl4QXos65e9AIMbnx6fsXIWA, 0.3203)
                            THelper.anim_setAnimSpeed(user, TokenDecoder.IMbnx6fsXIW39pEt67Xd3jG3j7m9SCO6n3rTqA6m9SCO6n3rTqAAS1vYivJtgSPA, TokenDecoder.Xy4EZW7t50QaBXy4EZW7t50Qa7dTmaiJr4IdlD6YnFfrXi4iBT6AYnFfrXi4iBTA, 0.001)
                            Dim inVehicle = THelper.isPed(_soulVictim) AndAlso THelper.Exists(DirectCast(_soulVictim, Ped).CurrentVehicle)
                            Dim animflag = THelper.animFlags.unk2_air
                            ' A victim seated in a vehicle gets a different animation flag and is
                            ' not lifted by the velocity change below.
                            If inVehicle Then
                                animflag = THelper.animFlags.loopZTest_ALL
                            End If
                            If Not THelper.anim_isPlayingPedAnim(_soulVictim, TokenDecoder.gGdzEJZutntmCkbO34ukuhMF27kbO34ukuhMF26P3TPoiM5VxZJA1OZ5fIC5HYbA, TokenDecoder.mg, 1) Then
                                THelper.anim_playPedAnim(DirectCast(_soulVictim, Ped), TokenDecoder.FArZBhh6Wsj51FArZBhh6Wsj58sVNHuVPw3UpM6oSxyl3FwU2NfAoSxyl3FwU2NA, TokenDecoder.OIYJVVy7g0oI2UFQOf4Q7uDKC8UFQOf4Q7uDKC6g5ikSsTxjCUqAb2fRHUdx2OgA, 8, animflag, False, 1, 0.350837230682373, True)
                            Else
                                ' Once the victim's animation is running and this check at 0.5348
                                ' fails, it is slowed to 0.05 and rewound near that time. For
                                ' example, NextDouble 0.5 gives 0.539837, a small jitter that
                                ' keeps the pose from looking static.
                                If Not THelper.anim_isPlayingPedAnim(_soulVictim, TokenDecoder.b2fRHUdx2Og73dXq8yGU8FNEO8hrVqrUI8fZyi6hrVqrUI8fZyiASKyCOGxyqYaA, TokenDecoder.ag1GZrryk6eF4ag1GZrryk6eF8p7odYfP9Yjut6uUCIOFa9EI3BAuUCIOFa9EI3A, 0.534837603569031) Then
                                    THelper.anim_setAnimSpeed(_soulVictim, TokenDecoder.mi, TokenDecoder.r4W7SfuBZelH6LZ0VfS0A0EKv8RWg9V1XAPotE6RWg9V1XAPotEAjMBXmSaCdOgA, 0.05)
                                    THelper.anim_setAnimTime(_soulVictim, TokenDecoder.eJobv1PCxyZn7eJobv1PCxyZn8a9KwBpr0mayR6e6yA0Rx0A88KAe6yA0Rx0A88A, TokenDecoder.VbVMlD3DC7ey8Rvq1bRUDcJVG8Rvq1bRUDcJVG6nOfOgEd1QI3XArkiTooT1nVpA, 0.534837603569031 + PortalScript._random.NextDouble() * 0.01)
                                End If
                            End If

                            ' Runs damage at most once per call and only after more than 15 ms
                            ' have passed: 10 damage per shot, plus an upward velocity of one unit
                            ' for victims that are not in a vehicle and not attached.
                            If (Now - _lastSoulDamageTime).TotalMilliseconds > 15 Then
                                _lastSoulDamageTime = Now
                                ShootPed(DirectCast(_soulVictim, Ped), 10)
                                If Not inVehicle AndAlso Not _soulVictim.IsAttached() Then
                                    _soulVictim.Velocity = Vector3.WorldUp
                                End If
                                ' Head particles are rate-limited separately, to at most one per
                                ' 100 ms.
                                If (Now - _lastSoulPartTime).TotalMilliseconds > 100 Then
                                    _lastSoulPartTime = Now
                                    _handEffects.Add(New HandPowerEffect(DirectCast(_soulVictim, Ped).GetBoneCoord(Bone.IK_Head), Vector3.Zero, soulStone.fxColor, Me))
                                End If
                            End If
                            ' Pushing health to -100 makes the victim fail the Health < 0 check in
                            ' stealEntSoul.
                            If _soulVictim.Health <= 0 Then _soulVictim.Health = -100

                            ' The drain moves to stage 4 after 2500 ms from the start, or earlier
                            ' as soon as IsAttackReady reports false.
                            If (Now - _soulStartTime).TotalMilliseconds > 2500 OrElse Not IsAttackReady() Then
                                _soulStage = 4
                            End If
                        Else
                            If _soulStage = 4 Then
                                ' Stage 4 restores normal animation speed and stops the drain once
                                ' this check at 0.692 fails.
                                THelper.anim_setAnimSpeed(user, TokenDecoder.rkiTooT1nVpo94CQoHdQEbUPU89YYW6DyEB2oN69YYW6DyEB2oNAyAxEqA62NflA, TokenDecoder.uLNviDP2nDUJBuLNviDP2nDUJ8JorGZAhFzota6N88LjcWFcOErAN88LjcWFcOEA, 1)
                                If Not THelper.anim_isPlayingPedAnim(user, TokenDecoder.mdjhNOl3OzZWChaINEau3MaaP8haINEau3MaaP6XRZ5xO9Ga882AcNTQQzAHykuA, TokenDecoder.cNTQQzAHykuM0YEO7TQk4oKVA9UBdDdNZ4Puku6UBdDdNZ4PukuAk17ZVBiH8WpA, 0.692) Then StopSoulDrain()
                            End If
                        End If
                    End If
                End If
            End If
        End Sub
    End Class
End Class
