' Runs a one-time detonation for an airborne prop. It silences the prop's sound and marker, then
' adds an explosion, a scorch decal and impact particles, all scaled by whether the model hash is
' in _preloadedModelHashes. Next it pushes and damages nearby props, vehicles and peds, and may
' scatter fragment props, with large fragments queued in _activeEffects as new AirborneProp
' instances. Finally it pins or hides the prop at the ground point, plays ground effects and a
' script fire, and releases the prop. DetonateStarted guards entry, while HasDetonated and
' PhaseStartTime are written only after every step has finished. Script.Wait(0) runs once per
' spawned fragment and once in the ground push, so a single call can span several game frames.
Imports GTA
Imports GTA.Math
Imports GTA.Native

Partial Public Class PortalScript
    Inherits Script

    Partial Public Class Effects
        Partial Friend Class AirborneProp

            ''' <summary>
            ''' DetonateStarted is set before any work, so later calls do nothing. Because
            ''' everything sits in one Try with an empty Catch, a failure partway stops the
            ''' remaining steps and the flag stays set.
            ''' </summary>
            Public Sub detonate()
                If Not DetonateStarted Then
                    DetonateStarted = True
                    Try
                        StopSound()
                        THelper.stopSound(SoundHandle)
                        THelper.releaseSoundID(SoundHandle, True, False)
                        ' The blip is removed only if THelper.blipExists reports it, so a marker
                        ' that is already gone does not throw into the outer Catch and skip every
                        ' later step.
                        If THelper.blipExists(Marker) Then
                            Marker.Remove()
                        End If
                        ' isLarge drives nearly every later size choice: explosion strength, decal
                        ' size, push range and force, fragment count, ground effect scale and
                        ' ExplosionDelay. inWater is read once here, so the splash, explosion and
                        ' impact branches all agree on it.
                        Dim isLarge As Boolean = _preloadedModelHashes.Contains(Me.obj.Model.Hash)
                        Dim inWater As Boolean = Me.obj.IsInWater
                        If isLarge Then
                            THelper.play3DSound(_resourcesPath & TokenDecoder.ExplosionSoundName & _soundSuffix, Me.obj, False, 2, 2000, False, False)
                        End If
                        If Not isLarge Then
                            ' Both sizes use the Train explosion type, with 0.25 and 0.1 for a
                            ' small prop and 10 and 2 for a large one. The fifth argument is Not
                            ' inWater, so a prop in water passes False there.
                            THelper.addExplosion(Me.obj.Position, THelper.TExplosionType.Train, 0.25, 0.1, Not inWater, True, Nothing)
                        Else
                            THelper.addExplosion(Me.obj.Position, THelper.TExplosionType.Train, 10, 2, Not inWater, True, Nothing)
                        End If
                        ' The ray goes 25 units straight down against the map only and excludes
                        ' the prop itself, so a prop detonating more than 25 units above ground
                        ' leaves no decal.
                        Dim ray As RaycastResult = World.Raycast(Me.obj.Position, Me.obj.Position + Vector3.WorldDown * 25, IntersectOptions.Map, Me.obj)
                        If ray.DitHitAnything Then
                            ' d is 0 to 5 because the upper bound is exclusive, so a small decal
                            ' is 15 to 20 units square and a large one 35 to 40. For example, d =
                            ' 3 gives 18 by 18.
                            Dim d As Integer = _random.Next(0, 6)
                            If isLarge Then
                                THelper.addDecal(ray.HitCoords, THelper.TDecalTypes.bang_concrete_bang, 35 + d, 35 + d, 20, 0.5, 0.1, 0.1, 0.1)
                            Else
                                THelper.addDecal(ray.HitCoords, THelper.TDecalTypes.bang_concrete_bang, 15 + d, 15 + d, 20, 0.5, 0.1, 0.1, 0.1)
                            End If
                        End If
                        Dim playedPFX As Boolean = True
                        ' playedPFX is True here, so out of water the impact effect plays when the
                        ' prop is large, on screen, or within 15 units of the gameplay camera.
                        If Not inWater AndAlso (isLarge OrElse (playedPFX AndAlso (Me.obj.IsOnScreen OrElse Me.obj.Position.DistanceTo(GameplayCamera.Position) < 15))) Then
                            ' When the auxiliary prop is available, the effect is triggered on it
                            ' at an offset derived from this prop's position; otherwise it is
                            ' triggered on the prop itself. The splash below uses the same
                            ' fallback.
                            If THelper.checkPTFXPropAux() Then
                                THelper.ptfx_triggerOnEntity(THelper.ptfxPropAux, TokenDecoder.ImpactAuxFxAsset, TokenDecoder.ImpactAuxFxName, THelper.ptfxPropAuxGetOffset(Me.obj.Position), Vector3.Zero, EffectScale * 0.5, 1.0)
                            Else
                                THelper.ptfx_triggerOnEntity(Me.obj, TokenDecoder.ImpactFxAsset, TokenDecoder.ImpactFxName, Vector3.Zero, Vector3.Zero, EffectScale * 0.5, 1.0)
                            End If
                        End If
                        If inWater Then
                            ' In water the prop is frozen, turned to face MoveDirection, hidden
                            ' and stripped of collision before the splash plays. The splash scale
                            ' is 2, or 7 for a large model.
                            Me.obj.FreezePosition = True
                            Me.obj.Rotation = THelper.directionToRotation(MoveDirection, 0)
                            Me.obj.IsVisible = False
                            THelper.setCollision(Me.obj, False, True)
                            Dim ptfxSize As Double = 2.0
                            If isLarge Then
                                ptfxSize = 7.0
                            End If
                            If THelper.checkPTFXPropAux() Then
                                THelper.ptfx_triggerOnEntity(THelper.ptfxPropAux, TokenDecoder.SplashAuxFxAsset, TokenDecoder.SplashAuxFxName, THelper.ptfxPropAuxGetOffset(Me.obj.Position), Vector3.Zero, ptfxSize, 1.0)
                            Else
                                THelper.ptfx_triggerOnEntity(Me.obj, TokenDecoder.SplashFxAsset, TokenDecoder.SplashFxName, Vector3.Zero, Vector3.Zero, ptfxSize, 1.0)
                            End If
                        End If
                        ' Large models push out to 100 units with force 30. Models not in
                        ' _extraModels use 10 units and force 10. Models in _extraModels keep the
                        ' defaults of 15 and 3.
                        Dim pushrange As Integer = 15
                        Dim pushForce As Double = 3.0
                        If isLarge Then
                            pushrange = 100
                            pushForce = 30.0
                        ElseIf Not _extraModels.Contains(Me.obj.Model) Then
                            pushrange = 10
                            pushForce = 10.0
                        End If
                        Dim nearbyEntities As New List(Of Entity)
                        ' Props are gathered within Min(25, pushrange), so a large blast still
                        ' collects props only within 25 units while vehicles and peds use the full
                        ' 100. A throw from IsValidTarget skips just that one candidate.
                        For Each nearbyProp As Prop In World.GetNearbyProps(Me.obj.Position, System.Math.Min(25, pushrange))
                            Try
                                If thanosEnt.IsValidTarget(nearbyProp) Then
                                    nearbyEntities.Add(nearbyProp)
                                End If
                            Catch
                            End Try
                        Next
                        For Each nearbyVeh As Vehicle In World.GetNearbyVehicles(Me.obj.Position, pushrange)
                            Try
                                If thanosEnt.IsValidTarget(nearbyVeh) Then
                                    nearbyEntities.Add(nearbyVeh)
                                End If
                            Catch
                            End Try
                        Next
                        For Each nearbyPed As Ped In World.GetNearbyPeds(Me.obj.Position, pushrange)
                            Try
                                If thanosEnt.IsValidTarget(nearbyPed) Then
                                    nearbyEntities.Add(nearbyPed)
                                End If
                            Catch
                            End Try
                        Next
                        ' Each entity runs in its own Try, so a failure on one leaves the rest
                        ' unaffected. The prop itself is skipped by comparing handles.
                        For Each nearbyEntity As Entity In nearbyEntities
                            Try
                                If THelper.Exists(nearbyEntity) AndAlso nearbyEntity.Handle <> Me.obj.Handle Then
                                    ' Vehicles closer than 15 units are passed to
                                    ' _derailTrain.derailTrain along with thanosEnt.user, before
                                    ' any damage or push is applied.
                                    If THelper.isVehicle(nearbyEntity) AndAlso nearbyEntity.Position.DistanceTo(Me.obj.Position) < 15 Then
                                        _derailTrain.derailTrain(nearbyEntity, thanosEnt.user, False)
                                    End If
                                    ' The direction aims one unit above the target. After
                                    ' normalizing, its Z is raised to at least 0.5, which lifts
                                    ' flat pushes upward and can make the vector longer than one.
                                    Dim dir As Vector3 = Vector3.Normalize(nearbyEntity.Position + Vector3.WorldUp - Me.obj.Position)
                                    Dim dist As Double = nearbyEntity.Position.DistanceTo(Me.obj.Position)
                                    ' Force falls linearly with distance, with a floor of 0.25.
                                    ' With pushrange 15, a distance of 6 gives 0.6, and a distance
                                    ' of 14 gives 0.067, which is raised to 0.25. The two 1.5
                                    ' factors below can lift a large blast on a non-player entity
                                    ' at distance 0 to 2.25.
                                    Dim Force As Double = System.Math.Max(0.25, 1.0 - dist / pushrange)
                                    dir.Z = CSng(System.Math.Max(0.5, dir.Z))
                                    If isLarge Then
                                        Force *= 1.5
                                    End If
                                    If nearbyEntity.Handle <> Game.Player.Character.Handle Then
                                        Force *= 1.5
                                    End If
                                    If THelper.isPed(nearbyEntity) Then
                                        ' A ped inside a vehicle is not ragdolled; instead, above
                                        ' Force 0.7 each of doors 0 to 7 breaks with a 25 percent
                                        ' chance. A ped on foot is ragdolled and passed to
                                        ' ShootPed with 1000 times Force, so Force 0.6 gives 600.
                                        Dim entVehicle As Vehicle = THelper.getPedVehicle(nearbyEntity)
                                        If THelper.Exists(entVehicle) Then
                                            If Force > 0.7 Then
                                                For i As Short = 0 To 7
                                                    If _random.NextDouble() < 0.25 Then
                                                        entVehicle.BreakDoor(CType(i, VehicleDoor))
                                                    End If
                                                Next
                                            End If
                                        Else
                                            THelper.setPedToRagdoll(CType(nearbyEntity, Ped), 1000, 1000, 0, True, True, False)
                                            thanosEnt.ShootPed(CType(nearbyEntity, Ped), CInt(1000 * Force))
                                        End If
                                    ElseIf THelper.isVehicle(nearbyEntity) Then
                                        ' Damage is applied at the prop's position expressed in
                                        ' the vehicle's local frame, with a magnitude of 500 times
                                        ' Force.
                                        Dim Offset As Vector3 = nearbyEntity.GetOffsetFromWorldCoords(Me.obj.Position)
                                        Native.Function.Call(Hash.SET_VEHICLE_DAMAGE, nearbyEntity, Offset.X, Offset.Y, Offset.Z, 500 * Force, 500 * Force, 1)
                                        If Force > 0.8 Then
                                            For i As Short = 0 To 7
                                                If _random.NextDouble() < 0.25 Then
                                                    CType(nearbyEntity, Vehicle).BreakDoor(CType(i, VehicleDoor))
                                                End If
                                            Next
                                        End If
                                        ' Above Force 0.9 the vehicle explodes, unless it is the
                                        ' one the player character currently occupies.
                                        If Force > 0.9 AndAlso (Not THelper.Exists(Game.Player.Character.CurrentVehicle) OrElse Game.Player.Character.CurrentVehicle.Handle <> nearbyEntity.Handle) Then
                                            CType(nearbyEntity, Vehicle).Explode()
                                        End If
                                        ' Above Force 0.8, three bones are damaged for each wheel
                                        ' suffix lf, lr, rr and rf. Each wheel has its own Try, so
                                        ' a missing bone skips only that wheel.
                                        If Force > 0.8 Then
                                            Dim wheels As List(Of String) = New List(Of String)
                                            wheels.Add("lf")
                                            wheels.Add("lr")
                                            wheels.Add("rr")
                                            wheels.Add("rf")
                                            For Each wheel As String In wheels
                                                Try
                                                    THelper.damageVehicleVisual2(CType(nearbyEntity, Vehicle), nearbyEntity.GetOffsetFromWorldCoords(nearbyEntity.GetBoneCoord(TokenDecoder.WheelBoneA & wheel)), 1000, 1000)
                                                    THelper.damageVehicleVisual2(CType(nearbyEntity, Vehicle), nearbyEntity.GetOffsetFromWorldCoords(nearbyEntity.GetBoneCoord(TokenDecoder.WheelBoneB & wheel)), 1000, 1000)
                                                    THelper.damageVehicleVisual2(CType(nearbyEntity, Vehicle), nearbyEntity.GetOffsetFromWorldCoords(nearbyEntity.GetBoneCoord(TokenDecoder.WheelBoneC & wheel)), 1000, 1000)
                                                Catch
                                                End Try
                                            Next
                                        End If
                                    End If
                                    ' Entities already moving at 30 or more keep their velocity.
                                    ' Others get dir times Min(30, Force times pushForce), and the
                                    ' same vector is applied as a force. For example, Force 0.6
                                    ' with pushForce 10 gives a factor of 6. The cap limits the
                                    ' factor, not the final speed, because dir may be longer than
                                    ' one.
                                    Dim velocityCeiling As Double = 30.0
                                    If nearbyEntity.Velocity.Length() < velocityCeiling Then
                                        Dim pushVelocity As Vector3 = dir * CSng(System.Math.Min(velocityCeiling, Force * pushForce))
                                        nearbyEntity.Velocity = pushVelocity
                                        nearbyEntity.ApplyForce(pushVelocity, Vector3.WorldEast + Vector3.WorldNorth)
                                    End If
                                    ' After a large blast, every entity still moving gets a trail
                                    ' effect registered through addTempFX for 5000. Peds get it on
                                    ' bone 23553; everything else gets it on the entity.
                                    If isLarge AndAlso nearbyEntity.Velocity.Length() > 0 Then
                                        If THelper.isPed(nearbyEntity) Then
                                            THelper.addTempFX(THelper.ptfx_startOnPedBone(nearbyEntity, 23553, TokenDecoder.PedTrailFxAsset, TokenDecoder.PedTrailFxName, Vector3.Zero, Vector3.Zero, 1.0, 10.0), nearbyEntity, 5000, -1, -1, True)
                                        Else
                                            THelper.addTempFX(THelper.ptfx_startOnEntity(nearbyEntity, TokenDecoder.EntityTrailFxAsset, TokenDecoder.EntityTrailFxName, Vector3.Zero, Vector3.Zero, 1.0, 10.0, False), nearbyEntity, 5000, -1, -1, True)
                                        End If
                                    End If
                                End If
                            Catch
                            End Try
                        Next
                        Dim pushGroundNotGround As Boolean = True
                        ' Fragments spawn for a large model, or for a model hash in _loadedHashes
                        ' that is on screen and within 100 units of the gameplay camera.
                        If isLarge OrElse (pushGroundNotGround AndAlso _loadedHashes.Contains(Me.obj.Model.Hash) AndAlso Me.obj.IsOnScreen AndAlso Me.obj.Position.DistanceTo(GameplayCamera.Position) < 100) Then
                            Dim gt As Boolean = False
                            Dim minFragments As Integer = 2
                            Dim maxFragments As Integer = 6
                            If isLarge Then
                                minFragments = 4
                                maxFragments = 8
                            End If
                            ' Random.Next excludes its upper bound, so num is 2..5, or 4..7 for
                            ' the large variant. The loop spawns num fragments. For example, num 4
                            ' gives a step of 90 and headings 0, 90, 180 and 270.
                            Dim num As Integer = _random.Next(minFragments, maxFragments)
                            Dim fragmentHeading As Double = 0.0
                            Dim angleStep As Double = 360 / num
                            Dim initialdir As Vector3 = THelper.RotationToDirection(Me.obj.Rotation)
                            For i As Short = 0 To CShort(num - 1)
                                Try
                                    Dim fragment As Prop
                                    If isLarge Then
                                        ' Large fragments are picked from _loadedHashes and small
                                        ' ones from _extraModels. Each is created at
                                        ' THelper.getCreationPos, then attached to the prop for
                                        ' one frame, so it starts at the prop's position when
                                        ' detached. Large fragments are stacked 0.5 units apart,
                                        ' small ones sit 0.25 units above the prop.
                                        fragment = World.CreateProp(_loadedHashes(_random.Next(0, _loadedHashes.Count)), THelper.getCreationPos(15, 15, True), False, False)
                                    Else
                                        fragment = World.CreateProp(_extraModels(_random.Next(0, _extraModels.Count)).Hash, THelper.getCreationPos(15, 15, True), False, False)
                                    End If
                                    If THelper.Exists(fragment) Then
                                        If isLarge Then
                                            fragment.AttachTo(Me.obj, 0, Vector3.WorldUp * CSng(i) * 0.5F, Vector3.Zero)
                                        Else
                                            fragment.AttachTo(Me.obj, 0, Vector3.WorldUp * 0.25F, Vector3.Zero)
                                        End If
                                        Script.Wait(0)
                                        fragment.Detach()
                                        Native.Function.Call(Hash.SET_ENTITY_MAX_SPEED, fragment, 40.0)
                                        ' fdir adds the fragment's heading direction to the prop's
                                        ' facing, then replaces Z with a random value from 0.5 to
                                        ' 1.0. The heading advances by angleStep for each
                                        ' fragment, fanning them around the prop.
                                        Dim fdir As Vector3 = initialdir + THelper.HeadingToDirection(fragmentHeading)
                                        fdir.Z = CSng(0.5 + _random.NextDouble() * 0.5)
                                        fragmentHeading += angleStep
                                        If Not isLarge Then
                                            ' A small fragment gets a single impulse. A large one
                                            ' is wrapped in a new AirborneProp with TargetDirZ -1,
                                            ' maxSpeed 80 and the same thanosEnt, then added to
                                            ' _activeEffects.
                                            fragment.ApplyForce(fdir * 20.0F + Vector3.WorldUp * 5.0F, Vector3.WorldNorth + Vector3.WorldEast)
                                        Else
                                            Dim flyingFragment As New AirborneProp(fragment, Vector3.Zero, Nothing)
                                            flyingFragment.MoveDirection = fdir + Vector3.WorldUp
                                            flyingFragment.TargetDirZ = -1.0
                                            flyingFragment.maxSpeed = 80.0
                                            flyingFragment.thanosEnt = Me.thanosEnt
                                            _activeEffects.Add(flyingFragment)
                                        End If
                                        ' Each fragment is made visible with its alpha reset, then
                                        ' released after 5000.
                                        fragment.ResetAlpha()
                                        fragment.IsVisible = True
                                        THelper.MarkAsNoLongerNeeded(fragment, 5000)
                                        gt = True
                                    End If
                                Catch
                                End Try
                            Next
                        End If
                        ' point is the ground position below the prop; the pin, impact effects,
                        ' ground particles and fire all use it.
                        Dim point As Vector3 = THelper.getGroundPos(Me.obj.Position)
                        ' The ground push applies only when the model is not in _extraModels and
                        ' isEntInAir does not report the prop airborne. The prop is attached to
                        ' ptfxPropAux at the ground point, or 5 units lower for a large model,
                        ' then held for one frame, frozen and detached. Visibility is restored in
                        ' case the water branch hid it.
                        Dim isGroundPush As Boolean = Not (_extraModels.Contains(Me.obj.Model) OrElse THelper.isEntInAir(Me.obj, 5, IntersectOptions.Everything, 0.5))
                        If isGroundPush Then
                            If isLarge Then
                                Me.obj.AttachTo(THelper.ptfxPropAux, 0, THelper.ptfxPropAuxGetOffset(point + Vector3.WorldDown * 5), Me.obj.Rotation)
                            Else
                                Me.obj.AttachTo(THelper.ptfxPropAux, 0, THelper.ptfxPropAuxGetOffset(point), Me.obj.Rotation)
                            End If
                            Script.Wait(0)
                            Me.obj.FreezePosition = True
                            Me.obj.Detach()
                            If Not Me.obj.IsVisible Then
                                Me.obj.IsVisible = True
                            End If
                        End If
                        ' Defaults are shockwave 0.5 and ground effect 1.0, with ExplosionDelay
                        ' left untouched. Large models use 1.0 and 5.0 with a delay of 1500;
                        ' _extraModels use 0.3 and 2.0 with a delay of 1000.
                        Dim shockwaveSize As Double = 0.5
                        Dim groundFxSize As Double = 1.0
                        If isLarge Then
                            shockwaveSize = 1.0
                            thanosEnt.ExplosionDelay = 1500
                            groundFxSize = 5.0
                        ElseIf _extraModels.Contains(Me.obj.Model) Then
                            shockwaveSize = 0.3
                            thanosEnt.ExplosionDelay = 1000
                            groundFxSize = 2.0
                        End If
                        If isLarge Then
                            ' The impact radius is 7 times shockwaveSize: 7 for a large model, 3.5
                            ' by default, 2.1 for _extraModels. A large model also adds two more
                            ' impacts at random points within 10 units of the ground point.
                            thanosEnt.SpawnImpactEffects(point, 7 * shockwaveSize, False)
                            thanosEnt.SpawnImpactEffects(point.Around(10), 7 * shockwaveSize, False)
                            thanosEnt.SpawnImpactEffects(point.Around(10), 7 * shockwaveSize, False)
                        Else
                            thanosEnt.SpawnImpactEffects(point, 7 * shockwaveSize, False)
                        End If
                        ' Ground particles play only when the auxiliary prop is available, with no
                        ' fallback to the prop itself, 0.2 units above the ground. The fourth
                        ' effect is large-only at a fixed scale of 3, the fifth is rotated 90 on
                        ' X, and the last two pass 2.0 as their final argument.
                        If THelper.checkPTFXPropAux() Then
                            THelper.ptfx_triggerOnEntity(THelper.ptfxPropAux, TokenDecoder.GroundFxAssetA, TokenDecoder.GroundFxNameA, THelper.ptfxPropAuxGetOffset(point + Vector3.WorldUp * 0.2F), New Vector3(0, 0, 0), groundFxSize, 1.0)
                            THelper.ptfx_triggerOnEntity(THelper.ptfxPropAux, TokenDecoder.GroundFxAssetB, TokenDecoder.GroundFxNameB, THelper.ptfxPropAuxGetOffset(point + Vector3.WorldUp * 0.2F), New Vector3(0, 0, 0), groundFxSize, 1.0)
                            THelper.ptfx_triggerOnEntity(THelper.ptfxPropAux, TokenDecoder.GroundFxAssetC, TokenDecoder.GroundFxNameC, THelper.ptfxPropAuxGetOffset(point + Vector3.WorldUp * 0.2F), New Vector3(0, 0, 0), groundFxSize, 1.0)
                            If isLarge Then
                                THelper.ptfx_triggerOnEntity(THelper.ptfxPropAux, TokenDecoder.GroundFxAssetD, TokenDecoder.GroundFxNameD, THelper.ptfxPropAuxGetOffset(point + Vector3.WorldUp * 0.2F), New Vector3(0, 0, 0), 3.0, 1.0)
                            End If
                            THelper.ptfx_triggerOnEntity(THelper.ptfxPropAux, TokenDecoder.GroundFxAssetE, TokenDecoder.GroundFxNameE, THelper.ptfxPropAuxGetOffset(point + Vector3.WorldUp * 0.2F), New Vector3(90, 0, 0), groundFxSize, 2.0)
                            THelper.ptfx_triggerOnEntity(THelper.ptfxPropAux, TokenDecoder.GroundFxAssetF, TokenDecoder.GroundFxNameF, THelper.ptfxPropAuxGetOffset(point + Vector3.WorldUp * 0.2F), New Vector3(0, 0, 0), groundFxSize, 2.0)
                        End If
                        ' The script fire starts at the ground point for every size, in or out of
                        ' water.
                        Native.Function.Call(Hash.START_SCRIPT_FIRE, point.X, point.Y, point.Z, 10, True)
                        ' The prop is released after 20000, whether it was pinned to the ground or
                        ' is about to be hidden.
                        THelper.MarkAsNoLongerNeeded(Me.obj, 20000)
                        ' A prop that was not pinned to the ground is hidden through HideEntity
                        ' and recorded in thanosEnt._hiddenEntities.
                        If Not isGroundPush Then
                            HideEntity(Me.obj, thanosEnt._hiddenEntities)
                        End If
                        ' These are reached only if nothing above threw. After a failure,
                        ' DetonateStarted stays True while HasDetonated stays False and
                        ' PhaseStartTime is not updated.
                        HasDetonated = True
                        PhaseStartTime = Now
                    Catch
                    End Try
                End If
            End Sub

        End Class

    End Class

End Class
