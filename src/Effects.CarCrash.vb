' Runs a multi-stage attack in which a vehicle comes out of a portal near the checked target and
' is flung at it, driven by TargetState on each update. Stage 1 spawns the vehicle and a driver
' high in the air, picks a portal spot with a clear map line to the target, and opens the portal.
' Stage 2 waits a second, then teleports the vehicle through at speed. Stage 3 waits half a
' second, revs the engine and drives it before ReleasePortal resets the state. liftThrown is
' filled at both launch steps so hits are tracked from the throw.
Imports GTA
Imports GTA.Math
Imports GTA.Native

Partial Public Class PortalScript
    Inherits Script

    Partial Public Class Effects

        ''' <summary>
        ''' Called repeatedly, and each call does at most one stage step, so the waits are real time
        ''' measured from _stageStartTime. The stones glow on every call while a stage is active.
        ''' </summary>
        Private Sub UpdateCarCrash()
            If TargetState > 0 Then
                realityStone.StartGlow()
                spaceStone.StartGlow()
                If TargetState = 1 Then
                    Dim vehicleModel As Model = PickCarCrashModel()
                    vehicleModel.Request()
                    ' The vehicle is created 500 units above the creation point, out of view. If
                    ' it fails to exist, TargetState stays 1 and the next call tries again.
                    _liftVehicle = World.CreateVehicle(vehicleModel, THelper.getCreationPos(150.0, 15.0, True) + Vector3.WorldUp * 500.0F, 0.0F)
                    ' Yields one frame so the newly created entity can be checked and used.
                    Script.Wait(0)
                    If THelper.Exists(_liftVehicle) Then
                        'add driver decoration
                        Dim driverModel As Model = PickDriverModel()
                        _driver = THelper.createPedInsideVeh(driverModel.Hash, _liftVehicle, THelper.pedType.Human, VehicleSeat.Driver)
                        Script.Wait(0)
                        If THelper.Exists(_driver) Then
                            _driver.IsVisible = True
                            THelper.MarkAsNoLongerNeeded(_driver, 10000)
                        End If

                        THelper.MarkAsNoLongerNeeded(_liftVehicle, 10000)
                        Me.pointUserToCoord(Me.CheckedTarget.Position)
                        Dim targCoords As Vector3 = CheckedTarget.Position
                        ' The heading is the attack direction turned by 0 to 90 degrees, with a
                        ' further 0 to 180 degrees added half the time, so the portal side varies.
                        Dim portalOffHeading As Double = THelper.directionToHeading(Me.attackDir) + 90.0 * _random.NextDouble()
                        If _random.NextDouble() < 0.5 Then portalOffHeading += 180.0 * _random.NextDouble()

                        Dim spawnOffsetDist As Double = 10.0
                        Dim liftHeight As Double = 10.0
                        ' Both values scale with the model size, for example a length of 5 gives a
                        ' portal scale of 0.75 and a lift height of 9.25.
                        Dim portalScale As Double = vehicleModel.GetDimensions().Length() * 0.15
                        liftHeight = vehicleModel.GetDimensions().Length() * 1.85
                        targCoords += Vector3.WorldUp * CSng(liftHeight)
                        If _liftVehicle.Model.IsPlane Then spawnOffsetDist = 30.0
                        Dim portalPos As Vector3 = targCoords + (THelper.HeadingToDirection(portalOffHeading) * CSng(spawnOffsetDist))
                        Dim rayRes As RaycastResult = World.Raycast(Me.CheckedTarget.Position, portalPos, IntersectOptions.Map, Me.CheckedTarget)
                        Dim tries As Byte = 0
                        ' Turns the portal 45 degrees around the target until the map no longer
                        ' blocks the line from the target. Once tries passes 8, the portal sits
                        ' straight above the target.
                        While rayRes.DitHitAnything
                            portalOffHeading += 45.0
                            portalPos = targCoords + (THelper.HeadingToDirection(portalOffHeading) * CSng(spawnOffsetDist))
                            tries += CByte(1)
                            If tries > 8 Then portalPos = targCoords : Exit While
                            rayRes = World.Raycast(Me.CheckedTarget.Position, portalPos, IntersectOptions.Map, Me.CheckedTarget)
                        End While

                        ' Only cars, on half of the attempts and when the target is not in the
                        ' air, try a street point instead. It must be more than 5 units from the
                        ' target with a clear line from 1 unit above it, and the portal is then
                        ' raised 3 units.
                        If _liftVehicle.Model.IsCar AndAlso _random.NextDouble() < 0.5 AndAlso Not THelper.isEntInAir(Me.CheckedTarget) Then
                            Dim streetPos As Vector3 = World.GetNextPositionOnStreet(portalPos)
                            If streetPos.DistanceTo(CheckedTarget.Position) > 5.0F Then
                                rayRes = World.Raycast(streetPos + Vector3.WorldUp, CheckedTarget.Position, IntersectOptions.Map, Me.CheckedTarget)
                                If Not rayRes.DitHitAnything Then portalPos = streetPos + (Vector3.WorldUp * 3.0F)
                            End If
                        End If

                        targCoords = portalPos

                        ' The portal faces from its own position toward the target's current
                        ' position.
                        _portal = createPortal(targCoords, Vector3.Normalize(CheckedTarget.Position - targCoords), False, targCoords, portalScale)
                        _portal.bAttackMode = True
                        _portal.startOpenFX()
                        _portal.open()

                        TargetState = 2
                        With liftThrown
                            .liftedEntity = _liftVehicle
                            .launchedTime = Now
                            .launchStrikeSeconds = 5.0
                            .launched_hits.Clear()
                        End With

                        _stageStartTime = Now
                    End If

                ElseIf TargetState = 2 Then
                    Dim timePassd As TimeSpan = Now.Subtract(_stageStartTime)
                    ' Launch waits more than 1000 ms after the portal opened.
                    If timePassd.TotalMilliseconds > 1000.0 Then
                        'activate thrown veh alarm
                        Dim vel As Vector3 = Vector3.Normalize((Me.CheckedTarget.Position + (CheckedTarget.Velocity * 0.35F)) - _portal.destPos)
                        Native.Function.Call(CType(1028689870813569457L, Hash), _liftVehicle, 200.0)
                        _liftVehicle.StartAlarm()
                        Dim speedCoef As Double = 1.0
                        If TargetPhase = 2 Then speedCoef = 1.5
                        ' Speed is at least 45, or twice the target speed if higher, times 1.5 in
                        ' phase 2. For example, a target speed of 30 gives 60, or 90 in phase 2.
                        _portal.teleportToDest(Me._liftVehicle, vel * System.Math.Max(45.0F, Me.CheckedTarget.Velocity.Length() * 2.0F) * CSng(speedCoef), vel)
                        _liftVehicle.Rotation = THelper.directionToRotation(vel, 0.0)
                        _liftVehicle.ApplyForce(vel * 1.0F, Vector3.WorldEast + Vector3.WorldNorth)
                        Native.Function.Call(Hash.START_VEHICLE_HORN, _liftVehicle, 3000, 0, False)

                        ' Resets the strike window so the 5 seconds and the hit list count from
                        ' the actual launch.
                        With liftThrown
                            .liftedEntity = _liftVehicle
                            .launchedTime = Now
                            .launchStrikeSeconds = 5.0
                            .launched_hits.Clear()
                        End With
                        TargetState = 3
                        _stageStartTime = Now
                    End If

                ElseIf TargetState = 3 Then
                    Dim timePassd As TimeSpan = Now.Subtract(_stageStartTime)
                    ' After 500 ms the driver is put in the user's relationship group and told to
                    ' accelerate hard for 5000 ms, then the portal is released.
                    If timePassd.TotalMilliseconds > 500.0 Then
                        If THelper.Exists(Me._liftVehicle) Then
                            Me._liftVehicle.EngineRunning = True
                            Me._liftVehicle.CurrentRPM = 5000.0F
                            Native.Function.Call(Hash.START_VEHICLE_HORN, _liftVehicle, 3000, 0, False)
                            If THelper.Exists(_driver) Then
                                _driver.AlwaysKeepTask = True
                                _driver.RelationshipGroup = user.RelationshipGroup
                                THelper.taskVehTempAction(_driver, _liftVehicle, THelper.vehTempAction.accelerate_fast, 5000)
                                _driver.IsVisible = True
                            End If
                        End If
                        ReleasePortal()
                    End If
                End If
            End If

        End Sub

        ''' <summary>
        ''' Does nothing when no stage is active. Otherwise it returns the effect to idle and
        ''' removes the portal once.
        ''' </summary>
        Private Sub ReleasePortal()
            If TargetState > 0 Then
                TargetState = 0
                If _portal IsNot Nothing Then
                    _portal.remove()
                    _portal = Nothing
                End If
            End If
        End Sub

        ''' <summary>
        ''' Picks one of two model hashes uniformly, since the upper bound of Next is exclusive, and
        ''' requests the model so it can be loaded before the ped is created.
        ''' </summary>
        Private Function PickDriverModel() As Model
            Dim modelHashes = New List(Of Integer)
            modelHashes.Add(New Model(TokenDecoder.LiftModelA).Hash)

            modelHashes.Add(New Model(TokenDecoder.LiftModelB).Hash)
            Dim driverModel As Model
            driverModel = New Model(modelHashes(_random.Next(0, modelHashes.Count)))

            driverModel.Request()

            Return driverModel
        End Function

    End Class

End Class
