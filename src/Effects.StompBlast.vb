' Turns a released charge into a ground stomp and its blast. ReleaseCharge picks a tier from the
' charge strength and lays a spiral of particle effects and cracked-ground decals around the user.
' Tiers 2 and 3 also get an explosion below the user. It then pushes nearby props, vehicles and
' peds up and outward, and shakes the player's camera by distance. EndJumpAttack stops the two
' attack animations, and GetAirThrust reports the air thrust.
Imports GTA, GTA.Math, GTA.Native
Imports THelper


Partial Public Class PortalScript
    Inherits Script

    Partial Public Class Effects



        ''' <summary>
        ''' The default power of -1 means the stored charge level is used, and any non-negative
        ''' power replaces it. That -1 also decides whether peds are shot further down. The four
        ''' factors only scale force, effect and decal size, and camera shake.
        ''' </summary>
        Private Sub ReleaseCharge(Optional power As Double = -1, Optional forceFactor As Double = 1, Optional damageFactor As Double = 1, Optional effectScale As Double = 1, Optional shakeFactor As Double = 1)
            bChargingAttack = False
            bChargingSpecialAttack = False

            Dim attackStrength As Double = _chargeLevel2

            If power >= 0 Then attackStrength = power

            ' Overrides both sources; 0.1 falls in tier 2, so a forced minimum still gives five
            ' stomps.
            If _forceMinCharge Then attackStrength = 0.1

            Dim stompOffset As Vector3 = Vector3.Zero
            Dim stompCount As Byte = 1
            Dim tier As Byte = 1

            ' Charge picks the tier. Above 0.9 gives 10 stomps (tier 3), above 0 gives 5 (tier
            ' 2), and zero or less gives one stomp at the feet (tier 1).
            If attackStrength > 0.9 Then
                stompCount = 10
                tier = 3
                stompOffset = Vector3.RelativeLeft * 1.8F + Vector3.RelativeFront * 1.0F
            ElseIf attackStrength > 0 Then
                stompCount = 5
                tier = 2
                stompOffset = Vector3.RelativeLeft * 1.0F + Vector3.RelativeFront * 0.5F
            End If

            ' The offset is relative to the user's facing. At tier 1 it stays zero, so the single
            ' stomp lands at the user's own position.
            Dim stompPos As Vector3 = user.GetOffsetInWorldCoords(stompOffset)

            ' Takes the height from the left foot bone so the first stomp sits at foot level
            ' rather than at the ped's origin.
            stompPos.Z = user.GetBoneCoord(GTA.Bone.IK_L_Foot).Z

            Dim stompHeading As Double = user.Heading
            Dim stompScale As Double = attackStrength
            Dim j As Byte = 1

            While j <= stompCount
                If stompCount > 1 Then
                    ' From the second pass on, stompPos.Z holds the ground height found for the
                    ' previous stomp, so each stomp starts from the last one's ground.
                    Dim footZ As Double = stompPos.Z
                    ' For example, j = 3 puts the stomp 1.5 m along stompHeading from the offset
                    ' point. The first stomp uses the user's own heading, because the turn is
                    ' added afterwards.
                    Dim stepOut As Double = j * 0.5

                    stompPos = user.GetOffsetInWorldCoords(stompOffset) + THelper.HeadingToDirection(stompHeading) * stepOut
                    stompPos.Z = footZ

                    ' Each stomp turns a further 360/stompCount degrees, which is 36 for 10 stomps. It
                    ' also steps out j*0.5 m, so 10 stomps span 0.5 to 5 m.
                    stompHeading = stompHeading + 360 / stompCount
                End If


                ' Effects are placed relative to the aux prop, 0.1 m above the stomp. Their size
                ' uses the scale before this pass's random growth; strength 1 gives 6.
                If THelper.checkPTFXPropAux() Then
                    THelper.ptfx_triggerOnEntity(THelper.ptfxPropAux, TokenDecoder.StompPtfxAsset, TokenDecoder.StompPtfxName, THelper.ptfxPropAuxGetOffset(stompPos + Vector3.WorldUp * 0.1F), New Vector3(0, 0, 0), stompScale * 6 * effectScale, 1)
                End If

                Dim decals As New List(Of THelper.TDecalTypes)

                decals.Add(THelper.TDecalTypes.bang_concrete_bang)
                decals.Add(THelper.TDecalTypes.bang_concrete_bang2)
                decals.Add(THelper.TDecalTypes.weapImpact_melee_concrete)

                ' Growth accumulates over the loop, so later stomps are larger. Starting from 1.0,
                ' ten stomps add up to 2.0 more.
                stompScale = stompScale + _random.NextDouble * 0.2

                ' The ground is probed from 0.5 m above the stomp point. The result is both this
                ' decal's position and the height carried into the next stomp.
                stompPos = THelper.getGroundPos(stompPos + Vector3.WorldUp * 0.5F)

                ' Width and height are 6 × stompScale × effectScale. At strength 0 (tier 1), the
                ' scale is only the random 0–0.2, so the decal is at most 1.2 across.
                THelper.addDecal(stompPos, decals(_random.Next(0, decals.Count)), 6 * stompScale * effectScale, 6 * stompScale * effectScale, 20, 1, 0.1, 0.1, 0.1)

                j += 1
            End While


            If tier = 3 Then
                ' Tier 3 places its explosion 10 m below the user and plays the stomp sound; tier
                ' 2 places it 20 m below with smaller values. Tier 1 gets neither.
                THelper.addExplosion(user.Position + Vector3.WorldDown * 10, THelper.TExplosionType.Bullet, 15, 0.2, True, False, Nothing)
                THelper.playSoundFromEntity(-1, TokenDecoder.StompSoundName, user, TokenDecoder.StompSoundSet)
            ElseIf tier = 2 Then
                THelper.addExplosion(user.Position + Vector3.WorldDown * 20, THelper.TExplosionType.Bullet, 10, 0.1, True, False, Nothing)
            End If

            Dim pushRadius As Double = 15

            Dim pushScale As Double = tier / 3
            Dim outwardDir As Vector3 = Vector3.Zero

            ' At tier 1 this is 0, so the push is purely upward. It is 0.5 at tier 2 and 1 at
            ' tier 3.
            Dim outwardFactor As Double = (tier - 1) / 2

            ' A long throw is checked first, so it replaces the tier's radius and scale entirely.
            If IsLongThrow Then
                pushRadius = 150
                pushScale = 3
            ElseIf tier = 2 Then
                pushRadius = 25
            ElseIf tier = 3 Then
                pushRadius = 35
            End If

            ' Gives tier 2 a factor of 1/3, tier 3 a factor of 0.5, and a long throw 1.5.
            pushScale = pushScale * 0.5

            Dim targets As New List(Of Entity)

            ' Props

            For Each thing In GTA.World.GetNearbyProps(user.Position, System.Math.Min(25, pushRadius))
                ' Each entity is checked in its own Try, so one failing entity does not stop the
                ' scan.
                Try
                    If IsValidTarget(thing) Then targets.Add(thing)
                Catch : End Try
            Next

            ' Vehicles

            For Each thing In GTA.World.GetNearbyVehicles(user.Position, pushRadius)
                Try
                    If IsValidTarget(thing) Then targets.Add(thing)
                Catch : End Try
            Next

            ' Peds

            For Each thing In GTA.World.GetNearbyPeds(user.Position, pushRadius)
                Try
                    If IsValidTarget(thing) Then targets.Add(thing)
                Catch : End Try
            Next


            For Each ent In targets
                Try
                    If THelper.Exists(ent) Then
                        ' The falloff is linear with a floor of 0.2. At radius 15, an entity 7.5 m
                        ' away gets 0.5, and anything beyond 12 m gets 0.2.
                        Dim falloff As Double = System.Math.Max(0.2, 1 - ent.Position.DistanceTo(user.Position) / pushRadius)

                        outwardDir = Vector3.Normalize(ent.Position - user.Position) * outwardFactor

                        If THelper.isPed(ent) Then
                            ' Any ped within 2 m is ragdolled, whatever the tier.
                            If ent.Position.DistanceTo(user.Position) < 2 Then THelper.setPedToRagdoll(DirectCast(ent, Ped), 1000, 1000, 0, True, True, False)
                            ' Only a normal charged release (power left at -1) shoots peds, and
                            ' only those on foot. Strength 1 gives 50.
                            If power = -1 AndAlso Not THelper.Exists(DirectCast(ent, Ped).CurrentVehicle) Then ShootPed(DirectCast(ent, Ped), CInt(50 * attackStrength))

                        ElseIf THelper.isVehicle(ent) Then
                            If tier > 1 Then
                                THelper.playSoundFromEntity(-1, TokenDecoder.VehicleImpactSound, ent, "")
                                RagdollNearbyPeds(DirectCast(ent, Vehicle))
                            End If

                        Else
                            If tier > 1 Then
                                THelper.detachProp(ent, outwardDir, pushScale)
                            End If
                        End If

                        Dim vel As Vector3 = ent.Velocity

                        If IsLongThrow Then vel = Vector3.Zero

                        ' Example: tier 3, 17.5 m away in a 35 m radius, forceFactor 1. The
                        ' falloff is 0.5 and pushScale 0.5, so the velocity gains 2.5 up and 2
                        ' outward.
                        ent.Velocity = vel + (Vector3.WorldUp * 10 + outwardDir * 8) * pushScale * falloff * forceFactor
                        ' The force has half the upward part of the velocity boost. It is applied
                        ' at a random point whose horizontal components lie between -1 and 1, so
                        ' entities also tumble.
                        ent.ApplyForce((Vector3.WorldUp * 5 + outwardDir * 8) * pushScale * falloff * forceFactor, Vector3.WorldNorth * _random.NextDouble + Vector3.WorldEast * _random.NextDouble + Vector3.WorldSouth * _random.NextDouble + Vector3.WorldWest * _random.NextDouble)
                    End If
                Catch : End Try

            Next

            If THelper.getPlayerCamPos.DistanceTo(user.Position) < 50 Then
                ' The shake fades linearly with the camera's distance from the user, to 0 at 50 m.
                Dim camFalloff As Double = 1 - THelper.getPlayerCamPos.DistanceTo(user.Position) / 50

                Dim shakeAmount As Double = 0.06

                If IsLongThrow Then
                    shakeAmount = 0.5
                ElseIf tier = 3 Then
                    shakeAmount = 0.18
                ElseIf tier = 2 Then
                    shakeAmount = 0.1
                End If

                ' Example: tier 3 with the camera 25 m away gives 0.18 × 0.5 × 1.2 = 0.108.
                THelper.shakePlayerCam(2, shakeAmount * camFalloff * 1.2 * shakeFactor)
            End If
        End Sub

        Private Sub EndJumpAttack()
            ' Only acts while an attack state is set, so repeated calls do nothing after the
            ' first.
            If AttackState > 0 Then
                AttackState = 0

                THelper.anim_stopPedAnim(user, TokenDecoder.ChargeAnimDict, TokenDecoder.ChargeAnimName, 2)
                THelper.anim_stopPedAnim(user, TokenDecoder.SpecialAnimDict, TokenDecoder.SpecialAnimName, 2)
            End If
        End Sub

        Private Function GetAirThrust() As Double
            If Not timeFrozen() Then
                Return _airThrust
            Else
                ' Frozen time doubles the reported thrust.
                Return _airThrust * 2
            End If
        End Function
    End Class

End Class
