' Moves a black sphere marker toward a destination or a followed target, pulls nearby entities
' toward it and swallows those that come inside its radius. tick is the per-frame driver: it
' updates the position through changePos, adjusts the pull strength, redraws the marker, rescans
' for entities and applies a force to each affected one. changePos keeps the particle effects and
' the ambient sound anchored to pos, and setSize rescales the effects. These methods share pos,
' _size, _pullStrength, _affectedEntities and _entityForces. Once the target is hit, a collapse
' phase sweeps a wider radius.
Imports GTA
Imports System.Drawing
Imports GTA.Native
Imports GTA.Math

Partial Public Class PortalScript
    Inherits Script

    Partial Public Class Effects
        Partial Public Class TBlackHole

            ' A black hole that sucks nearby objects in

            Public Sub setSize(ByVal pNewSize As Double)
                ' _size is the radius tick uses for the marker, the swallow distance and the pull,
                ' while the effects are scaled to 0.8 of it; the translucent marker drawn here
                ' appears once, and tick redraws an opaque one each frame.
                _size = pNewSize
                For Each id As Integer In _effectIds
                    ptfx_setScale(id, pNewSize * 0.8)
                Next
                World.DrawMarker(MarkerType.DebugSphere, pos, Vector3.Zero, Vector3.Zero, New Vector3(_size, _size, _size), Color.FromArgb(50, 0, 0, 0))
            End Sub

            ''' <summary>
            ''' Only records the destination; tick does the movement, and only after bReleased is
            ''' set. _moveFraction is not reset here.
            ''' </summary>
            Public Sub sendTo(ByVal pPos As Vector3)
                _isTravelling = True
                _destination = pPos
            End Sub

            ''' <summary>
            ''' Each effect and the optional ambient sound are re-anchored so they stay with the
            ''' sphere.
            ''' </summary>
            Public Sub changePos(ByVal newPos As Vector3)
                pos = newPos
                For Each id As Integer In _effectIds
                    ptfx_setOffset(id, ptfxPropAuxGetOffset(pos), New Vector3(0, 0, 0))
                Next
                If _ambientSound IsNot Nothing Then
                    _ambientSound.soundPos = pos
                End If
            End Sub

            ''' <summary>
            ''' Holds one EntityForce record per pulled entity; its gForce rises 0.03 for each tick
            ''' the entity stays outside the radius.
            ''' </summary>
            Dim _entityForces As List(Of EntityForce)

            Public Sub tick()
                ' While a target exists, the destination is refreshed every tick, so the sphere
                ' keeps following it instead of stopping at one point; a target it has swallowed
                ' (hidden far below) is followed no more.
                If Exists(target) AndAlso Not _script.isDeleted(target) Then

                    _isTravelling = True
                    _destination = target.Position
                End If


                ' Until release the pull stays at its floor of 0.3 and the sphere does not move.
                If Not bReleased Then
                    _pullStrength = 0.3
                Else
                    If _isTravelling AndAlso pos.DistanceTo(_destination) > 0.1 Then

                        ' While travelling, the pull decays by 0.05 per tick to the 0.3 floor, for
                        ' example 0.42, then 0.37, then 0.32, then 0.3.
                        If _pullStrength > 0.3 Then
                            _pullStrength -= 0.05
                            If _pullStrength < 0.3 Then _pullStrength = 0.3
                        End If
                        ' Moves the fraction _moveFraction of the remaining distance, e.g. 0.25 of 8
                        ' units is 2 units. Since _moveFraction grows by 0.05 per tick toward 1, the
                        ' steps get larger until the sphere lands on _destination.
                        changePos(pos + (_destination - pos) * _moveFraction)
                        If _moveFraction < 1 Then _moveFraction += 0.05
                        ' This uses the same 0.1 threshold as the check above, so arrival ends
                        ' travel and the pull starts to rise.
                        If pos.DistanceTo(_destination) <= 0.1 Then
                            _isTravelling = False
                        End If
                    Else
                        ' Once the sphere is stationary, the pull climbs 0.02 per tick and reaches
                        ' 1 after 35 ticks from 0.3.
                        If _pullStrength < 1 Then
                            _pullStrength += 0.02
                            If _pullStrength > 1 Then _pullStrength = 1
                        End If
                        ' _clearFxPending works as a one-shot flag, so addClearFXArea runs only once,
                        ' on arrival.
                        If _clearFxPending Then _clearFxPending = False : addClearFXArea(pos)
                    End If

                End If
                World.DrawMarker(MarkerType.DebugSphere, pos, Vector3.Zero, Vector3.Zero, New Vector3(_size, _size, _size), Color.Black)


                If (Now.Subtract(_spawnTime).TotalMilliseconds > 100) Then
                    _spawnTime = Now
                End If

                ' Rescans nearby entities at most twice per second, using the current radius.
                If (Now.Subtract(_lastUpdateTime).TotalMilliseconds > 500) Then
                    _lastUpdateTime = Now
                    PullNearbyEntities(_size)
                End If

                ' A capsule whose start and end are the same point acts as a sphere of radius 0.65
                ' × _size around pos, excluding the user. Whatever it hits is swallowed, even if
                ' it is not in _affectedEntities.
                Dim hitColl As RaycastResult = GTA.World.RaycastCapsule(pos, pos, _size * 0.65, IntersectOptions.Mission_Entities Or IntersectOptions.Peds1 Or IntersectOptions.Objects, _script.user)
                Dim hittarget As Boolean = False
                If hitColl.DitHitEntity Then
                    hittarget = (Exists(target) AndAlso entityIs(hitColl.HitEntity, target))
                    SwallowEntity(hitColl.HitEntity)
                End If
                ' This is the divisor of the force, capped at 150. For example, size 4 and pull
                ' 0.5 give 20, so an entity 10 units away gets a factor of 10/20 × 0.5 = 0.25,
                ' which means farther entities are pulled harder.
                Dim vecUpdateLength As Double = System.Math.Min(150, _size * 10 * _pullStrength)
                ' The loop runs backwards so RemoveAt does not skip the next entry. An exception
                ' for one entity is swallowed and the loop goes on.
                For i = _affectedEntities.Count - 1 To 0 Step -1
                    Dim x As Entity = _affectedEntities(i)
                    Try
                        If Exists(x) Then
                            Dim entityPos As Vector3 = x.Position
                            If entityPos.DistanceTo(pos) < _size Then
                                hittarget = hittarget OrElse (Exists(target) AndAlso entityIs(x, target))
                                SwallowEntity(x)
                                _affectedEntities.RemoveAt(i)
                            Else
                                Dim suckMulti As Double = 1
                                ' Once the target is hit, later iterations of this tick use 10×
                                ' pull and full strength. Entries processed earlier in the tick,
                                ' which have higher indexes, are not boosted.
                                If hittarget Then
                                    suckMulti = 10
                                    _pullStrength = 1
                                End If
                                ' Vehicles within five radii lose their doors, hood and trunk.
                                If isVehicle(x) AndAlso x.Position.DistanceTo(pos) < _size * 5 Then
                                    CType(x, Vehicle).BreakDoor(VehicleDoor.BackLeftDoor)
                                    CType(x, Vehicle).BreakDoor(VehicleDoor.BackRightDoor)
                                    CType(x, Vehicle).BreakDoor(VehicleDoor.FrontLeftDoor)
                                    CType(x, Vehicle).BreakDoor(VehicleDoor.FrontRightDoor)
                                    CType(x, Vehicle).BreakDoor(VehicleDoor.Hood)
                                    CType(x, Vehicle).BreakDoor(VehicleDoor.Trunk)
                                    Native.Function.Call(CType(9939806898937026522UL, Hash), New InputArgument() {x, False})
                                ElseIf isPed(x) Then
                                    setPedToRagdoll(CType(x, Ped), 1000, 1000, 0, True, True, False)
                                    playPainSound(CType(x, Ped), THelper.TPainType.pain_long)
                                    Native.Function.Call(CType(11525916196422391306UL, Hash), New InputArgument() {x, False})
                                End If

                                Dim gfmulti As Double = 1

                                ' On the first tick an entity is seen, only a record is added and
                                ' the multiplier stays 1. After that, gForce is used, and objects
                                ' get double.
                                Dim e As EntityForce = FindEntityForce(x)
                                If Not e Is Nothing Then
                                    e.gForce += 0.03
                                    gfmulti = e.gForce
                                    If isObject(x) Then
                                        gfmulti *= 2
                                    End If
                                Else
                                    Dim ea As New EntityForce(x)
                                    _entityForces.Add(ea)

                                End If
                                ' The force points toward pos and is scaled by
                                ' distance/vecUpdateLength, gfmulti, _pullStrength and suckMulti.
                                x.ApplyForce(Vector3.Normalize(pos - x.Position) * (x.Position.DistanceTo(pos) / vecUpdateLength) * gfmulti * _pullStrength * suckMulti)
                            End If
                        End If
                    Catch


                    End Try
                Next
                ' _isCollapsing latches, so the sweep starts 150 ms after the target was first hit.
                If hittarget AndAlso Not _isCollapsing Then _isCollapsing = True : _collapseStartTime = Now
                ' The collapse widens the scan to four radii and swallows anything within two. The
                ' rest are pulled with five times their offset vector, so the force grows linearly
                ' with distance.
                If _isCollapsing AndAlso Now.Subtract(_collapseStartTime).TotalMilliseconds > 150 Then
                    PullNearbyEntities(_size * 4)
                    For i = _affectedEntities.Count - 1 To 0 Step -1
                        Dim x As Entity = _affectedEntities(i)
                        Try
                            If Exists(x) Then
                                If x.Position.DistanceTo(pos) < _size * 2 Then

                                    SwallowEntity(x)
                                    _affectedEntities.RemoveAt(i)
                                Else
                                    If isPed(x) Then setPedToRagdoll(CType(x, Ped), 1000, 1000, 0, True, True, False)

                                    x.ApplyForce((pos - x.Position) * 5)
                                End If
                            End If
                        Catch
                        End Try
                    Next

                    Throw New Exception(TokenDecoder.BlackHoleMessage)
                End If

                ' The debris list is ticked backwards, and any debris whose tick throws is
                ' removed.
                For i As Integer = _debris.Count - 1 To 0 Step -1
                    Try
                        _debris(i).tick()
                    Catch ex As Exception

                        _debris.RemoveAt(i)
                    End Try
                Next

            End Sub


        End Class


    End Class
End Class
