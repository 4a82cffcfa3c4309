' Drives two timed effects built on native particle and animation helpers. PedAgent.tick is a
' per-frame state machine: it holds a ped in a looping arrest idle, plays a chosen animation,
' ragdolls and shoves the ped, then fires a burst of effects at its spine and either hides or
' kills it. TEnergyExplosion registers itself in _explosions when built, restarts a coloured core
' effect on every tick of its short life, and on its first tick only pushes, damages and ragdolls
' entities within radius. Both read the shared aux prop through THelper, so effect positions are
' offsets from that prop.
Imports GTA
Imports GTA.Math
Imports GTA.Native

Partial Public Class PortalScript
    Inherits GTA.Script

    Partial Public Class Effects

        Partial Private Class PedAgent

            ''' <summary>
            ''' Called once per frame; _stateStartTime is reset on entering states 2 and 4, and
            ''' state 5 has no branch, so a finished agent only runs the effect timer and
            ''' BlockPermanentEvents.
            ''' </summary>
            Public Sub tick()

                Dim spinePos As Vector3

                Dim ct As DateTime = DateAndTime.Now
                Dim ts As TimeSpan = ct.Subtract(_stateStartTime)

                ' Runs before the state branches, so in any state, from one second before
                ' _stateTimeoutMs (measured from _stateStartTime) on, three bursts fire on three
                ' bones, throttled to one set every 300 ms and skipped while the ped is off
                ' screen.
                If ts.TotalMilliseconds > _stateTimeoutMs - 1000 Then
                    ts = DateAndTime.Now.Subtract(_lastFxTime)
                    If ts.TotalMilliseconds > 300 Then
                        _lastFxTime = DateAndTime.Now
                        If Ped.IsOnScreen Then
                            THelper.ptfx_triggerOnPedBone(Ped, 12844, "scr_xs_celebration",
                                "scr_xs_money_rain_celeb",
                                New Vector3, New Vector3, 1, 1)
                            THelper.ptfx_triggerOnPedBone(Ped, 36029, "scr_xs_celebration",
                                "scr_xs_confetti_burst",
                                New Vector3, New Vector3, 0.5, 1)
                            THelper.ptfx_triggerOnPedBone(Ped, 6286, "scr_sr_tr",
                                "scr_sr_819_aircraft_confetti_burst",
                                New Vector3, New Vector3, 0.5, 1)
                        End If
                    End If

                End If

                ' Set again each frame so the ped keeps ignoring events while the sequence plays.
                Ped.BlockPermanentEvents = True

                If _state = 1 Then

                    ' Comparing the Boolean to 0 is true only when the ped is neither in a vehicle
                    ' nor already playing the idle, so the idle is started once and afterwards
                    ' only slowed to 0.7.
                    If (Ped.IsInVehicle OrElse THelper.anim_isPlayingPedAnim(Ped, "mp_arresting",
                                                       "idle",
                                                       1)) = 0 Then
                        THelper.anim_playPedAnim(Ped, "mp_arresting",
                                         "idle", 6, THelper.animFlags.unk2_air, False, 1, 0, True)
                    Else
                        THelper.anim_setAnimSpeed(Ped, "mp_arresting",
                                          "idle", 0.7)
                    End If

                    ts = DateAndTime.Now.Subtract(_stateStartTime)

                    ' The idle lasts _stateTimeoutMs; state 2 gets a fresh start time for its own
                    ' 500 ms check.
                    If ts.TotalMilliseconds > _stateTimeoutMs Then
                        _state = 2
                        _stateStartTime = DateAndTime.Now
                    End If
                ElseIf _state = 2 Then
                    ' If the animation is not yet playing, it is started at _animStartTime and
                    ' state 3 is forced after 500 ms even if it never takes; if it is playing or
                    ' the ped is in a vehicle, state 3 follows at once.
                    If (Ped.IsInVehicle OrElse THelper.anim_isPlayingPedAnim(Ped, _animDict, _animName, 1)) = 0 Then
                        THelper.anim_playPedAnim(Ped, _animDict, _animName, 7, THelper.animFlags.unk2_air, False, 1, _animStartTime, True)
                        ts = DateAndTime.Now.Subtract(_stateStartTime)
                        If ts.TotalMilliseconds > 500 Then _state = 3
                    Else
                        _state = 3
                    End If
                ElseIf _state = 3 Then
                    ' True when the ped is in a vehicle or the check with _animPhase (where the
                    ' other states pass 1) fails, which ends the animation and starts the fall.
                    If (Not Ped.IsInVehicle AndAlso THelper.anim_isPlayingPedAnim(Ped, _animDict, _animName, _animPhase)) = 0 Then
                        THelper.anim_stopPedAnim(Ped, _animDict, _animName, 1)
                        THelper.setPedToRagdoll(Ped, 1000, 1000, 0, True, True, False)
                        ' The relative push is mostly forward and a quarter down, so the ragdolled
                        ' ped pitches forward.
                        Ped.ApplyForceRelative(Vector3.RelativeFront + Vector3.RelativeBottom * 0.25F)
                        _state = 4
                        _stateStartTime = DateAndTime.Now
                    End If
                ElseIf _state = 4 Then
                    ts = DateAndTime.Now.Subtract(_stateStartTime)
                    ' Moves on after one second or as soon as the ped has nearly stopped,
                    ' whichever comes first.
                    If (ts.TotalMilliseconds > 1000 OrElse
                    Ped.Velocity.Length < 0.95) Then
                        _state = 5
                        ' State 5 is final; bDone tells the owner this agent is finished.
                        bDone = True

                        If THelper.checkPTFXPropAux() Then
                            spinePos = Ped.GetBoneCoord(Bone.SKEL_Spine0)
                            ' Clears any effects within 1 unit of the spine so the finishing burst
                            ' is not stacked on earlier ones.
                            THelper.ptfx_removeOnRange(spinePos, 1)

                            ' All five effects are placed on the aux prop at the spine's offset
                            ' from it, so they stay where the ped was rather than following the
                            ' body.
                            THelper.ptfx_triggerOnEntity(THelper.ptfxPropAux, "scr_xs_ropes", "scr_xs_rope_fire",
                                    THelper.ptfxPropAuxGetOffset(spinePos), Vector3.Zero, 0.5, 10)

                            THelper.ptfx_triggerOnEntity(THelper.ptfxPropAux, "scr_xs_ropes", "scr_xs_rope_fire_flash",
                                THelper.ptfxPropAuxGetOffset(spinePos), Vector3.Zero, 0.5, 10)

                            THelper.ptfx_triggerOnEntity(THelper.ptfxPropAux, "scr_xs_ropes", "scr_xs_rope_fire_sparks",
                            THelper.ptfxPropAuxGetOffset(spinePos), Vector3.Zero, 0.5, 1)

                            THelper.ptfx_triggerOnEntity(THelper.ptfxPropAux, "scr_xs_ropes", "scr_xs_small_explosions",
                            THelper.ptfxPropAuxGetOffset(spinePos), Vector3.Zero, 0.5, 2)

                            THelper.ptfx_triggerOnEntity(THelper.ptfxPropAux, "scr_xs_ropes", "scr_xs_explosion_burst",
                            THelper.ptfxPropAuxGetOffset(spinePos), Vector3.Zero,
                            0.1, 1)
                        End If

                        ' Other peds are hidden through the host's hidden-entity list; the player
                        ' character cannot be hidden that way and is killed.
                        If THelper.entityIs(Ped, Game.Player.Character) = False Then
                            PortalScript.HideEntity(Ped, _host._hiddenEntities)
                        Else
                            Ped.Kill()
                        End If

                    End If
                End If

            End Sub
        End Class

        Partial Public Class TEnergyExplosion
            ''' <summary>
            ''' World point of the blast; search centre and distance reference for falloff.
            ''' </summary>
            Private _origin As Vector3
            ''' <summary>
            ''' Scales only the core effect size, e.g. 20 * 1 * 1 = 20.
            ''' </summary>
            Public fxforce As Double
            Private _startTime As Date
            ''' <summary>
            ''' Scales push force, ped damage and the extra kick given to objects.
            ''' </summary>
            Public pushForce As Double
            ''' <summary>
            ''' Lifetime in milliseconds; tick calls [remove] once the age reaches it.
            ''' </summary>
            Public maxTimeAlive As Short
            Private _sparkEffectId As Integer
            Private _coreEffectId As Integer
            Private _fxScale As Double
            ''' <summary>
            ''' Computed once in the constructor, so the effect stays at the origin relative to the
            ''' aux prop.
            ''' </summary>
            Private _effectOffset As Vector3
            ''' <summary>
            ''' Ensures the push runs on the first tick only while the effect keeps restarting for
            ''' the rest of maxTimeAlive.
            ''' </summary>
            Private _pushPending As Boolean
            ''' <summary>
            ''' Search radius for the push and the base of the falloff.
            ''' </summary>
            Public radius As Double
            Private _script As Effects
            Public fxColor As Drawing.Color
            Public fxAlphaCoef As Double
            Public fxLightAlphaCoef As Double

            ''' <summary>
            ''' A flash at pPos in pColor, listed where TickAll ticks it; the caller then sets its
            ''' forces, and its own alphas and radius where the defaults (radius 10, as the falloff
            ''' in tick reckons) do not fit. The push runs on the first tick, and the flash removes
            ''' itself after maxTimeAlive ms.
            ''' </summary>
            Public Sub New(pPos As Vector3, pScript As Effects, pColor As Drawing.Color)
                _origin = pPos
                _script = pScript
                fxColor = pColor
                _startTime = Now
                maxTimeAlive = 250
                radius = 10
                fxAlphaCoef = 0.025
                fxLightAlphaCoef = 0.45
                _pushPending = True
                _fxScale = 1
                ' Called before ptfxPropAuxGetOffset, which reckons the offset against the aux
                ' prop; its result is not checked here, unlike in PedAgent.tick.
                THelper.checkPTFXPropAux()
                _effectOffset = THelper.ptfxPropAuxGetOffset(pPos)
                _explosions.Add(Me)
            End Sub

            ''' <summary>
            ''' Each tick in the lifetime replaces the core effect, e.g. fxforce 1, _fxScale 1 and
            ''' fxAlphaCoef 0.025 give scale 20 and alpha 0.25.
            ''' </summary>
            Public Sub tick()
                ' explosion
                Dim pushOrigin As Vector3

                Dim ct As DateTime = DateAndTime.Now
                Dim ts As TimeSpan = ct.Subtract(_startTime)
                If ts.TotalMilliseconds < maxTimeAlive Then
                    THelper.ptfx_setColorValues(_sparkEffectId, fxColor.R, fxColor.G, fxColor.B)
                    ' The previous core effect is stopped before a new one starts, so at most one
                    ' stays alive per explosion.
                    If _coreEffectId <> 0 Then
                        THelper.ptfx_stop(_coreEffectId)
                    End If
                    _coreEffectId = THelper.ptfx_startOnEntity(THelper.ptfxPropAux, "scr_xs_explosions", "ent_pumpkin_seed_explode",
                        _effectOffset, New Vector3, 20 * fxforce * _fxScale, 10 * _fxScale * fxAlphaCoef, False)

                    THelper.ptfx_setColorValues(_coreEffectId, fxColor.R, fxColor.G, fxColor.B)

                    If _pushPending Then
                        _pushPending = False
                        ' Directions are taken from a point behind the origin along attackDir,
                        ' which bends the push towards the attack direction.
                        pushOrigin = _origin - _script.attackDir

                        For Each nearbyEntity As Entity In World.GetNearbyEntities(_origin, radius)

                            Try
                                ' Skips missing entities, the user, invisible entities and
                                ' anything attached to the user.
                                If (THelper.Exists(nearbyEntity) _
                                            AndAlso THelper.entityIs(nearbyEntity, _script.user) = False _
                                            AndAlso nearbyEntity.IsVisible = True _
                                            AndAlso nearbyEntity.IsAttachedTo(_script.user) = False) = False Then
                                    Continue For
                                End If

                                Dim dir As Vector3 = (nearbyEntity.Position - pushOrigin).Normalized
                                Dim forceScale As Double = 1
                                ' Clamped to 0.1..1; with radius 10, distance 0 gives 1, distance
                                ' 10.5 gives 0.5, and 18.9 or more gives the floor 0.1.
                                Dim falloff As Double = System.Math.Max(0.1, System.Math.Min(1, 1 - nearbyEntity.Position.DistanceTo(_origin) / (Me.radius * 2.1)))
                                If THelper.isVehicle(nearbyEntity) Then
                                    forceScale = 0.3
                                    ' Damage is placed one unit back along dir from the vehicle's
                                    ' centre, on the side facing the blast.
                                    THelper.damageVehicleVisual(CType(nearbyEntity, GTA.Vehicle),
                                        nearbyEntity.Position - dir, 100, 100, 0, 1, 0.2)

                                    CType(nearbyEntity, GTA.Vehicle).SmashWindow(GTA.VehicleWindow.BackLeftWindow)
                                    CType(nearbyEntity, GTA.Vehicle).SmashWindow(GTA.VehicleWindow.BackRightWindow)
                                    CType(nearbyEntity, GTA.Vehicle).SmashWindow(GTA.VehicleWindow.FrontLeftWindow)
                                    CType(nearbyEntity, GTA.Vehicle).SmashWindow(GTA.VehicleWindow.FrontRightWindow)

                                    ' The explosion is owned by the user.
                                    THelper.addExplosion(nearbyEntity.Position, THelper.TExplosionType.Train, 2, 0,
                                        True, True, _script.user)
                                ElseIf THelper.isPed(nearbyEntity) Then
                                    If Not THelper.Exists(CType(nearbyEntity, Ped).CurrentVehicle) Then
                                        THelper.setPedToRagdoll(CType(nearbyEntity, Ped), 1000, 1000, 0, True, True, False)
                                        THelper.playSoundFromEntity(-1, TokenDecoder.b6Wo7MhHvUB95WSWVNZWHX2wT8WSWVNZWHX2wT5ivAEjMlU1fX5AmFfuZxuVSEiA, nearbyEntity, TokenDecoder.mFfuZxuVSEiA6Ak9Gil9Ieprf833oLqLAIwOAZ533oLqLAIwOAZAuYKhF7kVlznA)
                                        ' The damage grows with closeness and push force, e.g. falloff
                                        ' 1 and pushForce 0.5 give 50 + 50 = 100.
                                        _script.ShootPed(CType(nearbyEntity, Ped), CInt(50 * falloff + 100 * pushForce))
                                    ElseIf THelper.entityIs(nearbyEntity, Game.Player.Character) = False Then
                                        ' Peds inside a vehicle, other than the player's
                                        ' character, are not ragdolled directly; their vehicle is
                                        ' passed to RagdollNearbyPeds.
                                        _script.RagdollNearbyPeds(CType(nearbyEntity, Ped).CurrentVehicle)
                                    End If
                                End If

                                ' Force is 20 * pushForce * forceScale * falloff, e.g. pushForce
                                ' 0.5 on a vehicle at falloff 0.5 gives 1.5.
                                nearbyEntity.ApplyForce(dir * CSng(20 * pushForce) * CSng(forceScale) * CSng(falloff))

                                ' Only resting objects are detached and given a second kick of 15
                                ' * forceScale * pushForce, with WorldNorth + WorldEast as the
                                ' second vector.
                                If THelper.isObject(nearbyEntity) AndAlso nearbyEntity.Velocity.Length = 0 Then

                                    THelper.detachProp(nearbyEntity, dir, 1)

                                    nearbyEntity.ApplyForce(dir * 15 * CSng(forceScale) * CSng(pushForce), Vector3.WorldNorth + Vector3.WorldEast)

                                End If
                            Catch
                            End Try

                        Next

                    End If

                Else
                    ' Reached on every tick after maxTimeAlive.
                    [remove]()
                End If
            End Sub

        End Class

    End Class
End Class
