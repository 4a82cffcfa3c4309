' Handles the shockwave and glove attacks. PushNearbyEntities collects props, vehicles and peds
' around the user's left hand, within a radius set by intensity. It shoves each one away from a
' point below the hand: vehicles are damaged, peds are ragdolled and shot, and the force falls off
' with distance. SpawnImpactEffects places particle bursts and ground decals at that hand
' position. gloveShoot only sets _beamStage to 1 and flags an explosion, which
' gloveShoot_inProgress then reports. StopGloveAnims resets _animStage and clears tracked
' particles.
Imports GTA
Imports GTA.Math
Imports GTA.Native

Partial Public Class PortalScript
    Inherits Script

    Partial Public Class Effects

        ''' <summary>
        ''' The time the current glove shot began, stamped by gloveShoot.
        ''' </summary>
        Private timeGloveShootStart As DateTime

        Private Sub PushNearbyEntities(intensity As Double)
            ' For example, intensity 1 gives a radius of 35, and intensity 3 gives 105, capped at
            ' 100. Props are searched within at most 25.
            Dim radius = System.Math.Min(100, 35 * intensity)

            Dim targets = New List(Of Entity)()

            Dim explPos = user.GetBoneCoord(Bone.IK_L_Hand)

            SpawnImpactEffects(explPos, intensity, False)

            For Each prop As Prop In World.GetNearbyProps(explPos, CSng(System.Math.Min(25, radius)))
                ' Each candidate is checked in its own Try, so one failing entity does not stop
                ' the scan.
                Try
                    If (IsValidTarget(prop)) Then
                        targets.Add(prop)
                    End If
                Catch
                End Try
            Next

            For Each veh As Vehicle In World.GetNearbyVehicles(explPos, CSng(radius))
                Try
                    If (IsValidTarget(veh)) Then
                        targets.Add(veh)
                    End If
                Catch
                End Try
            Next

            For Each ped As Ped In World.GetNearbyPeds(explPos, CSng(radius))
                Try
                    If (IsValidTarget(ped)) Then
                        targets.Add(ped)
                    End If
                Catch
                End Try
            Next

            For Each ent As Entity In targets
                Try

                    If (THelper.Exists(ent)) Then
                        If THelper.isVehicle(ent) AndAlso intensity > 0.5 Then
                            ' Vehicles are passed to the train derail call only above intensity
                            ' 0.5.
                            _derailTrain.derailTrain(ent, user, False)
                        End If

                        ' Pushing away from a point 0.5 m below the hand gives entities level with
                        ' the hand an upward component.
                        Dim vDir As Vector3 = Vector3.Normalize(ent.Position -
                                                                (explPos + Vector3.WorldDown * 0.5F))

                        Dim distance = ent.Position.DistanceTo(explPos)

                        ' fDist falls linearly from 1 at the hand to a floor of 0.25. With radius
                        ' 35, an entity 14 m away gets 0.6, and one 30 m away gets 0.25.
                        Dim fDist As Double = System.Math.Max(0.25, 1 - (distance / radius))

                        ' Others get 1.5×, the player in a vehicle 0.45×, and the player on foot
                        ' 0.7×. So the 0.6 above becomes 0.9 for another entity.
                        If (ent.Handle <> Game.Player.Character.Handle) Then
                            fDist *= 1.5
                        ElseIf THelper.Exists(Game.Player.Character.
                            CurrentVehicle) Then
                            fDist *= 0.45
                        Else
                            fDist *= 0.7
                        End If

                        If (THelper.isPed(ent)) Then
                            ' A ped in a vehicle is not shot. Instead, above 0.7 each of its
                            ' vehicle's eight doors breaks with chance 0.25.
                            Dim veh As Vehicle = THelper.getPedVehicle(ent)
                            If THelper.Exists(veh) Then
                                If (fDist > 0.7) Then
                                    For i As Short = 0 To 7
                                        If _random.NextDouble() < 0.25 Then veh.BreakDoor(CType(
                                                                          i, VehicleDoor))
                                    Next
                                End If
                            Else
                                If (intensity > 0.4 _
                                    OrElse ent.Position.
                                    DistanceTo(explPos) < 5) Then
                                    THelper.setPedToRagdoll(CType(ent, Ped), 1000, 1000, 0, True, True, False)
                                End If
                                ' Damage is 500 × fDist × intensity. With fDist 0.9 and intensity
                                ' 1 that is 450.
                                ShootPed(CType(ent, Ped), CInt(500 * fDist * intensity))
                            End If
                        ElseIf THelper.isVehicle(ent) Then
                            ' Damage is applied where the hand is, in the vehicle's own
                            ' coordinates, with amount 200 × fDist. A value of 0.9 gives 180.
                            Dim oPos As Vector3 = ent.GetOffsetFromWorldCoords(explPos)
                            Native.Function.Call(
                                Hash.SET_VEHICLE_DAMAGE, ent, oPos.X, oPos.Y, oPos.Z, 200 * fDist,
                                200 * fDist, 1)


                            If (fDist > 0.8) Then
                                For i As Short = 0 To 7
                                    If _random.NextDouble() < 0.25 Then
                                        DirectCast(ent, Vehicle).BreakDoor(CType(
                                           i, VehicleDoor))
                                    End If
                                Next
                            End If
                            ' The player's own current vehicle is never exploded.
                            If (fDist > 0.8 AndAlso intensity > 0.4 AndAlso (Not THelper.Exists(Game.Player.Character.CurrentVehicle) OrElse
                                                                         Game.Player.Character.CurrentVehicle.Handle <> ent.Handle)) Then
                                CType(ent, Vehicle).Explode()
                            End If
                        End If

                        ' Velocity is set to 45 × intensity × fDist along vDir, for example 40.5
                        ' for intensity 1 and fDist 0.9. The same vector, plus up, is then applied
                        ' as a force at an offset.
                        Dim dForce = 45 * intensity

                        Dim forceV = vDir * CSng(dForce) * CSng(fDist)
                        ent.Velocity = forceV
                        ent.ApplyForce(forceV + Vector3.WorldUp,
                                       Vector3.WorldEast + Vector3.WorldNorth)
                    End If
                Catch
                End Try
            Next
        End Sub


        ''' <summary>
        ''' The list is cleared after removal, so no handle is removed twice.
        ''' </summary>
        Private Sub RemoveTrackedEffects()
            For Each ptfxHandle As Integer In _particleHandles
                THelper.ptfx_remove(ptfxHandle, False)
            Next
            _particleHandles.Clear()
        End Sub

        Private Sub StopGloveAnims()
            ' Does nothing when _animStage is already 0. The stage is reset before the cleanup.
            If (_animStage > 0) Then

                _animStage = 0
                RemoveTrackedEffects()

                THelper.anim_stopPedAnim(user, TokenDecoder.GloveAnimDict1, TokenDecoder.GloveAnimName1, 2)
                THelper.anim_stopPedAnim(user, TokenDecoder.GloveAnimDict2, TokenDecoder.GloveAnimName2, 2)
                THelper.anim_stopPedAnim(user, TokenDecoder.GloveAnimDict3, TokenDecoder.GloveAnimName3, 2)
            End If
        End Sub

        Private Sub SpawnImpactEffects(origin As Vector3, intensity As Double, waterSplash As Boolean)
            ' The ground is searched from 0.2 m above the origin.
            Dim groundPos = THelper.getGroundPos(origin + Vector3.WorldUp * 0.2F)

            ' Particles are spawned only within 45 m of the camera. Decals are placed at any
            ' distance.
            If (groundPos.DistanceTo(THelper.getPlayerCamPos()) < 45) Then

                If (THelper.checkPTFXPropAux()) Then
                    Dim fOff As Double = 0
                    ' One burst is spawned per 0.3 step of fOff up to intensity, each placed fOff
                    ' out from the ground point. Intensity 1 gives bursts at 0, 0.3, 0.6 and 0.9.
                    While fOff <= intensity
                        THelper.ptfx_triggerOnEntity(THelper.ptfxPropAux, TokenDecoder.ExplosionVfx, TokenDecoder.ExplosionSound,
                                             THelper.ptfxPropAuxGetOffset(groundPos.Around(CSng(fOff)) + Vector3.WorldUp * 0.1F),
                                             New Vector3(0, 0, 0), intensity * 3, 1)
                        fOff += 0.3
                    End While
                End If
            End If

            ' Above intensity 2, a single decal of size 2 × intensity is placed, for example 6 at
            ' intensity 3. On land the concrete decal types are registered first.
            If (intensity > 2) Then
                If (Not waterSplash) Then
                    THelper.addTempDecalType(THelper.TDecalTypes.bang_concrete_bang)
                    THelper.addTempDecalType(THelper.TDecalTypes.bang_concrete_bang2)
                    THelper.addTempDecalType(THelper.TDecalTypes.weapImpact_melee_concrete)
                    THelper.addDecal2(groundPos, THelper.TDecalTypes.bang_concrete_bang, intensity * 2, intensity * 2, 20, 1, 0.1, 0.1, 0.1)
                Else
                    THelper.addDecal2(groundPos, THelper.TDecalTypes.splatters_water, intensity * 2, intensity * 2, 20, 1, 0.1, 0.1, 0.1)
                End If
            Else
                ' At or below intensity 2, dOff takes -0.1, 0 and 0.1. Each pass places a random
                ' decal of size 5 × intensity and, on land, a bullet decal of size 1.5 ×
                ' intensity.
                Dim dOff As Double = -0.1
                While dOff <= 0.1
                    Dim decalTypes As New List(Of THelper.TDecalTypes)
                    If (Not waterSplash) Then
                        decalTypes.Add(THelper.TDecalTypes.bang_concrete_bang)
                        decalTypes.Add(THelper.TDecalTypes.bang_concrete_bang2)
                        decalTypes.Add(THelper.TDecalTypes.weapImpact_melee_concrete)
                    Else
                        decalTypes.Add(THelper.TDecalTypes.splatters_water)
                    End If

                    THelper.addDecal(groundPos + Vector3.WorldUp * CSng(dOff), decalTypes(_random.Next(0, decalTypes.Count)),
                             intensity * 5, intensity * 5, 20, 1, 0.1, 0.1, 0.1)
                    If (Not waterSplash) Then
                        THelper.addDecal(groundPos + Vector3.WorldUp * CSng(dOff), THelper.TDecalTypes.bang_bullet_bang, intensity * 1.5, intensity * 1.5, 20, 1, 0.1, 0.1, 0.1)
                    End If
                    dOff += 0.1
                End While
            End If
        End Sub

        Public Sub gloveShoot()
            ' Nothing happens while an attack is in progress or a beam stage is already set.
            If (Not attackInProgress()) Then
                If (_beamStage = 0) Then
                    _beamStage = 1

                    StopAnims()

                    ' A jumping user's tasks are cleared at once.
                    If (bJumping) Then
                        user.Task.ClearAllImmediately()
                    End If
                    _explosionPending = True
                    _attackRequested = False

                    timeGloveShootStart = Now
                End If
            End If
        End Sub

        Public Function gloveShoot_inProgress() As Boolean
            ' Any non-zero beam stage counts as in progress.
            Return _beamStage > 0
        End Function

    End Class
End Class
