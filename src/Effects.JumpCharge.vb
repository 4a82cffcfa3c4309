' Runs a charged jump for the user ped. chargeJump is called over and over while the jump input is
' held (bJump False), and once on release (bJump True). While held, it plays a crouch animation,
' starts the power stone glow and charge sound, and grows ThresholdMs from the hold time. On
' release, or after 2.5 seconds of holding, it calls jump. jump sets up the launch state (target
' lock, HoldTimeLimit, base velocity, ChargeLevel) and sets bJumping. timerNotJumping is the
' shared hold clock that both methods read.
Imports System.Drawing
Imports GTA
Imports GTA.Math

Partial Public Class PortalScript
    Inherits Script

    Partial Public Class Effects

        Private _hasTargetLock As Boolean

        ''' <summary>
        ''' Each flag set to True lets that state through. With no arguments, any of ragdoll,
        ''' climbing, entering a vehicle or getting up makes the user not free. jump passes
        ''' bGettingUp True so that getting up does not block it.
        ''' </summary>
        Private Function IsUserFree(Optional bRagdoll As Boolean = False, Optional bClimbing As Boolean = False, Optional bGettingIntoVehicle As Boolean = False, Optional bGettingUp As Boolean = False) As Boolean
            Return Not (Not bRagdoll AndAlso user.IsRagdoll) _
            AndAlso Not (Not bClimbing AndAlso user.IsClimbing) _
            AndAlso Not (Not bGettingIntoVehicle AndAlso user.IsGettingIntoAVehicle) _
            AndAlso Not (Not bGettingUp AndAlso user.IsGettingUp)
        End Function
        Private Sub UpdateStoneGlow()
            mindStone.glowTick()
            soulStone.glowTick()
            realityStone.glowTick()
            spaceStone.glowTick()
            powerStone.glowTick()
            timeStone.glowTick()
        End Sub
        Public Sub chargeJump(Optional bJump As Boolean = False)
            ' Once the auto-jump below sets this flag, every later call returns here.
            If bIgnoreNextJumpCall Then Exit Sub
            If attackInProgress() OrElse Not IsUserFree() Then Exit Sub
            If Not user.IsAlive Then Exit Sub
            ' Falling cancels the charge and restarts the hold clock, so time spent in the air
            ' never counts toward the next charge.
            If falling() Then
                bWasChargingJump = False
                timerNotJumping = Now : Exit Sub
            End If

            If bJump Then
                If bWasChargingJump Then
                    ReleaseGrabbedEntity()
                    ' A tap of 300 ms or less while not sprinting releases any grab but does not
                    ' jump.
                    If shouldSprint() OrElse (Now.Subtract(timerNotJumping).TotalMilliseconds > 300) Then
                        jump()
                    End If
                Else
                    ' A release with no charge in progress only restarts the hold clock.
                    timerNotJumping = Now
                End If
            ElseIf Not bJumping Then
                If Not shouldSprint() Then
                    ' If the charge animation is not yet playing, it is started at phase 0.333.
                    ' Otherwise its speed is slowed to 0.1 and its time is pinned at 0.333, which
                    ' holds the crouch pose.
                    If Not THelper.anim_isPlayingPedAnim(user, TokenDecoder.ChargeAnimDict, TokenDecoder.ChargeAnimName, 1) Then
                        THelper.anim_playPedAnim(user, TokenDecoder.JumpAnimDict, TokenDecoder.JumpChargeAnimName, 8,
                            THelper.animFlags.unk2_air, False, 1, 0.333, True)
                    Else
                        THelper.anim_setAnimSpeed(user, TokenDecoder.ChargeLoopDict, TokenDecoder.ChargeLoopAnimName, 0.1)
                        THelper.anim_setAnimTime(user, TokenDecoder.ChargeHoldDict, TokenDecoder.ChargeHoldAnimName, 0.333)
                    End If
                    FaceDirection(attackDir)
                End If

                ReleaseGrabbedEntity()
                ' Only the first held call starts the sound. The handle is kept so that jump can
                ' stop it.
                If Not bWasChargingJump Then _jumpChargeSound = THelper.play3DSound(_resourcesPath & TokenDecoder.ChargeSoundName & _soundSuffix, user, False, 1, 150,
                    False, False)
                _glowColor = powerStone.fxColor
                powerStone.StartGlow()

                bWasChargingJump = True
                Dim heldMs As Double = Now.Subtract(timerNotJumping).TotalMilliseconds
                ' The hold time is clamped to the range 100–500. For example, 80 ms gives 100, 320
                ' gives 320 and 900 gives 500. Frozen time doubles the result.
                ThresholdMs = System.Math.Max(100, System.Math.Min(500, heldMs))
                If timeFrozen() Then ThresholdMs *= 2
                ' A hold longer than 2500 ms launches without waiting for release.
                If heldMs > 2500 Then
                    bIgnoreNextJumpCall = True
                    jump()
                End If
            End If
        End Sub
        Private Function GetJumpVelocity() As Vector3
            If timeFrozen() Then Return jumpBaseVel * 6
            Return jumpBaseVel
        End Function
        Public Sub jump(Optional pTargetPos As Vector3 = Nothing, Optional pTargetEnt As Entity = Nothing, Optional pForcedUpCoef As Double = 0)
            If attackInProgress() Then Exit Sub
            bWasChargingJump = False

            If Not user.IsAlive Then Exit Sub
            If falling() Then Exit Sub
            If bJumping Then Exit Sub

            If IsUserFree(False, False, False, True) Then
                CanRelease = True
                _hasTargetLock = False
                HoldTimeLimit = 150
                _forceMinCharge = False
                If THelper.Exists(pTargetEnt) Then
                    TargetEntity = pTargetEnt
                    _hasTargetLock = True
                    pointUserToCoord(pTargetEnt.Position)
                    HoldTimeLimit = CShort(System.Math.Max(300.0F, 300.0F * System.Math.Min(1.0F, pTargetEnt.Position.DistanceTo(user.Position) / 80.0F)))
                    CanRelease = False
                ElseIf pTargetPos <> Nothing Then
                    pointUserToCoord(pTargetPos)
                    TargetPosition = pTargetPos
                    ' The limit grows with distance up to 120 and never drops below 300. For
                    ' example, a distance of 60 gives 175, raised to 300, and a distance of 150
                    ' gives 350.
                    HoldTimeLimit = CShort(System.Math.Max(300.0F, 350.0F * System.Math.Min(1.0F, TargetPosition.DistanceTo(user.Position) / 120.0F)))
                    CanRelease = False
                    _forceMinCharge = True
                End If

                bJumping = True
                JumpStage = 1
                WasAnimBlocked = False
                MaxDistance = 10000
                ' The launch keeps the current horizontal direction. Speed is capped at
                ' _maxJumpSpeed and then scaled by 1.5, so a speed of 4 under the cap gives 6.
                jumpBaseVel = Vector3.Normalize(user.Velocity) * CSng(System.Math.Min(_maxJumpSpeed, user.Velocity.Length())) * 1.5F
                jumpBaseVel.Z = 0
                IsLongThrow = False
                THelper.anim_stopPedAnim(user, TokenDecoder.StopAnimDict, TokenDecoder.StopAnimName, 2)

                ' Comparing with Nothing tests for 0, so passing 0 falls back to hold time. For
                ' example, 1000 ms gives 0.25 and 200 ms gives the 0.1 floor.
                If pForcedUpCoef = Nothing Then
                    ChargeLevel = System.Math.Max(0.1, Now.Subtract(timerNotJumping).TotalMilliseconds / 4000)
                Else
                    ChargeLevel = pForcedUpCoef
                End If
                ' Whichever way it was set, the charge is at most 1.
                If ChargeLevel > 1 Then ChargeLevel = 1
                ' Volume is ChargeLevel times 6, clamped to 0.75–1. For example, 0.1 gives 0.75
                ' and 0.25 gives 1.
                THelper.play3DSound(_resourcesPath & TokenDecoder.JumpSoundName & _soundSuffix, user, False, System.Math.Max(0.75, System.Math.Min(1, ChargeLevel * 6)), 150,
                    False, False)
                If Not _jumpChargeSound Is Nothing Then _jumpChargeSound.stopPlay(True)
                _airThrust = 0
                ' Both timers mark the moment of launch.
                _jumpStartTime = Now : timerJumping = Now
            End If
        End Sub
    End Class
End Class
