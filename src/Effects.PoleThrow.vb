' Runs the special attack and the grab, lift and release of a lamp-pole entity by the player.
' attack_specialAttack clears the charging flags and then either starts a new attack or advances
' or stops whichever attack is already running. GrabLampPole either records a pole and sets
' _poleGrabStage to 1, or, when a pole is already held, hands it to liftThrown through StartLift.
' ReleaseEntity runs UpdateGrab, which moves the grab through stages 1 to 4: sprint, play the
' animation, pick up the pole and stop the animation. When the lift's throw timer reaches zero,
' ReleaseEntity drops the held pole. The methods share _poleGrabStage, _poleTarget, _heldPole and
' _isLifting.
Imports GTA
Imports GTA.Math
Imports GTA.Native

Partial Public Class PortalScript
    Inherits Script

    Partial Public Class Effects

#Region "Strutture x params e dichiarazione variabili"

#End Region

        Public Sub attack_specialAttack()
            'chiamo l'attacco speciale
            If Not user.IsAlive Then
                Return
            End If

            UpdateSpecialCharge()
            bChargingAttack = False
            bChargingSpecialAttack = False

            'deve cominciare l'attack

            If attackInProgress() = False Then
                ' With no attack running, a shot is fired first. The held object is thrown unless
                ' a grab is possible and grabEntWithMind_step is still 0 or less. In that case
                ' only teleport_car_crash acquires a target.
                FireShotAndDispatch()
                If Not (canGrabEnt() AndAlso grabEntWithMind_step <= 0) Then
                    thrownEnt()
                Else
                    If specialAttack = SpecialAttackType.teleport_car_crash Then
                        AcquireTarget()
                    End If
                End If
            Else

                ' Only the first matching branch runs, so a beam stage takes priority over aiming,
                ' stone, soul and black-hole handling. FireShotAndDispatch is then called in every
                ' case.
                If _beamStage > 0 Then
                    bChargingAttack = False
                    bChargingSpecialAttack = False
                    _attackRequested = True
                ElseIf ShootState > 0 AndAlso Not _isAiming Then
                    _isAiming = True
                ElseIf turnIntoStoneShoot_inProgress() Then
                    ResetStoneAttack()

                ElseIf stealSoulShoot_inProgress() Then
                    StopSoulDrain()

                ElseIf blackHoleCreate_inProgress() Then
                    ReleaseBlackHole()
                End If

                FireShotAndDispatch()

            End If

        End Sub


        Public Function isLampPoleOk(ByVal ent As Entity) As Boolean

            ' A missing entity gives False. Otherwise the native's result must be above 0.5.
            If THelper.Exists(ent) Then
                If [Function].Call(Of Double)(CType(&HB6FBFD079B8D0596UL, Hash), ent, 1) > 0.5 Then
                    Return True
                End If
            End If

            Return False

        End Function

        Private Sub GrabLampPole(ByVal pole As Entity)
            'questo prende in mano un lampione sotto di se

            If Not THelper.Exists(_heldPole) Then
                ' An invalid pole leaves _poleGrabStage unchanged, so no grab starts. When a pole
                ' is already held, the argument is ignored.
                If isLampPoleOk(pole) Then
                    Me._poleTarget = pole
                    _poleGrabStage = 1
                End If
            Else
                StartLift()
            End If


        End Sub

        'gestisce il comportamento e le animazioni dell'afferrare il lampione, il portarlo e l'attaccamento
        Private Sub UpdateGrab()
            If _poleGrabStage <= 0 Then
                Return
            End If

            ' In stage 1 the user sprints while HasClearPathTo(2, _poleTarget) is true. If
            ' sprintToTarget returns False, the grab is abandoned. Once the check fails, the
            ' sprint stops and stage 2 begins.
            If _poleGrabStage = 1 Then
                If HasClearPathTo(2, _poleTarget) Then
                    If sprintToTarget(_poleTarget.Position) = False Then
                        _poleGrabStage = 0
                    End If
                Else
                    Me.stopSprintToTarget()
                    _poleGrabStage = 2
                End If


            ElseIf _poleGrabStage = 2 Then
                ' The animation is requested on each call until the check sees it playing.
                If Not THelper.anim_isPlayingPedAnim(user, TokenDecoder.ThrowCheckDict, TokenDecoder.ThrowCheckName, 1) Then
                    THelper.anim_playPedAnim(user, TokenDecoder.ThrowPlayDict, TokenDecoder.ThrowPlayName, 8, THelper.animFlags.normal, False, 1, 0, True)
                Else
                    _poleGrabStage = 3
                End If

            ElseIf _poleGrabStage = 3 Then

                THelper.anim_setAnimSpeed(user, TokenDecoder.ThrowSpeedDict, TokenDecoder.ThrowSpeedName, 2)

                ' The pole is picked up once the check at 0.174 fails. PickUpPole's result is
                ' ignored, so the stage still moves to 4 if the pickup fails.
                If Not THelper.anim_isPlayingPedAnim(user, TokenDecoder.ThrowReleaseDict, TokenDecoder.ThrowReleaseName, 0.174) Then
                    PickUpPole(_poleTarget)
                    _poleGrabStage = 4
                End If

            ElseIf _poleGrabStage = 4 Then

                THelper.anim_setAnimSpeed(user, TokenDecoder.ThrowFollowSpeedDict, TokenDecoder.ThrowFollowSpeedName, 2)

                ' Stage 4 ends when the check at 0.598 fails. The animation is then stopped and
                ' the grab returns to idle at 0.
                If Not THelper.anim_isPlayingPedAnim(user, TokenDecoder.ThrowEndDict, TokenDecoder.ThrowEndName, 0.598) Then
                    THelper.anim_stopPedAnim(user, TokenDecoder.ThrowStopDict, TokenDecoder.ThrowStopName, 2)
                    _poleGrabStage = 0
                End If
            End If

        End Sub

        Private Function PickUpPole(ByVal ent As Entity) As Boolean
            Dim boneRot As Vector3

            ' If this check fails, the previous _heldPole is kept. Past it, _heldPole is cleared
            ' first, so a missing entity leaves nothing held.
            If Not IsValidTarget(ent) Then
                Return False
            End If

            _heldPole = Nothing

            If THelper.Exists(ent) Then

                Dim hashProp As Model = ent.Model
                THelper.playSoundFromEntity(-1, TokenDecoder.LaunchSoundName, user, TokenDecoder.LaunchSoundSet)
                THelper.ptfx_triggerOnPedBone(user, 57005, TokenDecoder.HandFxDict, TokenDecoder.HandFxName, boneRot, boneRot, 1, 1)
                THelper.ptfx_triggerOnEntity(ent, TokenDecoder.ImpactFxDict, TokenDecoder.ImpactFxName, Vector3.Zero, Vector3.Zero, 1.5, 1)


                _heldPole = ent
                ' The pole is detached and unfrozen before a bullet is fired at it from just
                ' above. Script.Wait(0) lets one frame pass before the pole is attached to the
                ' user's hand bone with collision off.
                _heldPole.Detach()
                _heldPole.FreezePosition = False
                Dim shotFrom As Vector3 = _heldPole.Position.Around(0.3) + Vector3.WorldUp
                Dim shotTo As Vector3 = _heldPole.Position

                THelper.fireSingleBullet(shotFrom, shotTo, Nothing, 1000, 500, _weaponHash, True, True, False, True)
                Script.Wait(0)

                THelper.attachEntToEnt(_heldPole, user, 0, THelper.getPedBoneIndex(user, 57005), _attachOffset, New Vector3(-85, 100, 0), False, False, False, False, True)
                THelper.setCollision(_heldPole, False, True)

                THelper.addExplosion(user.Position + Vector3.WorldDown * 15, THelper.TExplosionType.Bike, 0.1, 0, False, False, Nothing)

                ' The IsProtectedEntity check stops the same pole from being added twice.
                If Not IsProtectedEntity(_heldPole) Then
                    Me.protectedEntities.Add(_heldPole)
                End If


                Return True

            Else
                Return False
            End If

        End Function

        Private Sub ReleaseEntity()
            'mi aspetto che il player scaglia il palo

            UpdateGrab()

            UpdateDroneAttack()

            ' A release needs both the lift flag and a zero ThrowTimer. _isLifting is only set by
            ' StartLift, which runs only while a pole is held.
            If _isLifting AndAlso liftThrown.ThrowTimer = 0 Then
                _isLifting = False

                _heldPole.Detach()
                Dim shotFrom As Vector3 = _heldPole.Position
                Dim shotTo As Vector3 = _heldPole.Position.Around(0.1) + Vector3.WorldUp

                THelper.fireSingleBullet(shotFrom, shotTo, Nothing, 1000, 500, _weaponHash, True, True, False, True)
                THelper.addExplosion(shotFrom, THelper.TExplosionType.Bike, 0.1, 0, False, False, Nothing)
                Script.Wait(0)
                ' After a frame has passed, the pole gets a downward velocity and force. The
                ' reference is then cleared, so the next GrabLampPole starts a fresh grab.
                _heldPole.Velocity = Vector3.WorldDown * 5
                _heldPole.ApplyForce(Vector3.WorldDown * 5)
                _heldPole = Nothing
            End If
        End Sub

#Region "Spin Lampione"

        Private Sub StartLift()
            ' The held pole is passed to liftThrown with a spin request and mind-control
            ' protection off. Any existing _spawnedVehicle is deleted.
            liftThrown.TargetProp = Me._heldPole
            liftThrown.bSpinRequested = True
            liftThrown.setMindControl_protectEnt(False)
            _isLifting = True

            If THelper.Exists(_spawnedVehicle) Then
                _spawnedVehicle.Delete()
            End If
        End Sub

#End Region


    End Class
End Class
