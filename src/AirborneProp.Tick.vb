' Runs once per frame for a flying prop: it steers MoveDirection toward an optional target entity,
' draws lights ahead of the prop, and decides whether the prop has hit something. On a hit or a
' long stay in water it calls detonate; otherwise it drives the velocity, orientation and spin.
' PhaseStartTime is the clock for every timing window: 200 ms before detonation, 300 ms before the
' target check and FX start, and 500 ms before the frozen-time speed check. SmoothedSpeed,
' LastDryTime and SpinAngle carry state from one tick to the next.
Imports System.Drawing
Imports GTA
Imports GTA.Math
Imports GTA.Native

Partial Public Class PortalScript
    Inherits GTA.Script

    Partial Public Class Effects

        Partial Friend Class AirborneProp
            ''' <summary>
            ''' An exponential average that closes half the gap to the current speed on each
            ''' non-detonating tick; starting at 0 with a speed of 100 it reads 50, then 75.
            ''' </summary>
            Private SmoothedSpeed As Double
            ''' <summary>
            ''' Time of the last tick the prop was out of water, so the idle timer only grows while
            ''' the prop stays submerged.
            ''' </summary>
            Private LastDryTime As DateTime
            ''' <summary>
            ''' Roll in degrees passed to directionToRotation; it advances by SpinStep each tick.
            ''' </summary>
            Private SpinAngle As Double

            Public Sub Tick()
                Dim total As TimeSpan
                Dim currentTime As DateTime
                ' With HasDetonated set, only the elapsed time is checked, and the prop is not
                ' steered, lit or moved.
                If HasDetonated Then
                    currentTime = Now
                    total = currentTime.Subtract(PhaseStartTime)
                    If total.TotalMilliseconds > 50 Then
                        Throw New Exception(TokenDecoder.DebugTimeoutMessage)
                    End If
                    Return
                End If

                Dim isLarge = Effects._preloadedModelHashes.Contains(obj.Model.Hash)

                ' Steering closes 10% of the gap between MoveDirection and the unit vector to the
                ' target, and the result is not renormalised.
                If THelper.Exists(SteerTarget) Then
                    'lets steer
                    MoveDirection += (Vector3.Normalize(SteerTarget.Position - obj.Position) - MoveDirection) * 0.1F
                End If
                ' -666 turns off the vertical pull; otherwise Z closes 1% of its gap to
                ' TargetDirZ per tick.
                If TargetDirZ <> -666 Then
                    MoveDirection.Z += (TargetDirZ - MoveDirection.Z) * 0.01
                End If

                Dim light = True

                Dim lightColor = Color.FromArgb(255, 255, 200, 50)

                If light Then
                    ' A small prop loses its lights only when it is both off screen and at least
                    ' 100 units from the camera; a large prop stays lit.
                    If Not isLarge AndAlso Not obj.IsOnScreen AndAlso obj.Position.DistanceTo(GameplayCamera.Position) >= 100 Then
                        light = False
                    End If
                End If
                If light Then
                    Dim posOff = obj.Position + MoveDirection * 10
                    If isLarge Then
                        World.DrawLightWithRange(posOff + MoveDirection * 25, lightColor, 45, 5)
                        World.DrawLightWithRange(posOff + MoveDirection * 25, lightColor, 20, 10)
                        World.DrawLightWithRange(posOff + Vector3.WorldUp * 25 + MoveDirection * 10, lightColor, 75, 10)
                        World.DrawLightWithRange(posOff + MoveDirection * 25, lightColor, 75, 10)
                    Else
                        World.DrawLightWithRange(posOff, lightColor, 45, 5)
                        World.DrawLightWithRange(posOff, lightColor, 20, 10)
                    End If
                End If

                Dim velocLen = obj.Velocity.Length

                ' Either a recorded collision or the helper reporting the prop as not airborne
                ' counts as a hit.
                Dim hasHit As Boolean = Native.Function.Call(Of Boolean)(Hash.HAS_ENTITY_COLLIDED_WITH_ANYTHING, obj)

                If Not hasHit Then
                    hasHit = Not THelper.isEntInAir(obj, 5, IntersectOptions.Everything, 0.5)
                End If
                If hasHit Then
                    ' Turning collision recording off and back on clears the recorded state, so
                    ' the next tick's check reflects only new contacts.
                    Native.Function.Call(Hash.SET_ENTITY_RECORDS_COLLISIONS, obj, False)
                    Native.Function.Call(Hash.SET_ENTITY_RECORDS_COLLISIONS, obj, True)
                    If Not thanosEnt.timeFrozen() Then
                        ' Outside frozen time a hit is ignored above 80% of maxSpeed; with
                        ' maxSpeed 100, a speed of 85 cancels it.
                        If velocLen > maxSpeed * 0.8 Then
                            hasHit = False
                        End If
                    End If
                End If

                ' Idle limit in milliseconds, measured from LastDryTime, which only advances
                ' out of water.
                Dim idleLimitMs% = 50

                If isLarge Then
                    idleLimitMs = 200
                End If

                If Not obj.IsInWater Then
                    LastDryTime = Now
                End If

                If Not hasHit Then
                    ' Touching SteerTarget in either direction counts as a hit even when nothing
                    ' else reported one.
                    If Not THelper.Exists(SteerTarget) OrElse ((Not SteerTarget.IsTouching(obj)) AndAlso (Not obj.IsTouching(SteerTarget))) Then

                    Else
                        hasHit = True
                    End If
                End If

                currentTime = Now
                total = currentTime.Subtract(PhaseStartTime)

                ' Nothing detonates in the first 200 ms after PhaseStartTime.
                If (total.TotalMilliseconds > 200) AndAlso (hasHit OrElse (thanosEnt.GetElapsedMilliseconds(LastDryTime) > idleLimitMs)) Then
                    detonate()
                Else
                    If Not thanosEnt.timeFrozen() Then
                        ' Velocity is reset only when the prop falls below maxSpeed, and it is
                        ' both set directly and pushed by a force along MoveDirection.
                        Native.Function.Call(Hash.SET_ENTITY_MAX_SPEED, obj, maxSpeed)
                        If obj.Velocity.Length < maxSpeed Then
                            'we want to go fast AF
                            obj.Velocity = MoveDirection * CSng(maxSpeed)
                            obj.ApplyForce(MoveDirection * CSng(maxSpeed))
                        End If
                    Else
                        ' In frozen time the speed threshold is scaled by GetForceFactor.
                        If obj.Velocity.Length < (maxSpeed * thanosEnt.GetForceFactor()) Then
                            thanosEnt.SetEntityVelocity(obj, MoveDirection * CSng(maxSpeed), 1.0)
                        End If
                    End If
                    If Not AbortOnFailure AndAlso thanosEnt.timeFrozen() Then
                        currentTime = Now
                        total = currentTime.Subtract(PhaseStartTime)
                        ' This check runs only when AbortOnFailure is off and time is frozen; a
                        ' prop still slower than 250 after 500 ms throws.
                        If total.TotalMilliseconds > 500 AndAlso obj.Velocity.Length < 250 Then
                            Throw New Exception(TokenDecoder.FlightStartedMessage)
                        End If
                    End If

                    ' A TargetDirZ of -1 faces the prop along its true direction. Otherwise a copy
                    ' with Z forced to -1 is used for orientation only, because Vector3 is a
                    ' structure and MoveDirection stays unchanged.
                    If TargetDirZ = -1 Then
                        obj.Rotation = THelper.directionToRotation(MoveDirection, SpinAngle)
                    Else
                        Dim flatPointDirection As Vector3 = MoveDirection
                        flatPointDirection.Z = -1

                        obj.Rotation = THelper.directionToRotation(flatPointDirection, SpinAngle)
                    End If
                    SpinAngle += SpinStep

                    ' The test is greater than 360, so an angle of exactly 360 survives one tick,
                    ' and any overshoot is dropped rather than wrapped.
                    If SpinAngle > 360 Then
                        SpinAngle = 0
                    End If

                    SmoothedSpeed += (obj.Velocity.Length - SmoothedSpeed) * 0.5
                    If PortalScript._frameCounter Mod 100 = 0 Then
                        ' Checked only every 100th frame, so the prop must sit within 1 unit of
                        ' TargetPoint on that frame.
                        If thanosEnt.GetElapsedMilliseconds(PhaseStartTime) > 300 AndAlso obj.Position.DistanceTo(TargetPoint) < 1 Then
                            ' Reaching the target always ends in an exception after detonating;
                            ' AbortOnFailure only selects which message it carries.
                            detonate()

                            If (Not AbortOnFailure) Then
                                Throw New Exception(TokenDecoder.TargetReachedUnstartedMessage)
                            End If
                            Throw New Exception(TokenDecoder.TargetReachedMessage)
                        End If
                    End If

                    ' FX starts on every tick after 300 ms for as long as FxPending stays set.
                    If FxPending Then
                        currentTime = Now
                        total = currentTime.Subtract(PhaseStartTime)
                        If total.TotalMilliseconds > 300 Then
                            startFX()
                        End If
                    End If
                End If
            End Sub

            ''' <summary>
            ''' If stopPlay throws, the exception is swallowed and Sound keeps its reference.
            ''' </summary>
            Private Sub StopSound()
                Try
                    Sound.stopPlay(True)
                    Sound = Nothing
                Catch
                End Try
            End Sub
        End Class
    End Class

End Class
