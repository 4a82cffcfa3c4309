' Runs the pull, swallow and teardown steps of a black-hole effect. PullNearbyEntities first
' releases the entities from the last pass through RagdollAndClearEntities, then refills the
' shared _affectedEntities list from props, peds and vehicles around pos. SwallowEntity consumes
' one victim: it plays sound, spawns debris and flashes, and grows the hole slightly. remove
' undoes everything the hole holds. DebrisParticle shrinks one particle effect per tick and throws
' once it is spent.
Imports GTA
Imports GTA.Native
Imports GTA.Math

Partial Public Class PortalScript
    Inherits Script

    Partial Public Class Effects

        Partial Public Class TBlackHole

            Private Sub PullNearbyEntities(pSize As Double)
                ' Clearing first means each call rebuilds the target list from scratch instead of
                ' piling onto the previous pass.
                RagdollAndClearEntities()
                ' Range grows with pSize and pull strength, capped at 300; e.g. pSize = 2 and strength
                ' 5 gives 100, so props are searched within 50 and peds and vehicles within 100.
                Dim range As Double = System.Math.Min(300.0, pSize * 10.0 * _pullStrength)
                ' A strength of zero or less gathers nothing, so the list stays empty after the
                ' clear above.
                If _pullStrength > 0.0 Then
                    For Each nearbyProp As Prop In World.GetNearbyProps(pos, CSng(range * 0.5))
                        If _script.IsValidTarget(nearbyProp) Then
                            _affectedEntities.Add(nearbyProp)
                            [Function].Call(Hash.SET_ENTITY_MAX_SPEED, nearbyProp, 500.0)
                            THelper.detachProp(nearbyProp, Vector3.WorldUp, 1.0)
                            ' The caps are checked against the whole list, not per kind. Props
                            ' stop at 11. Peds stop once the total reaches 31, and vehicles once
                            ' it reaches 51. With 11 props, at most 20 peds fit.
                            If _affectedEntities.Count > 10 Then Exit For
                        End If
                    Next
                    For Each nearbyPed As Ped In World.GetNearbyPeds(pos, CSng(range))
                        ' A failing ped is skipped so the rest of the scan goes on. Props have no
                        ' such guard.
                        Try
                            If _script.IsValidTarget(nearbyPed) AndAlso Not nearbyPed.IsInVehicle() Then
                                _affectedEntities.Add(nearbyPed)
                                [Function].Call(Hash.SET_ENTITY_MAX_SPEED, nearbyPed, 500.0)
                                If _affectedEntities.Count > 30 Then Exit For
                            End If
                        Catch
                        End Try
                    Next
                    For Each nearbyVehicle As Vehicle In World.GetNearbyVehicles(pos, CSng(range))
                        Try
                            If _script.IsValidTarget(nearbyVehicle) Then
                                _affectedEntities.Add(nearbyVehicle)
                                [Function].Call(Hash.SET_ENTITY_MAX_SPEED, nearbyVehicle, 500.0)
                                If _affectedEntities.Count > 50 Then Return
                            End If
                        Catch
                        End Try
                    Next
                End If
            End Sub

            Private Sub RagdollAndClearEntities()
                ' Vehicles get gravity back. Peds are ragdolled and also get gravity back.
                ' Entities that no longer exist, or any other kind, are passed over.
                For Each affected As Entity In _affectedEntities
                    ' An error on one entity is swallowed so the others are still released and the
                    ' list is still cleared.
                    Try
                        If THelper.Exists(affected) Then
                            If THelper.isVehicle(affected) Then
                                [Function].Call(Hash.SET_VEHICLE_GRAVITY, affected, True)
                            ElseIf THelper.isPed(affected) Then
                                THelper.setPedToRagdoll(CType(affected, Ped), 1000, 1000, 0, True, True, False)
                                [Function].Call(Hash.SET_PED_GRAVITY, affected, True)
                            End If
                        End If
                    Catch
                    End Try
                Next
                _affectedEntities.Clear()
            End Sub

            ''' <summary>
            ''' Tears down the hole in this order: release entities, show a final flash, remove the
            ''' particle effects, end the debris, then stop the ambient sound.
            ''' </summary>
            Public Sub remove()
                RagdollAndClearEntities()
                ' Push force and radius are set to zero here, and the effect force scales with the
                ' hole, e.g. size 3 gives 6.
                Dim explosion As New TEnergyExplosion(pos, _script, _script.spaceStone.fxColor)
                explosion.pushForce = 0.0
                explosion.fxforce = _size * 2.0
                explosion.fxAlphaCoef = 0.5
                explosion.fxLightAlphaCoef = 1.0
                explosion.radius = 0.0
                For Each effectId As Integer In _effectIds
                    THelper.ptfx_remove(effectId, False)
                Next
                _effectIds.Clear()
                ' The debris effects go with the hole rather than run on after it.
                For Each debris As DebrisParticle In _debris
                    debris.finish()
                Next
                _debris.Clear()
                If _ambientSound IsNot Nothing Then
                    _ambientSound.stopPlay(True)
                    _ambientSound = Nothing
                End If
            End Sub

            Private Sub SwallowEntity(victim As Entity)
                ' Any pull sound still playing is stopped first, so only one plays at a time.
                If _pullSound IsNot Nothing Then
                    _pullSound.stopPlay(True)
                    _pullSound = Nothing
                End If
                _pullSound = THelper.play3DSound(PortalScript._resourcesPath & TokenDecoder.P5q4gGoJeKEM80288WTyJwXzG30288WTyJwXzG5sXiWlG5WlWauAwrJBtrRX03fA & PortalScript._soundSuffix, pos, False, 1.0, 65.0, False, False)
                If victim.Model.IsTrain Then PortalScript._derailTrain.derailTrain(victim, _script.user, True)
                ' The scale is capped at 5. A hole of size 8 starts its debris effect at 2.5 with
                ' a base scale of 5. A hole of size 2 uses 1 and 2.
                Dim scale As Double = System.Math.Min(5.0, _size)
                _debris.Add(New DebrisParticle(THelper.ptfx_startOnEntity(THelper.ptfxPropAux, TokenDecoder.wrJBtrRX03fC99KYYCfgKDguT3FgUc1FVKdF2l5FgUc1FVKdF2lAt7Nxm1mXpqkA, TokenDecoder.oUd0dFvYmROIBoUd0dFvYmROI3Ow7Ne19LZAOw5THn2QeaLCbkFATHn2QeaLCbkA, THelper.ptfxPropAuxGetOffset(pos + Vector3.WorldDown * 0.2F), New Vector3(0.0F, 0.0F, 0.0F), scale * 0.5, 10.0, False), scale * 1.0))
                Dim explosion As New TEnergyExplosion(pos, _script, _script.spaceStone.fxColor)
                explosion.pushForce = 0.0
                explosion.fxforce = 3.0
                explosion.fxAlphaCoef = 0.00251
                explosion.fxLightAlphaCoef = 0.25
                explosion.radius = 0.0
                ' A second flash is placed at the victim, with a force equal to the length of the
                ' victim's model dimensions.
                explosion = New TEnergyExplosion(victim.Position, _script, _script.spaceStone.fxColor)
                explosion.pushForce = 0.0
                explosion.fxforce = victim.Model.GetDimensions().Length()
                explosion.fxAlphaCoef = 0.00251
                explosion.fxLightAlphaCoef = 0.1
                explosion.radius = 0.0
                ' The player and peds with max health of 300 or more are not hidden. Instead they
                ' are ragdolled, shot, and the hole is set collapsing. Every other victim is
                ' hidden.
                If Not (THelper.entityIs(victim, Game.Player.Character) OrElse (THelper.isPed(victim) AndAlso victim.MaxHealth >= 300)) Then
                    PortalScript.HideEntity(victim, _script._hiddenEntities)
                Else
                    If THelper.isPed(victim) Then
                        THelper.setPedToRagdoll(CType(victim, Ped), 1000, 1000, 0, True, True, False)
                        _script.ShootPed(CType(victim, Ped), 200)
                    End If
                    _isCollapsing = True
                End If
                ' Each swallow grows the hole by 0.001.
                setSize(_size + 0.001)
            End Sub

            ''' <summary>
            ''' Linear search by entity identity. Entries whose comparison throws are skipped, and
            ''' Nothing is returned when no entry matches.
            ''' </summary>
            Private Function FindEntityForce(ent As Entity) As EntityForce
                For Each item As EntityForce In _entityForces
                    Try
                        If THelper.entityIs(item.ent, ent) Then Return item
                    Catch
                    End Try
                Next
                Return Nothing
            End Function

            ''' <summary>
            ''' Wraps one particle effect that fades from its base scale to nothing over about
            ''' twenty ticks.
            ''' </summary>
            Private Class DebrisParticle
                Private _ptfxHandle As Integer
                Private _remaining As Double
                Private _baseScale As Double

                Public Sub New(pPtfxHandle As Integer, pBaseScale As Double)
                    _ptfxHandle = pPtfxHandle
                    _baseScale = pBaseScale
                    _remaining = 1.0
                End Sub

                ''' <summary>
                ''' Removes the effect at once, whatever fade remains.
                ''' </summary>
                Public Sub finish()
                    THelper.ptfx_remove(_ptfxHandle, False)
                End Sub

                Public Sub tick()
                    ' The scale is applied before the decrement, so the first tick shows the full
                    ' base scale.
                    THelper.ptfx_setScale(_ptfxHandle, _baseScale * _remaining)
                    If _remaining > 0.0 Then
                        _remaining -= 0.05
                    Else
                        THelper.ptfx_remove(_ptfxHandle, False)
                        _ptfxHandle = 0
                        ' Throwing marks the particle as spent, so the caller must catch it and
                        ' drop this instance.
                        Throw New Exception(TokenDecoder.WBMYCWqRVbo73i1VsvIPFhaln3nzXanWbFt8U35nzXanWbFt8U3AAT1IUIWSiltA)
                    End If
                End Sub
            End Class

        End Class

    End Class

End Class
