' Turns the victim into stone at most once, guarded by bIsStone, and only if the victim still
' exists. For the stone attack type, a ped gets a random pose animation (or none) and props
' attached to its bones. A vehicle instead gets attached props and particle effects, then its
' passengers are ragdolled, nearby valid targets are pushed away, and the vehicle is launched
' upward. The water and animal types call explode instead. Afterwards every prop in _attachedProps
' is passed to a native call, and _lastStoneTime records when the conversion ran.
Imports GTA
Imports GTA.Math
Imports GTA.Native

Partial Public Class PortalScript
    Inherits Script

    Partial Public Class Effects

        Partial Public Class TStonePed
            ''' <summary>
            ''' Records whether the victim was a ped at conversion time, so the ped and vehicle
            ''' paths below and later code read the same classification.
            ''' </summary>
            Private _isPed As Boolean

            ''' <summary>
            ''' Repeated calls do nothing once bIsStone is set. _lastStoneTime is still stamped on
            ''' the first call even when the victim no longer exists and nothing else happens.
            ''' </summary>
            Public Sub turnIntoStone()
                ' Set before any work, so an exception further down still leaves the entity marked
                ' as stone.
                If Not bIsStone Then
                    bIsStone = True
                    If THelper.Exists(victim) Then
                        ' Both flags are taken from the live entity here and select the ped
                        ' branch, the vehicle branch, or neither.
                        _isPed = THelper.isPed(victim)
                        _isVehicle = THelper.isVehicle(victim)
                        If type = SpecialAttackType.turn_into_stone Then
                            If _isPed Then
                                ' Six candidate animations are always offered. Each AnimInfo also
                                ' receives a fixed fraction as its third argument.
                                Dim stoneAnims As New List(Of AnimInfo)
                                stoneAnims.Add(New AnimInfo(TokenDecoder.AnimDict1, TokenDecoder.AnimName1, 0.454043745994568))
                                stoneAnims.Add(New AnimInfo(TokenDecoder.AnimDict2, TokenDecoder.AnimName2, 0.622044086456299))
                                stoneAnims.Add(New AnimInfo(TokenDecoder.AnimDict3, TokenDecoder.AnimName3, 0.259198218584061))
                                stoneAnims.Add(New AnimInfo(TokenDecoder.AnimDict4, TokenDecoder.AnimName4, 0.343198388814926))
                                stoneAnims.Add(New AnimInfo(TokenDecoder.AnimDict5, TokenDecoder.AnimName5, 0.431198418140411))
                                stoneAnims.Add(New AnimInfo(TokenDecoder.AnimDict6, TokenDecoder.AnimName6, 0.578198552131653))
                                ' A victim moving faster than 3 units per second also gets two
                                ' extra animations, giving eight candidates instead of six.
                                If victim.Velocity.Length > 3 Then 'moving
                                    stoneAnims.Add(New AnimInfo(TokenDecoder.AnimDict7, TokenDecoder.AnimName7, 0.487152457237244))
                                    stoneAnims.Add(New AnimInfo(TokenDecoder.AnimDict8, TokenDecoder.AnimName8, 0.670145153999329))
                                End If

                                ' NextDouble exceeds 0.2 about 80% of the time, and then one entry
                                ' is picked uniformly. Next(0, Count) excludes Count, so a
                                ' standing ped gets an index from 0 to 5 and a moving one from 0
                                ' to 7. Otherwise _animInfo is cleared.
                                If PortalScript._random.NextDouble() > 0.2 Then
                                    _animInfo = stoneAnims(PortalScript._random.Next(0, stoneAnims.Count))
                                Else
                                    _animInfo = Nothing
                                End If

                                ' These bones each get one prop at the bone origin, covering head,
                                ' hands, arms, spine, neck and thighs.
                                AttachPropToBone(Bone.IK_Head, Vector3.Zero)
                                AttachPropToBone(Bone.IK_L_Hand, Vector3.Zero)
                                AttachPropToBone(Bone.IK_R_Hand, Vector3.Zero)
                                AttachPropToBone(Bone.SKEL_L_Forearm, Vector3.Zero)
                                AttachPropToBone(Bone.SKEL_R_Forearm, Vector3.Zero)
                                AttachPropToBone(Bone.SKEL_L_UpperArm, Vector3.Zero)
                                AttachPropToBone(Bone.SKEL_R_UpperArm, Vector3.Zero)
                                AttachPropToBone(Bone.SKEL_Spine3, Vector3.Zero)
                                AttachPropToBone(Bone.SKEL_Neck_1, Vector3.Zero)
                                AttachPropToBone(Bone.SKEL_Spine1, Vector3.Zero)
                                AttachPropToBone(Bone.SKEL_Spine0, Vector3.Zero)
                                AttachPropToBone(Bone.SKEL_L_Thigh, Vector3.Zero)
                                AttachPropToBone(Bone.SKEL_R_Thigh, Vector3.Zero)

                                ' Each calf receives two props, one shifted -0.1 and one shifted
                                ' 0.2 along the bone's X axis.
                                AttachPropToBone(Bone.SKEL_L_Calf, New Vector3(-0.1F, 0, 0))
                                AttachPropToBone(Bone.SKEL_R_Calf, New Vector3(-0.1F, 0, 0))

                                AttachPropToBone(Bone.SKEL_L_Calf, New Vector3(0.2F, 0, 0))
                                AttachPropToBone(Bone.SKEL_R_Calf, New Vector3(0.2F, 0, 0))

                                AttachPropToBone(Bone.IK_L_Foot, Vector3.Zero)
                                AttachPropToBone(Bone.IK_R_Foot, Vector3.Zero)
                            ElseIf _isVehicle Then
                                ' Bicycles, motorbikes and quadbikes get an empty-named prop plus
                                ' two bike props. Quadbikes also get two quad props first.
                                If victim.Model.IsBicycle OrElse victim.Model.IsBike OrElse victim.Model.IsQuadbike Then


                                    SpawnAttachedProp("", Vector3.Zero, New Model())
                                    If victim.Model.IsQuadbike Then
                                        SpawnAttachedProp(TokenDecoder.QuadPropModel1, Vector3.Zero, New Model())
                                        SpawnAttachedProp(TokenDecoder.QuadPropModel2, Vector3.Zero, New Model())
                                    End If
                                    SpawnAttachedProp(TokenDecoder.BikePropModel1, Vector3.Zero, New Model())
                                    SpawnAttachedProp(TokenDecoder.BikePropModel2, Vector3.Zero, New Model())
                                Else
                                    ' Random.Next(1, 5) returns 1 to 4, so a draw of 3 appends "3"
                                    ' to the prefix.
                                    SpawnAttachedProp("", Vector3.Zero, New Model(TokenDecoder.StonePropPrefix & CStr(PortalScript._random.Next(1, 5))))

                                    ' Effects play only when the helper prop check passes. The
                                    ' first is placed at the victim; the other three are each at a
                                    ' separate random point 1.5 units around it.
                                    If THelper.checkPTFXPropAux() Then
                                        THelper.ptfx_triggerOnEntity(THelper.ptfxPropAux, TokenDecoder.PtfxAsset1, TokenDecoder.PtfxName1, THelper.ptfxPropAuxGetOffset(victim.Position), Vector3.Zero, 3, 1)

                                        THelper.ptfx_triggerOnEntity(THelper.ptfxPropAux, TokenDecoder.PtfxAsset2, TokenDecoder.PtfxName2, THelper.ptfxPropAuxGetOffset(victim.Position.Around(1.5F)), Vector3.Zero, 3, 1)
                                        THelper.ptfx_triggerOnEntity(THelper.ptfxPropAux, TokenDecoder.PtfxAsset3, TokenDecoder.PtfxName3, THelper.ptfxPropAuxGetOffset(victim.Position.Around(1.5F)), Vector3.Zero, 3, 1)
                                        THelper.ptfx_triggerOnEntity(THelper.ptfxPropAux, TokenDecoder.PtfxAsset4, TokenDecoder.PtfxName4, THelper.ptfxPropAuxGetOffset(victim.Position.Around(1.5F)), Vector3.Zero, 3, 1)
                                    End If
                                End If

                                ' The cast is sound here because this branch runs only for
                                ' vehicles. Tasks are cleared before the ragdoll, and a failure on
                                ' one passenger is swallowed so the rest are still processed.
                                For Each i As Ped In THelper.getVehPassengers(CType(victim, Vehicle))
                                    Try
                                        i.Task.ClearAllImmediately()
                                        THelper.setPedToRagdoll(i, 1000, 1000, 0, True, True, False)
                                    Catch
                                    End Try
                                Next
                                'rag and push.
                                For Each i As Entity In World.GetNearbyEntities(victim.Position, 15)
                                    ' Each entity is guarded separately, so one failing entity
                                    ' does not stop the push for the others.
                                    Try
                                        If _script.IsValidTarget(i) Then
                                            ' Push is away from the victim plus upward, scaled by
                                            ' (15 - distance) * 1.2 / 15. At 5 units the factor is
                                            ' 0.8, and at 15 units it is 0, so nearer entities get
                                            ' the stronger push.
                                            i.ApplyForce((Vector3.Normalize(i.Position - victim.Position) + Vector3.WorldUp) * CSng((15 - i.Position.DistanceTo(victim.Position)) * 1.2) / 15)
                                            ' Peds are also ragdolled after the push, using the
                                            ' same arguments as the passengers.
                                            If THelper.isPed(i) Then
                                                THelper.setPedToRagdoll(CType(i, Ped), 1000, 1000, 0, True, True, False)

                                            End If
                                        End If
                                    Catch

                                    End Try
                                Next
                                ' The 25 units of upward velocity add to the vehicle's current
                                ' velocity rather than replacing it.
                                victim.Velocity = victim.Velocity + (Vector3.WorldUp * 25)

                            Else

                            End If
                        ElseIf type = SpecialAttackType.turn_into_water Then
                            ' The water and animal types share the same explode handling and skip
                            ' the prop and push logic.
                            explode()
                        ElseIf type = SpecialAttackType.turn_into_animal Then
                            explode()
                        End If
                        ' Runs for every attack type whenever the victim exists, over whatever
                        ' props the branches above added.
                        For Each i As Prop In _attachedProps
                            Try
                                ' Each prop is passed to the native with 300. A failure on one
                                ' prop is ignored so the loop continues.
                                [Function].Call(CType(&H5927F96A78577363L, Hash), i, 300)
                            Catch
                            End Try
                        Next


                    End If

                    ' Stamped on every first conversion, whether or not the victim existed.
                    _lastStoneTime = Now
                End If
            End Sub
        End Class

    End Class
End Class
