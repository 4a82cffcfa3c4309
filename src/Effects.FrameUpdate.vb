' Runs one frame of the power effects for the user ped and holds the entry points for normal and
' special attacks. UpdateFrame refreshes the animation factors and toss speed, restores the player
' as user when needed, and keeps the ped controllable and proofed. It then calls each per-frame
' updater in a fixed order. startChargeAttack and attack share bChargingAttack and
' _chargeStartTime, so attack strength depends on how long the charge lasted.
' startChargeSpecialAttack sets a pending flag that UpdateSpecialCharge turns into a force
' coefficient once per charge.
Imports System.Math
Imports GTA
Imports GTA.Native
Imports GTA.Math

Partial Public Class PortalScript
    Inherits Script

    Partial Public Class Effects

#Region "VARS"


#End Region

        'Liftable objects, etc.

        Public Sub UpdateFrame()

            animSpeed_coef = GetAnimSpeedFactor()
            animStartSpeed_coef = GetAnimBlendFactor()

            ' Thrown objects get a 1.35 toss speed while time is frozen and 1.0 otherwise, and
            ' this is set again every frame.
            If (timeFrozen()) Then
                liftThrown.objTossSpeed = 1.35
            Else
                liftThrown.objTossSpeed = 1.0
            End If

            'If user is not anymore the player, take back control again
            If (bPlayer AndAlso Not entityIs(user, Game.Player.Character)) Then
                user = Game.Player.Character
            End If

            UpdateEffects()

            'We need user to move, and play correct transitions in and out
            avoidFallAnimsTick(user)

            'Usually frozen after exiting from ragdoll
            avoidRagdoll(user, 2000, False, True)

            user.BlockPermanentEvents = True
            user.CanSufferCriticalHits = False
            disablePedAmbAnims(user)

            ' Proofs are reapplied only on frames whose counter is a multiple of 100, such as 0,
            ' 100 and 200, not on every frame.
            If (PortalScript._frameCounter Mod 100 = 0) Then setEntityProofs(user, False, True, False, True, True, False, False, False)
            ' The user's engine speed cap is raised to 2000 on every frame.
            Native.Function.Call(Hash._SET_ENTITY_MAX_SPEED, user, 2000.0)

            CleanupProtectedEntities()
            UpdateStoneGlow()
            UpdateJumpFlight()
            UpdateSprint()
            UpdateFall()
            UpdateLandingAnim()
            UpdateBodyContacts()
            CheckSelfCollision()
            UpdateJumpAttack()

            liftThrown.frameTick()

            If (liftThrown.bPendingSpeedClamp) Then
                ' The flag is cleared first so the speed is clamped only once per request.
                liftThrown.bPendingSpeedClamp = False
                ClampVelocity(8.0)
            End If

            RunMeleeAttack()
            UpdateLiftThrow()
            ReleaseEntity()
            UpdateShockWaveFX()
            UpdateMeteorRain()
            UpdateGloveBeam()
            TickAll()
            UpdateGroundSmash()
            UpdateTimeStone()
            UpdateStoneAttack()
            UpdateStonePeds()
            UpdateSoulShots()
            UpdateBlackHoles()
            GlowPowerStoneWhenCharged()
            RunGrabStep()
            UpdateCarCrash()
            UpdateSnapSequence()
            RefreshNearbyPeds()

        End Sub

#Region "CHARGING"

        Private Sub FireShotAndDispatch()

            ' The bullet goes straight upward from 5 units above the user to 10 units above, so it
            ' hits nothing near the ped.
            fireSingleBullet(user.Position + Vector3.WorldUp * 5.0F, user.Position + Vector3.WorldUp * 10.0F, user, 1, 50.0, _weaponHash, True, True, True, True)

            _burstCounter += 1

            ' The counter is increased before this test, so it reaches 11 and resets on every 11th
            ' call, and dispatch is considered only then.
            If (_burstCounter > 10) Then
                _burstCounter = 0
                ' A dispatch happens only with auto spawn on, and, when the user is the player,
                ' only above wanted level 3.
                If (Not PortalScript._autoSpawn OrElse (bPlayer AndAlso Game.Player.WantedLevel <= 3)) Then Return

                ' w lies in [0, 1). Below 0.2 gives a valkyrie (20%), 0.2 to 0.6 a buzzard (40%),
                ' and the rest a savage (40%).
                Dim w As Double = PortalScript._random.NextDouble()
                If (w < 0.2) Then
                    dispatchHeavyCar(user, user, HeavyCarType.valkyrie, 100, -1, 5000)
                ElseIf (w < 0.6) Then
                    dispatchHeavyCar(user, user, HeavyCarType.buzzard, 100, -1, 5000)
                Else
                    dispatchHeavyCar(user, user, HeavyCarType.savage, 100, -1, 5000)
                End If

            End If

        End Sub

        Private Function IsNotIgnoredPed(p As Ped) As Boolean
            ' Ignored peds are matched by handle, not by object reference.
            Return Not pedListContains(_ignoredPeds, p.Handle)
        End Function

        Private Sub MakeNearbyPedsFlee(position As Vector3, radius As Double)

            Dim near() As Ped = World.GetNearbyPeds(position, CSng(radius))

            For i As Integer = 0 To near.Length - 1

                Dim p As Ped = near(i)

                ' Any exception is swallowed per ped, so one failing ped does not stop the loop
                ' for the others.
                Try
                    ' A ped is skipped if it is missing, is the player, has MaxHealth of 300 or
                    ' more, is a cop, is already fighting or fleeing, or is ignored.
                    If Not (Exists(p) AndAlso Not entityIs(p, Game.Player.Character) AndAlso p.MaxHealth < 300 AndAlso Not isCop(p) _
                    AndAlso Not p.IsInCombat AndAlso Not p.IsInMeleeCombat AndAlso Not p.IsFleeing _
                    AndAlso IsNotIgnoredPed(p)) Then
                        Continue For
                    End If

                    p.Task.ClearAll()
                    p.Task.ReactAndFlee(user)
                Catch

                End Try

            Next

        End Sub

        Public Function startChargeAttack() As Boolean

            ' The result is True only when charging starts from an idle state. A repeated call
            ' keeps charging and restarts the timer.
            Dim bPrev As Boolean = bChargingAttack

            bChargingAttack = True
            _chargeStartTime = Now

            'If it was already charging, return false
            Return Not bPrev
        End Function

        Public Sub attack(bAimDown As Boolean)

            If (attackInProgress()) Then Return

            If (Not user.IsAlive) Then Return

            bChargingAttack = False
            bChargingSpecialAttack = False
            ' Both charge flags are cleared before UpdateChargeCoef reads the _chargeStartTime
            ' stored by startChargeAttack.
            anim_stopPedAnim(user, TokenDecoder.StopAnimDict, TokenDecoder.StopAnimName, 2.0)
            liftThrown.CancelLift()
            UpdateChargeCoef()

            ' The attack throws when no entity can be grabbed or a mind-grab step is active, and
            ' uses melee otherwise unless jumping. A grabbable target while jumping gets only the
            ' shot below.
            If (Not canGrabEnt() OrElse grabEntWithMind_step > 0) Then
                thrownEnt()
            ElseIf (Not bJumping) Then
                StartMeleeAttack(currentTarget)
            End If

            FireShotAndDispatch()

        End Sub

        Private Sub UpdateChargeCoef()

            ' Elapsed time is clamped to 0.2–1.0 seconds: 100 ms gives 0.2, 500 ms gives 0.5 and 3
            ' s gives 1.0.
            _baseDamageCoef = Max(0.2, Min(1.0, Now.Subtract(_chargeStartTime).TotalMilliseconds / 1000.0))

        End Sub

#End Region

#Region "SPECIAL_ATTACKS"

        Public Function startChargeSpecialAttack() As Boolean

            ' While an attack runs, this returns False without changing any charge state.
            If attackInProgress() Then Return False

            Dim bPrev As Boolean = bChargingSpecialAttack

            bChargingSpecialAttack = True
            _specialChargeStartTime = Now
            _specialChargePending = True

            'Some attacks need targeting
            If Me.canGrabEnt() Then
                ' Targeted specials start only when canGrabEnt is True. Stone, water and animal
                ' all go through turnEntIntoStone.
                If (Me.specialAttack = SpecialAttackType.glove_shoot) Then
                    gloveShoot()
                ElseIf (Me.specialAttack = SpecialAttackType.meteor_rain) Then
                    StartMeteorRain()
                ElseIf (Me.specialAttack = SpecialAttackType.turn_into_stone OrElse
                    Me.specialAttack = SpecialAttackType.turn_into_water OrElse
                    Me.specialAttack = SpecialAttackType.turn_into_animal) Then
                    turnEntIntoStone(Me.currentTarget)
                ElseIf (Me.specialAttack = SpecialAttackType.steal_soul) Then
                    stealEntSoul(Me.currentTarget)
                ElseIf (Me.specialAttack = SpecialAttackType.black_hole) Then
                    blackHoleCreate(Me.currentTarget)
                ElseIf (Me.specialAttack = SpecialAttackType.mass_kill) Then
                    StartSnapSequence()
                End If

            End If

            Return Not bPrev

        End Function

        Public Function getSpecialAttackForceCoef() As Double

            ' The same 0.2–1.0 clamp is used but scaled by _chargeDurationMs. With 2000 ms, a 1000
            ' ms hold gives 0.5.
            Return Max(0.2, Min(1.0, Now.Subtract(_specialChargeStartTime).TotalMilliseconds / _chargeDurationMs))

        End Function

        Private Sub UpdateSpecialCharge()

            ' _specialForceCoef is sampled once per charge, on the first update after it started.
            If (Me._specialChargePending) Then
                Me._specialChargePending = False
                Me._specialForceCoef = Me.getSpecialAttackForceCoef
            End If

        End Sub

#End Region

    End Class

End Class
