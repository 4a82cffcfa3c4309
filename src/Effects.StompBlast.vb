Imports GTA, GTA.Math, GTA.Native
Imports THelper


Partial Public Class PortalScript
    Inherits Script

    Partial Public Class Effects



        Private Sub ReleaseCharge(Optional power As Double = -1, Optional forceFactor As Double = 1, Optional damageFactor As Double = 1, Optional effectScale As Double = 1, Optional shakeFactor As Double = 1)
            bChargingAttack = False
            bChargingSpecialAttack = False

            Dim attackStrength As Double = _chargeLevel2

            If power >= 0 Then attackStrength = power

            ' Overrides even an explicit power, and 0.1 always lands in the middle tier.
            If _forceMinCharge Then attackStrength = 0.1

            Dim x As Vector3 = Vector3.Zero
            Dim aMult As Byte = 1
            Dim eType As Byte = 1

            ' Charge picks the tier. Above 0.9 gives 10 stomps (eType 3), above 0 gives 5 (eType
            ' 2), and zero or less gives one stomp at the feet (eType 1).
            If attackStrength > 0.9 Then
                aMult = 10
                eType = 3
                x = Vector3.RelativeLeft * 1.8F + Vector3.RelativeFront * 1.0F
            ElseIf attackStrength > 0 Then
                aMult = 5
                eType = 2
                x = Vector3.RelativeLeft * 1.0F + Vector3.RelativeFront * 0.5F
            End If

            Dim p As Vector3 = user.GetOffsetInWorldCoords(x)

            p.Z = user.GetBoneCoord(GTA.Bone.IK_L_Foot).Z

            Dim ghead As Double = user.Heading
            Dim mfac As Double = attackStrength
            Dim j As Byte = 1

            While j <= aMult
                If aMult > 1 Then
                    Dim p2z As Double = p.Z
                    Dim djx As Double = j * 0.5

                    p = user.GetOffsetInWorldCoords(x) + THelper.HeadingToDirection(ghead) * djx
                    ' Keeps the foot height so the ground probe starts from the same level every
                    ' time.
                    p.Z = p2z

                    ' Each stomp turns a further 360/aMult degrees, which is 36 for 10 stomps. It
                    ' also steps out j*0.5 m, so 10 stomps span 0.5 to 5 m.
                    ghead = ghead + 360 / aMult
                End If


                If THelper.checkPTFXPropAux() Then
                    THelper.ptfx_triggerOnEntity(THelper.ptfxPropAux, TokenDecoder.StompPtfxAsset, TokenDecoder.StompPtfxName, THelper.ptfxPropAuxGetOffset(p + Vector3.WorldUp * 0.1F), New Vector3(0, 0, 0), mfac * 6 * effectScale, 1)
                End If

                Dim decals As New List(Of THelper.TDecalTypes)

                decals.Add(THelper.TDecalTypes.bang_concrete_bang)
                decals.Add(THelper.TDecalTypes.bang_concrete_bang2)
                decals.Add(THelper.TDecalTypes.weapImpact_melee_concrete)

                ' Adds up to 0.2 per stomp and carries over, so later stomps in the ring tend to
                ' be larger.
                mfac = mfac + _random.NextDouble * 0.2

                p = THelper.getGroundPos(p + Vector3.WorldUp * 0.5F)

                THelper.addDecal(p, decals(_random.Next(0, decals.Count)), 6 * mfac * effectScale, 6 * mfac * effectScale, 20, 1, 0.1, 0.1, 0.1)

                j += 1
            End While


            If eType = 3 Then
                THelper.addExplosion(user.Position + Vector3.WorldDown * 10, THelper.TExplosionType.Bullet, 15, 0.2, True, False, Nothing)
                THelper.playSoundFromEntity(-1, TokenDecoder.StompSoundName, user, TokenDecoder.StompSoundSet)
            ElseIf eType = 2 Then
                THelper.addExplosion(user.Position + Vector3.WorldDown * 20, THelper.TExplosionType.Bullet, 10, 0.1, True, False, Nothing)
            End If

            Dim explosionBaseForce As Double = 15

            Dim multip As Double = eType / 3
            Dim xvec As Vector3 = Vector3.Zero

            ' At eType 1 this is 0, so the push is purely upward. It is 0.5 at eType 2 and 1 at
            ' eType 3.
            Dim em2 As Double = (eType - 1) / 2

            If IsLongThrow Then
                explosionBaseForce = 150
                multip = 3
            ElseIf eType = 2 Then
                explosionBaseForce = 25
            ElseIf eType = 3 Then
                explosionBaseForce = 35
            End If

            ' Gives eType 2 a factor of 1/3, eType 3 a factor of 0.5, and a long throw 1.5.
            multip = multip * 0.5

            Dim eList As New List(Of Entity)

            ' Props

            For Each thing In GTA.World.GetNearbyProps(user.Position, System.Math.Min(25, explosionBaseForce))
                Try
                    If IsValidTarget(thing) Then eList.Add(thing)
                Catch : End Try
            Next

            ' Vehicles

            For Each thing In GTA.World.GetNearbyVehicles(user.Position, explosionBaseForce)
                Try
                    If IsValidTarget(thing) Then eList.Add(thing)
                Catch : End Try
            Next

            ' Peds

            For Each thing In GTA.World.GetNearbyPeds(user.Position, explosionBaseForce)
                Try
                    If IsValidTarget(thing) Then eList.Add(thing)
                Catch : End Try
            Next


            For Each e2 In eList
                ' Errors are swallowed per entity, so one failing entity does not stop the rest.
                Try
                    If THelper.Exists(e2) Then
                        ' Linear falloff with a floor of 0.2. At 10 m with a 25 m radius this
                        ' gives 0.6.
                        Dim modi As Double = System.Math.Max(0.2, 1 - e2.Position.DistanceTo(user.Position) / explosionBaseForce)

                        xvec = Vector3.Normalize(e2.Position - user.Position) * em2

                        If THelper.isPed(e2) Then
                            If e2.Position.DistanceTo(user.Position) < 2 Then THelper.setPedToRagdoll(DirectCast(e2, Ped), 1000, 1000, 0, True, True, False)
                            ' Only a default charge (power = -1) shoots peds, with 50*strength, so
                            ' a full charge gives 50.
                            If power = -1 AndAlso Not THelper.Exists(DirectCast(e2, Ped).CurrentVehicle) Then ShootPed(DirectCast(e2, Ped), CInt(50 * attackStrength))

                        ElseIf THelper.isVehicle(e2) Then
                            If eType > 1 Then
                                THelper.playSoundFromEntity(-1, TokenDecoder.VehicleImpactSound, e2, "")
                                RagdollNearbyPeds(DirectCast(e2, Vehicle))
                            End If

                        Else
                            If eType > 1 Then
                                THelper.detachProp(e2, xvec, multip)
                            End If
                        End If

                        Dim vel As Vector3 = e2.Velocity

                        ' A long throw discards existing motion, so every target gets the same
                        ' launch.
                        If IsLongThrow Then vel = Vector3.Zero

                        e2.Velocity = vel + (Vector3.WorldUp * 10 + xvec * 8) * multip * modi * forceFactor
                        e2.ApplyForce((Vector3.WorldUp * 5 + xvec * 8) * multip * modi * forceFactor, Vector3.WorldNorth * _random.NextDouble + Vector3.WorldEast * _random.NextDouble + Vector3.WorldSouth * _random.NextDouble + Vector3.WorldWest * _random.NextDouble)
                    End If
                Catch : End Try

            Next

            If THelper.getPlayerCamPos.DistanceTo(user.Position) < 50 Then
                ' Shake fades linearly to zero at 50 m. A camera at 25 m gets half.
                Dim m0 As Double = 1 - THelper.getPlayerCamPos.DistanceTo(user.Position) / 50

                Dim shval As Double = 0.06

                If IsLongThrow Then
                    shval = 0.5
                ElseIf eType = 3 Then
                    shval = 0.18
                ElseIf eType = 2 Then
                    shval = 0.1
                End If

                THelper.shakePlayerCam(2, shval * m0 * 1.2 * shakeFactor)
            End If
        End Sub

        Private Sub EndJumpAttack()
            If AttackState > 0 Then
                ' Cleared first, so a repeated call does nothing.
                AttackState = 0

                THelper.anim_stopPedAnim(user, TokenDecoder.ChargeAnimDict, TokenDecoder.ChargeAnimName, 2)
                THelper.anim_stopPedAnim(user, TokenDecoder.SpecialAnimDict, TokenDecoder.SpecialAnimName, 2)
            End If
        End Sub

        Private Function GetChargeDuration() As Double
            If Not timeFrozen() Then
                Return _chargeDuration
            Else
                ' Frozen time doubles the reported charge duration.
                Return _chargeDuration * 2
            End If
        End Function
    End Class

End Class
