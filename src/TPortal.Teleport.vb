' Runs the portal's per-call teleport logic: entities caught in a small capsule at either end are
' moved to the other end and then tracked until they have left both ends. TeleportTouchingEntities
' first calls UpdateDestination to settle the destination on the ground, then prunes the tracked
' list and looks for new entities at each end. teleportToDest and ReturnEntityToOrigin share the
' tracked list, the end positions, _exitDirection and the teleport flags. An entity is added to
' the tracked list when moved, so it is not sent back at once.
Imports System.Math
Imports GTA
Imports GTA.Math
Imports GTA.Native

Partial Public Class PortalScript
    Inherits Script

    Partial Public Class Effects
        Partial Public Class TPortal

#Region "Components"
            ''' <summary>
            ''' Stays 0 after a ground hit restarts the open effect; while it is 0 and that effect
            ''' has started, UpdateDestination keeps the elements at final size.
            ''' </summary>
            Dim _openStep As Byte
            ''' <summary>
            ''' Any value above 0 makes TeleportTouchingEntities skip all tracking and teleporting.
            ''' </summary>
            Dim _closingStage As Byte
#End Region

#Region "Methods"
            ''' <summary>
            ''' Opens the portal once and sets its elements to their final size.
            ''' </summary>
            Public Sub open()
                ' The _isOpened guard makes this run once, so the gate effects are never created
                ' twice.
                If Not _isOpened Then
                    _isOpened = True
                    CreateGateEffects()
                    For Each element In _portalElements
                        element.setFinalSize()
                    Next
                End If
            End Sub

            ''' <summary>
            ''' Looks for the ground below the destination and places the destination on it.
            ''' </summary>
            Private Sub UpdateDestination(pEntity As Entity, pMoveEntity As Boolean)
                If bDetectGroundPos Then
                    Dim currTime As DateTime = Now
                    ' Ground probes run at most once per 50 ms, however often this is called.
                    If currTime.Subtract(_lastGroundCheck).TotalMilliseconds > 50 Then
                        _lastGroundCheck = Now
                        Dim gPos = THelper.getGroundPos(destPos + Vector3.WorldUp)
                        ' A Z of 0 counts as no ground found; the probe is then repeated from 500
                        ' units above the destination.
                        If gPos.Z = 0 Then
                            gPos = THelper.getGroundPos(destPos + Vector3.WorldUp * 500)
                        Else
                            ' The flag is cleared only when the first, close probe finds ground.
                            bDetectGroundPos = False
                        End If
                        If Not gPos.Z = 0 Then
                            ' With ground at Z 12, the destination becomes Z 13.3, 1.3 above it.
                            destPos = gPos + Vector3.WorldUp * 1.3
                            If pMoveEntity AndAlso THelper.Exists(pEntity) Then AttachBriefly(pEntity, destPos, Vector3.Zero)
                            _openStep = 0
                            startOpenFX()
                            _openFxStarted = True
                            bDetectGroundPos = False
                        Else
                            If pMoveEntity AndAlso THelper.Exists(pEntity) Then
                                ' With no ground found and an entity being carried, the
                                ' destination and the entity move 50 units up; bDetectGroundPos
                                ' stays set, so the next check probes again from there.
                                destPos += Vector3.WorldUp * 50
                                AttachBriefly(pEntity, destPos, Vector3.Zero)
                            End If
                        End If
                    End If
                End If
                ' Holds the elements at final size for as long as _openStep stays 0 after the open
                ' effect has started.
                If _openFxStarted AndAlso _openStep = 0 Then
                    For Each element In _portalElements
                        element.setFinalSize()
                    Next
                End If
            End Sub

            ''' <summary>
            ''' Forgets entities that have left the portal and teleports anything found within either end.
            ''' </summary>
            Private Sub TeleportTouchingEntities()
                Dim noForce As Vector3
                ' During closing, nothing is tracked, pruned or teleported.
                If _closingStage > 0 Then
                Else
                    If _isTeleporting Then
                        UpdateDestination(_teleportedEntity, True)
                    Else
                        UpdateDestination(Nothing, False)
                    End If
                    Dim vR As RaycastResult
                    Dim f As Double
                    Dim vTB As IntersectOptions
                    ' Runs backwards so that RemoveAt(i) does not shift entries not yet checked.
                    For i As Integer = _trackedEntities.Count - 1 To 0 Step -1
                        Try
                            f = 1
                            If THelper.entityIs(_trackedEntities(i), Game.Player.Character) AndAlso Not THelper.Exists(Game.Player.Character.CurrentVehicle) Then
                                ' For the player on foot the limits halve: leaving means more than
                                ' 1 unit from both ends, and the capsule radius drops from 2.5 to
                                ' 1.25.
                                f = 0.5
                            End If
                            ' An entity still within range of either end stays tracked without any
                            ' raycast.
                            If _trackedEntities(i).Position.DistanceTo(iniPos) > 2 * f AndAlso _trackedEntities(i).Position.DistanceTo(destPos) > 2 * f Then
                                If THelper.isPed(_trackedEntities(i)) Then
                                    vTB = IntersectOptions.Peds1
                                ElseIf THelper.isVehicle(_trackedEntities(i)) Then
                                    vTB = IntersectOptions.Mission_Entities
                                Else
                                    vTB = IntersectOptions.Objects
                                End If
                                ' The capsule only detects the kind of entity being checked: peds,
                                ' mission entities for vehicles, or objects.
                                vR = World.RaycastCapsule(iniPos, iniPos, CSng(2.5 * f), vTB)
                                If Not (vR.DitHitEntity AndAlso THelper.entityIs(vR.HitEntity, _trackedEntities(i))) Then
                                    vR = World.RaycastCapsule(destPos, destPos, CSng(2.5 * f), vTB)
                                    If Not (vR.DitHitEntity AndAlso THelper.entityIs(vR.HitEntity, _trackedEntities(i))) Then
                                        ' Thrown when no capsule at either end hits the entity;
                                        ' the catch then drops it from tracking. Any other
                                        ' exception raised while checking also drops it.
                                        Throw New Exception("col state not reset")
                                    End If
                                End If
                            End If
                        Catch ex As Exception
                            _trackedEntities.RemoveAt(i)
                        End Try
                    Next
                    'Setup teleports
                    Dim vR2 As RaycastResult = World.RaycastCapsule(iniPos, iniPos, 1.0F, IntersectOptions.Mission_Entities Or IntersectOptions.Peds1 Or IntersectOptions.Objects)
                    If vR2.DitHitEntity Then
                        ' Tracked entities are skipped, so an entity that just arrived is not sent
                        ' straight back.
                        If THelper.Exists(vR2.HitEntity) AndAlso Not THelper.entityListContains(_trackedEntities, vR2.HitEntity.Handle) Then
                            ' noForce is a zero vector, so teleportToDest treats it as no forced
                            ' velocity or direction.
                            teleportToDest(vR2.HitEntity, noForce, noForce)
                        End If
                    End If
                    vR2 = World.RaycastCapsule(destPos, destPos, 1.0F, IntersectOptions.Mission_Entities Or IntersectOptions.Peds1 Or IntersectOptions.Objects)
                    If vR2.DitHitEntity Then
                        If THelper.Exists(vR2.HitEntity) AndAlso Not THelper.entityListContains(_trackedEntities, vR2.HitEntity.Handle) Then
                            ' The destination end sends untracked entities back to the origin.
                            ReturnEntityToOrigin(vR2.HitEntity)
                        End If
                    End If
                End If
            End Sub

            ''' <summary>
            ''' Teleports an entity to the destination point.
            ''' </summary>
            Public Sub teleportToDest(e As Entity, Optional pForcedVelocity As Vector3 = Nothing, Optional pForcedDir As Vector3 = Nothing)
                If THelper.entityIs(e, Game.Player.Character) Then _script.bTeleported = True
                Dim v = e.Velocity
                Dim isRagdollPed As Boolean = THelper.isPed(e) AndAlso CType(e, Ped).IsRagdoll = True
                ' True when the exit direction is mostly horizontal (|Z| < 0.5). Such entities
                ' are turned 180 degrees on arrival.
                Dim isHorizontal As Boolean = Abs(_exitDirection.Z) < 0.5
                Dim rot = Vector3.Zero
                If pForcedVelocity <> Nothing Then v = pForcedVelocity
                If isHorizontal Then rot = New Vector3(0, 0, 180)
                THelper.play3DSound(PortalScript._resourcesPath & TokenDecoder.PortalSoundDest & PortalScript._soundSuffix, destPos, False, 0.7, 35, False, False)
                THelper.play3DSound(PortalScript._resourcesPath & TokenDecoder.PortalSoundOrigin & PortalScript._soundSuffix, iniPos, False, 0.7, 35, False, False)
                ' Moves the entity to the destination and applies the 180-degree turn when the
                ' exit is horizontal.
                AttachBriefly(e, destPos, rot)
                _teleportedEntity = e
                ' UpdateDestination is now passed this entity with moving enabled, so ground
                ' correction carries it along.
                _isTeleporting = True
                Dim dirN As Vector3 = THelper.directionToRotation(Vector3.Normalize(v), 0)
                If isRagdollPed Then
                    THelper.setPedToRagdoll(CType(e, Ped), 1000, 1000, 0, True, True, False)
                End If
                ' Instant mode is used once and then cleared; it overrides every other velocity
                ' rule.
                If bInstantMode Then
                    If THelper.Exists(targetedEnt) AndAlso targetedEnt.Position.DistanceTo(destPos) < 25 Then
                        e.Velocity = targetedEnt.Velocity
                    ElseIf THelper.isEntInAir(e, 4, IntersectOptions.Everything, 0.5) Then
                        e.Velocity = _script.attackDir * CSng(_script._smoothedSpeed)
                    Else
                        e.Velocity = Vector3.Zero
                    End If
                    bInstantMode = False
                ElseIf pForcedDir <> Nothing Then
                    e.Velocity = pForcedDir * v.Length() * 1.01
                ElseIf Not isHorizontal Then
                    ' Velocity is the entry direction biased by half a unit toward the origin, at
                    ' 1.01 times the speed. Example: v=(10,0,0) and origin straight along +Y gives
                    ' normalize(1,0.5,0)=(0.894,0.447,0) times 10.1, which is (9.03,4.52,0).
                    Dim tf = Vector3.Normalize(Vector3.Normalize(v) + Vector3.Normalize(iniPos - destPos) * 0.5)
                    e.Velocity = tf * v.Length() * 1.01
                Else
                    ' For horizontal exits, _exitDirection replaces the entry direction, but the
                    ' same half-unit bias and 1.01 speed factor apply.
                    Dim tf = Vector3.Normalize(_exitDirection + Vector3.Normalize(iniPos - destPos) * 0.5)
                    e.Velocity = tf * v.Length() * 1.01
                End If
                ' Tracking keeps the entity from being teleported again until it has left both
                ' ends.
                _trackedEntities.Add(e)
            End Sub

            ''' <summary>
            ''' Sends an entity found at the destination back to the starting point.
            ''' </summary>
            Private Sub ReturnEntityToOrigin(pEntity As Entity)
                ' Mirrors teleportToDest in reverse, but with no instant-mode or forced-velocity
                ' options.
                If THelper.entityIs(pEntity, Game.Player.Character) Then _script.bTeleported = True
                Dim v = pEntity.Velocity
                Dim isRagdollPed As Boolean = THelper.isPed(pEntity) AndAlso CType(pEntity, Ped).IsRagdoll = True
                Dim isHorizontal As Boolean = Abs(_exitDirection.Z) < 0.5
                Dim rot = Vector3.Zero
                If isHorizontal Then rot = New Vector3(0, 0, 180)
                THelper.play3DSound(PortalScript._resourcesPath & TokenDecoder.ReturnSoundDest & PortalScript._soundSuffix, destPos, False, 0.7, 35, False, False)
                THelper.play3DSound(PortalScript._resourcesPath & TokenDecoder.ReturnSoundOrigin & PortalScript._soundSuffix, iniPos, False, 0.7, 35, False, False)
                AttachBriefly(pEntity, iniPos, rot)
                Dim dirN As Vector3 = THelper.directionToRotation(Vector3.Normalize(v), 0)
                If isRagdollPed Then
                    THelper.setPedToRagdoll(CType(pEntity, Ped), 1000, 1000, 0, True, True, False)
                End If
                ' The bias points from origin to destination, the opposite of the one in
                ' teleportToDest, again scaled to 1.01 times the entry speed.
                Dim tf = Vector3.Normalize(Vector3.Normalize(v) + Vector3.Normalize(destPos - iniPos) * 0.5)
                pEntity.Velocity = tf * v.Length() * 1.01
                ' Tracked so that the origin capsule does not send the entity straight back.
                _trackedEntities.Add(pEntity)
            End Sub
#End Region

        End Class
    End Class
End Class
