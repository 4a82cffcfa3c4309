' Detects body contact between the user ped and the world by sphere-testing single bones, plays
' landing effects when a foot touches down or a ragdolling body drags along surfaces, and pushes
' struck entities during an attack. UpdateBodyContacts calls TryRaycastBone, which forwards any
' entity hit to ApplyHitToEntity; CheckSelfCollision feeds that same hit path from a wider sphere
' at the user's position. _smoothedSpeed, updated in UpdateBodyContacts, sets the strength of
' vehicle and prop pushes. grabEnt separately toggles between releasing a held entity and grabbing
' the current target.
Imports GTA
Imports GTA.Math
Imports GTA.Native

Partial Public Class PortalScript
    Inherits Script

    Partial Public Class Effects

        ''' <summary>
        ''' Throttles ragdoll contact effects to at most one batch per 100 ms.
        ''' </summary>
        Private _lastRagdollFxTime As Date

        Public Sub grabEnt()
            If attackInProgress() OrElse bJumping OrElse IsAttackPending Then Exit Sub

            ' A positive grab step means something is already held, so the same action releases
            ' it.
            If grabEntWithMind_step > 0 Then
                ReleaseGrabbedEntity()
            Else

                If Not canGrabEnt() Then
                    liftThrown.goGrabEnt(False)
                    Exit Sub
                End If

                ' A prop already held starts the lift instead of a new grab.
                If HasGrabbedProp() Then
                    StartLift()
                    Exit Sub
                End If

                If isLampPole(currentTarget) Then
                    GrabLampPole(currentTarget)
                Else
                    liftThrown.grabEntity(currentTarget, False)
                End If
            End If
        End Sub

        Private Sub JumpToTarget()
            ' fromPos is never assigned, so jump receives a zero vector.
            Dim fromPos As Vector3
            If JumpStage > 0 Then Exit Sub
            jump(fromPos, currentTarget, 0)
        End Sub

        Private Sub FaceDirection(direction As Vector3)
            user.Heading = THelper.directionToHeading(direction)
        End Sub

        Public Sub pointUserToCoord(pos As Vector3)
            ' While jumping, the full rotation including pitch follows the direction; otherwise
            ' only the heading changes.
            If bJumping Then
                THelper.setEntRotation(user, THelper.directionToRotation(Vector3.Normalize(pos - user.Position), 0), 0, True)
            Else
                user.Heading = THelper.directionToHeading(Vector3.Normalize(pos - user.Position))
            End If
        End Sub

        Private Sub UpdateBodyContacts()
            ' Exponential smoothing moves 10% toward the current speed per call, e.g. from 0 at a
            ' steady 10 the value goes 1, 1.9, 2.71.
            _smoothedSpeed += (user.Velocity.Length() - _smoothedSpeed) * 0.1

            Dim dir = THelper.RotationToDirection(user.Rotation)

            Dim footRadius As Double = 0.15
            ' A wider foot sphere during the jump animation catches ground contact earlier.
            If _jumpAnimStage > 0 Then footRadius = 0.3

            Dim pos As Vector3
            ' Edge-triggered: the effect plays only on the change from lifted to touching, 0.3
            ' ahead along the facing direction; any miss marks the foot lifted again.
            If TryRaycastBone(Bone.IK_R_Foot, pos, footRadius) Then
                If _rightFootLifted Then
                    _rightFootLifted = False
                    PlayLandingEffects(pos + dir * 0.3F, False)
                End If
            Else
                _rightFootLifted = True
            End If
            If TryRaycastBone(Bone.IK_L_Foot, pos, footRadius) Then
                If _leftFootLifted Then
                    _leftFootLifted = False
                    PlayLandingEffects(pos + dir * 0.3F, False)
                End If
            Else
                _leftFootLifted = True
            End If

            If user.IsRagdoll AndAlso Now.Subtract(_lastRagdollFxTime).TotalMilliseconds > 100 Then

                ' The timer resets only when the ragdoll moves faster than 1, so slow ragdolls
                ' start no cooldown.
                If user.Velocity.Length() > 1.0F Then
                    _lastRagdollFxTime = Now

                    If TryRaycastBone(Bone.IK_Root, pos, 0.2) Then
                        PlayLandingEffects(pos, True)
                    End If
                    If TryRaycastBone(Bone.SKEL_Spine2, pos, 0.2) Then
                        PlayLandingEffects(pos, True)
                    End If
                    If TryRaycastBone(Bone.IK_Head, pos, 0.2) Then
                        PlayLandingEffects(pos, True)
                    End If

                    If TryRaycastBone(Bone.IK_L_Hand, pos, 0.2) Then
                        PlayLandingEffects(pos, True)
                    End If

                    If TryRaycastBone(Bone.IK_R_Hand, pos, 0.2) Then
                        PlayLandingEffects(pos, True)
                    End If

                End If
            End If
        End Sub

        Private Function TryRaycastBone(boneId As Bone,
                                        ByRef pos As Vector3,
                                        Optional radius As Double = 0.2) As Boolean
            Dim noDirection As Vector3

            ' Start and end are the same point, so this is a sphere overlap at the bone that
            ' ignores the user.
            Dim resCapsule = World.RaycastCapsule(user.GetBoneCoord(boneId), user.GetBoneCoord(boneId), radius, IntersectOptions.Everything, user)
            If resCapsule.DitHitAnything Then
                ' pos is written only on a hit; on a miss the caller's value stays as it was.
                pos = resCapsule.HitCoords

                If resCapsule.DitHitEntity Then
                    ApplyHitToEntity(resCapsule.HitEntity, pos, noDirection)
                End If
                Return True
            End If
            Return False
        End Function

        Private Sub ApplyHitToEntity(e As Entity, hitPos As Vector3, Optional direction As Vector3 = Nothing)
            ' AndAlso binds tighter than OrElse, so this returns when e is neither the current nor
            ' the last target, or when no attack is running.
            If Not THelper.entityIs(e, currentTarget) AndAlso Not THelper.entityIs(e, LastTarget) OrElse Not attackInProgress() Then
                Return
            End If

            If THelper.entityIs(e, liftThrown.liftedEntity) Then Exit Sub
            ' The hit proceeds if either the user moves at least 1 or the entity at least 10.
            If user.Velocity.Length() < 1.0F AndAlso e.Velocity.Length() < 10.0F Then Exit Sub
            ' Push blends facing and the direction to the entity: facing (1,0,0) with the entity
            ' along (0,1,0) gives (1,1,0)/√2.
            Dim pushDir = THelper.RotationToDirection(user.Rotation)
            pushDir += Vector3.Normalize(e.Position - user.Position)
            pushDir = Vector3.Normalize(pushDir)

            ' If a downward capsule from just ahead of the user hits e more than 0.4 below the
            ' user's position, the push turns straight down.
            Dim resCapsule = World.RaycastCapsule(user.GetOffsetInWorldCoords(Vector3.RelativeFront + Vector3.RelativeBottom * 0.2F), user.Position + Vector3.WorldDown * 2.0F, 0.2F, IntersectOptions.Everything, user)
            If resCapsule.DitHitEntity AndAlso THelper.entityIs(resCapsule.HitEntity, e) Then
                If resCapsule.HitCoords.Z < (user.Position + Vector3.WorldDown * 0.4F).Z Then
                    pushDir.X = 0.0F
                    pushDir.Y = 0.0F
                    pushDir.Z = -1.0F
                End If
            End If

            ' A zero direction equals Nothing, so only a nonzero argument overrides the computed
            ' push.
            If direction <> Nothing Then pushDir = direction

            If THelper.isPed(e) Then
                ' Only peds with MaxHealth under 300 are ragdolled.
                If e.MaxHealth < 300 Then
                    THelper.setPedToRagdoll(CType(e, Ped), 1000, 1000, 0, True, True, False)
                End If
            ElseIf THelper.isVehicle(e) Then
                THelper.damageVehicleVisual(CType(e, Vehicle), hitPos, 200, 200, 0, 1, 0.2)
                e.ApplyForce(pushDir * CSng(_smoothedSpeed))
                ' Velocity is overwritten only for computed pushes, on top of the force.
                If direction = Nothing Then
                    e.Velocity = pushDir * CSng(_smoothedSpeed)
                End If
                RagdollNearbyPeds(CType(e, Vehicle))
            ElseIf THelper.isObject(e) Then
                THelper.detachProp(e, pushDir, _smoothedSpeed)
            End If
        End Sub

        Private Sub RagdollNearbyPeds(veh As Vehicle)
            ' Only bikes and bicycles throw their riders; peds within 5 that sit in this vehicle
            ' are ragdolled, and an exception for one ped does not stop the loop.
            If veh.Model.IsBicycle OrElse veh.Model.IsBike Then
                Dim nearPeds As Ped() = World.GetNearbyPeds(veh.Position, 5.0F)
                For Each nearPed As Ped In nearPeds
                    Try
                        If THelper.Exists(nearPed) AndAlso nearPed.IsInVehicle(veh) Then
                            THelper.setPedToRagdoll(nearPed, 1000, 1000, 0, True, True, False)
                        End If
                    Catch ex As Exception
                    End Try
                Next
            End If
        End Sub

        Private Sub CheckSelfCollision()
            Dim noDirection As Vector3
            ' A 0.5 sphere at the user's position; only entity hits are passed on.
            Dim resCapsule = World.RaycastCapsule(user.Position, user.Position, 0.5F, IntersectOptions.Everything, user)
            If resCapsule.DitHitEntity Then ApplyHitToEntity(resCapsule.HitEntity, resCapsule.HitCoords, noDirection)
        End Sub

    End Class
End Class
