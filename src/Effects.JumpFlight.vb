' Drives a charged leap one tick at a time while bJumping, moving JumpStage forward from 1 to 5.
' Stage 1 starts the crouch animation, stage 2 holds the pose and on release plans an arc, stage 3
' flies toward the apex or thrusts upward, stage 4 dives toward the target or pushes down, and
' stage 5 lands. Fields such as JumpStageTime, IsHolding, MaxDistance, ForceScale and ThrowPower
' carry timing and progress from one tick to the next. Stage 4 can also end early from the foot
' capsule cast.
Imports GTA
Imports GTA.Math
Imports GTA.Native
Imports THelper

Partial Public Class PortalScript
    Inherits Script


    Partial Public Class Effects


        ''' <summary>
        ''' When True, stage 1 goes straight to stage 2 without waiting for the check animation. Its
        ''' value is copied into WasAnimBlocked on release.
        ''' </summary>
        Private AnimBlocked As Boolean
        ''' <summary>
        ''' Reset on entering stage 2, on release into stage 3, and when stage 3 ends by time. It is
        ''' used to time the hold, the upward thrust and the 500 ms frozen-time delay in stage 4.
        ''' </summary>
        Private JumpStageTime As Date


        ''' <summary>
        ''' Runs each tick while bJumping and advances one stage at a time through JumpStage.
        ''' </summary>
        Private Sub UpdateJumpFlight()

            If bJumping Then
                LastCheckTime2 = Now
                ' If the user is not free, landing is handled at once and no stage logic runs this
                ' tick.
                If Not IsUserFree(False, False, False, True) Then
                    HandleJumpLanding()
                    Return
                End If

                FaceDirection(attackDir)


                ' During the dive, a capsule cast from the body to 1 m below the lower foot ends
                ' the dive on any hit.
                If JumpStage = 4 Then
                    Dim rightFoot As Vector3 = user.GetBoneCoord(Bone.IK_R_Foot)
                    Dim lowerFoot As Vector3 = user.GetBoneCoord(Bone.IK_L_Foot)
                    If rightFoot.Z < lowerFoot.Z Then
                        lowerFoot = rightFoot
                    End If
                    ' A capsule of radius 0.2 that ignores the user. Setting stage 5 here also
                    ' runs the stage 5 branch further down in this same tick.
                    Dim footHit As RaycastResult = World.RaycastCapsule(user.Position, lowerFoot + Vector3.WorldDown * 1.0F, 0.2F, IntersectOptions.Everything, user)
                    If footHit.DitHitAnything Then
                        JumpStage = 5
                    End If
                End If



                If JumpStage = 1 Then


                    liftThrown.lastActionTime = Now

                    ' Stage 1 keeps calling the play animation until the check animation reports
                    ' playing or AnimBlocked is set. Only then does it start stage 2 at speed 1
                    ' and start the timer.
                    If Not (anim_isPlayingPedAnim(user, TokenDecoder.CheckAnimDict, TokenDecoder.CheckAnimName, 1) OrElse AnimBlocked) Then
                        anim_playPedAnim(user, TokenDecoder.PlayAnimDict, TokenDecoder.PlayAnimName, 8, THelper.animFlags.unk2_air, False, 1, 0.321, True)
                    Else
                        JumpStage = 2
                        anim_setAnimSpeed(user, TokenDecoder.SpeedAnimDict, TokenDecoder.SpeedAnimName, 1)
                        JumpStageTime = Now
                    End If
                ElseIf JumpStage = 2 Then

                    liftThrown.lastActionTime = Now
                    ' Freezes the pose with speed 0.01, pinned at 0.321, the same phase that stage
                    ' 1 starts from.
                    anim_setAnimSpeed(user, TokenDecoder.HoldSpeedDict, TokenDecoder.HoldSpeedName, 0.01)
                    anim_setAnimTime(user, TokenDecoder.HoldTimeDict, TokenDecoder.HoldTimeName, 0.321)
                    ' Releases when the hold passes HoldTimeLimit, or when timerNotJumping changed
                    ' less than 10 ms ago and CanRelease is set.
                    If Now.Subtract(JumpStageTime).TotalMilliseconds > HoldTimeLimit OrElse (Now.Subtract(timerNotJumping).TotalMilliseconds < 10 AndAlso CanRelease) Then
                        anim_stopPedAnim(user, TokenDecoder.StopAnimDict, TokenDecoder.StopAnimName, 2)
                        Dim aimTarget As Vector3 = TargetPosition


                        ' Leads a moving target by 0.15 s of its velocity. At 10 m/s, the aim
                        ' point is 1.5 m ahead.
                        If THelper.Exists(TargetEntity) Then aimTarget = TargetEntity.Position + TargetEntity.Velocity * 0.15F

                        ' With no aim point, AimPoint, OriginPoint, ThrowPower and ApexPoint keep
                        ' their earlier values.
                        If aimTarget <> Vector3.Zero Then
                            AimPoint = aimTarget
                            OriginPoint = user.Position
                            ThrowPower = 1.0
                            ' ApexPoint holds a direction at first, then the apex point: 30% of the
                            ' way across, raised max(10, 40% of distance) above the higher end.
                            ' For 50 m with both ends at Z 0, that is 15 m out and 20 m up.
                            ApexPoint = Vector3.Normalize(aimTarget - user.Position)
                            ApexPoint.Z = 0.0F
                            ApexPoint = user.Position + ApexPoint * user.Position.DistanceTo(AimPoint) * 0.3F
                            ApexPoint.Z = CSng(System.Math.Max(user.Position.Z, aimTarget.Z) + System.Math.Max(10.0, user.Position.DistanceTo(AimPoint) * 0.4))
                        End If

                        JumpStage = 3
                        ForceScale = 1.0
                        PlayLandingEffects(user.Position + Vector3.WorldDown * 0.4F, False)
                        ReleaseCharge(0, 0.1, 0, 1, 0)
                        ' The explosion depth falls as the charge rises. At ChargeLevel 1 it is 30
                        ' - 5*4 = 10 m below the user; at 0.25 it is 25 m below.
                        If ChargeLevel > 0.2 Then addExplosion(user.Position + Vector3.WorldDown * CSng(30 - 5 * (ChargeLevel / 0.25)), THelper.TExplosionType.Bullet, 1, 0, False, True, Nothing)
                        WasAnimBlocked = AnimBlocked
                        ' 10000 acts as a starting value so the first measured distance is
                        ' smaller.
                        MaxDistance = 10000
                        IsHolding = False
                        JumpStageTime = Now
                    End If
                ElseIf JumpStage = 3 Then

                    HandleGrabInput()
                    If THelper.Exists(TargetEntity) Then TargetPosition = TargetEntity.Position

                    If TargetPosition <> Vector3.Zero Then
                        Dim dist As Double = user.Position.DistanceTo(ApexPoint)
                        ' Closing within 2 m of the apex, or moving farther away than the closest
                        ' distance seen so far, starts the hold once and records ReleaseTime.
                        If dist < 2 OrElse dist > MaxDistance Then
                            If Not IsHolding Then
                                IsHolding = True
                                ReleaseTime = Now
                            End If
                        Else
                            MaxDistance = dist
                        End If

                        If Not IsHolding Then
                            ' Until the hold starts, velocity is set each tick toward the apex at
                            ' 60 times ThrowPower.
                            SetEntityVelocity(user, Vector3.Normalize(ApexPoint - user.Position) * 60.0F * CSng(ThrowPower), 1)
                        Else
                            ' After 15 ms of hold, the dive begins. The moving target is led
                            ' again, and ForceScale restarts from 0 so the dive force builds up.
                            If Now.Subtract(ReleaseTime).TotalMilliseconds > 15 Then
                                JumpStage = 4
                                IsHolding = False
                                MaxDistance = 10000
                                If THelper.Exists(TargetEntity) Then AimPoint = TargetEntity.Position + TargetEntity.Velocity * 0.15F
                                ForceScale = 0
                            End If
                        End If
                    Else
                        ' With no target, the user gets an upward force scaled by ChargeLevel.
                        ' Horizontal speed comes from GetJumpVelocity plus 5 times GetAirThrust
                        ' forward, and Z speed is kept at 2 or more so the user keeps rising.
                        Dim forward As Vector3 = Vector3.Normalize(user.GetOffsetInWorldCoords(Vector3.RelativeFront) - user.Position) * 5.0F * CSng(GetAirThrust())
                        Dim newVel As Vector3 = GetJumpVelocity() + forward

                        ApplyLaunchForce(user, Vector3.WorldUp * 60.0F * CSng(ChargeLevel) * 0.85F, Vector3.Zero)

                        newVel.Z = System.Math.Max(2.0F, user.Velocity.Z)
                        user.Velocity = newVel
                        ' The value is in milliseconds. It is halved while time is frozen, so the
                        ' threshold takes twice as long in real time. A result over 2000 marks
                        ' IsLongThrow.
                        Dim secs As Double = Now.Subtract(JumpStageTime).TotalMilliseconds
                        If timeFrozen() Then secs *= 0.5
                        If secs > ThresholdMs Then
                            JumpStage = 4
                            IsLongThrow = secs > 2000
                            ForceScale = 0
                            JumpStageTime = Now
                        End If
                    End If
                ElseIf JumpStage = 4 Then
                    ' While time is frozen, stage 4 waits until 500 ms after JumpStageTime.
                    If Not timeFrozen() OrElse Now.Subtract(JumpStageTime).TotalMilliseconds > 500 Then

                        ' Clearing CameraShakeDone means the shake plays only once until the flag
                        ' is set again.
                        If bPlayer AndAlso CameraShakeDone Then
                            CameraShakeDone = False
                            shakePlayerCam(8, 0.15)
                        End If
                        HandleGrabInput()
                        Dim target As Vector3 = TargetPosition
                        If THelper.Exists(TargetEntity) Then target = AimPoint

                        ' While a shoot action is in progress or ShootState is nonzero, the dive
                        ' pauses. Vertical speed above 1 m/s is cut by 10% each tick.
                        If Not (gloveShoot_inProgress() OrElse ShootState <> 0 OrElse turnIntoStoneShoot_inProgress() OrElse stealSoulShoot_inProgress() OrElse blackHoleCreate_inProgress()) Then

                            If target <> Vector3.Zero Then
                                ' The pull toward the target is 20 times ForceScale. ForceScale
                                ' grows by 0.015 per tick from 0 and reaches 1 after about 67
                                ' ticks.
                                ApplyLaunchForce(user, Vector3.Normalize(target - user.Position) * 20.0F * CSng(ForceScale), Vector3.Zero)
                                If ThrowPower < 1 Then ThrowPower += 0.01
                                Dim remaining As Double = user.Position.DistanceTo(target)
                                ' Reaching within 1.5 m of the target ends the dive.
                                If remaining < 1.5 Then
                                    JumpStage = 5
                                Else
                                    MaxDistance = remaining
                                End If
                                If ForceScale < 1 Then ForceScale += 0.015
                            Else
                                Dim forward2 As Vector3 = Vector3.Normalize(user.GetOffsetInWorldCoords(Vector3.RelativeFront) - user.Position) * 5.0F * CSng(GetAirThrust())
                                Dim newVel2 As Vector3 = GetJumpVelocity() + forward2
                                ' The downward push applies only while falling slower than 50
                                ' times GetForceFactor. Vertical speed is kept and horizontal
                                ' speed is replaced.
                                If user.Velocity.Z > -50.0 * GetForceFactor() Then
                                    ApplyLaunchForce(user, Vector3.WorldDown * CSng(ForceScale) * 10.0F, Vector3.Zero)
                                End If
                                newVel2.Z = user.Velocity.Z

                                user.Velocity = newVel2


                                If ForceScale < 1 Then ForceScale += 0.01
                            End If
                        Else
                            If System.Math.Abs(user.Velocity.Z) > 1.0F Then
                                Dim vel As Vector3 = user.Velocity
                                vel.Z = CSng(vel.Z * 0.9)
                                user.Velocity = vel
                            End If
                        End If
                    End If
                ElseIf JumpStage = 5 Then
                    ' Stage 5 hands off to HandleJumpLanding.
                    HandleJumpLanding()
                End If
            End If


        End Sub

    End Class

End Class
