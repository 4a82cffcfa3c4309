' Runs a per-tick attack cycle for the controlled ped. When idle and ready, it picks a target and
' an attack, sets `_pendingAttack` and `_chargeStart`, charges on later ticks, then releases the
' attack once the charge window closes. The jump attack instead hands off to a multi-tick
' `_jumpStep` sequence that ends in a ground smash. Any busy state (attacking, jumping, or a live
' ragdolled target ped) refreshes `_lastBusyTime`, which blocks new target selection for 2000 ms.
' `PickRandomSpecialAttack` and `GetSpecialChargeWindow` supply the replacement attack and the
' charge length used during selection.
Imports GTA
Imports GTA.Math
Imports GTA.Native
Imports System.Drawing
Imports System.Media

Partial Public Class PortalScript
    Inherits Script

    Partial Public Class AttackBehavior

        ''' <summary>
        ''' _jumpStep drives the jump sequence: 0 runs the normal attack logic, 1 launches a jump on
        ''' the next tick, 2 waits for the landing to trigger the ground smash.
        ''' </summary>
        Private Sub UpdateAttack()
#Region "control"
            ' Any pending attack is dropped so the normal branch starts fresh once the smash sets
            ' _jumpStep back to 0.
            If _jumpStep > 0 Then
                _pendingAttack = SpecialAttackType.none
                _attackInterval = 0
                ChooseAttack()
                If _jumpStep = 1 Then
                    ' The jump destination defaults to 30 units above the ped itself and moves to
                    ' 30 units above the target only when the target exists and is not deleted.
                    Dim jumpTo As Vector3 = _ped.Position + GTA.Math.Vector3.WorldUp * 30.0F
                    If THelper.Exists(thanosEnt.currentTarget) AndAlso Not thanosEnt.isDeleted(thanosEnt.currentTarget) Then
                        jumpTo = thanosEnt.currentTarget.Position + GTA.Math.Vector3.WorldUp * 30.0F
                    End If

                    thanosEnt.jump(jumpTo, Nothing, 0)
                    ' The launch time lets the landing check ignore the first 1000 ms, so the
                    ' smash cannot fire before the ped has left the ground.
                    _jumpStepTime = Now
                    _jumpStep = 2
                ElseIf _jumpStep = 2 Then
                    Dim vel As Vector3 = _ped.Velocity
                    ' Landing is accepted when the ped falls faster than 1 unit per second or
                    ' `isEntInAir` reports it grounded, but only after 1000 ms. For example, at
                    ' 600 ms with `vel.Z` = -3 it still waits, and at 1100 ms it smashes.
                    If (vel.Z < -1 OrElse Not THelper.isEntInAir(_ped, 5, IntersectOptions.Everything, 0.5)) AndAlso Now.Subtract(_jumpStepTime).TotalMilliseconds > 1000 Then
                        _jumpStep = 0
                        thanosEnt.groundSmashAttack()
                    End If
                End If

            Else
                If _pendingAttack <> SpecialAttackType.none Then
                    'already attacking. Don't retarget until current attack is finished.
                    If THelper.Exists(thanosEnt.currentTarget) AndAlso THelper.isPed(thanosEnt.currentTarget) AndAlso THelper.Exists(CType(thanosEnt.currentTarget, Ped).CurrentVehicle) Then
                        thanosEnt.currentTarget = CType(thanosEnt.currentTarget, Ped).CurrentVehicle
                    End If


                    ' For `turn_into_stone`, a target that is already stone is dropped, so the
                    ' charge step below exits early instead of petrifying it again.
                    If THelper.Exists(thanosEnt.currentTarget) AndAlso _pendingAttack = SpecialAttackType.turn_into_stone AndAlso thanosEnt.isStone(thanosEnt.currentTarget) Then
                        thanosEnt.currentTarget = Nothing
                    End If

                    If THelper.Exists(thanosEnt.currentTarget) AndAlso Not thanosEnt.isDeleted(thanosEnt.currentTarget) Then
                        ' `attackDir` is re-aimed every tick as a unit vector from the hand
                        ' position to the target, so a moving target stays tracked during the
                        ' charge.
                        thanosEnt.attackDir = Vector3.Normalize(thanosEnt.currentTarget.Position - thanosEnt.getHandPos())
                    End If

                    ' Worked case: melee has a 200 ms window, so at 150 ms with a live target it
                    ' keeps charging, and at 250 ms it falls through to the release.
                    Dim sinceCharge As Double = Now.Subtract(_chargeStart).TotalMilliseconds
                    Dim attackStarted As Boolean = False

                    ' _chargeWindow is a length in ms from _chargeStart: 200 for melee, thrown
                    ' and jump attacks, the special charge window otherwise. Charging continues inside it
                    ' while the target lives or the attack duration has not run out; after that
                    ' the attack is released.
                    If sinceCharge < _chargeWindow AndAlso ((THelper.Exists(thanosEnt.currentTarget) AndAlso thanosEnt.currentTarget.IsAlive) OrElse sinceCharge < GetAttackCooldown(_pendingAttack)) Then

                        If Not THelper.Exists(thanosEnt.currentTarget) AndAlso _pendingAttack = SpecialAttackType.turn_into_stone Then
                            'no target found.
                            Exit Sub
                        End If

                        ' Only melee, thrown and special charges can mark the attack as started.
                        ' `chargeJump` is called without setting `attackStarted`.
                        If thanosEnt.specialAttack = SpecialAttackType.melee OrElse thanosEnt.specialAttack = SpecialAttackType.thrownEnt Then
                            If thanosEnt.startChargeAttack() Then
                                attackStarted = True

                            End If
                        ElseIf thanosEnt.specialAttack = SpecialAttackType.jump_n_groundsmash Then

                            thanosEnt.chargeJump(False)

                        ElseIf thanosEnt.startChargeSpecialAttack() Then

                            attackStarted = True

                        End If
                    Else
                        ' `_pendingAttack` is cleared before the release call, so a release that
                        ' does nothing still frees the cycle for the next selection.
                        _pendingAttack = SpecialAttackType.none

                        If thanosEnt.specialAttack = SpecialAttackType.melee OrElse thanosEnt.specialAttack = SpecialAttackType.thrownEnt Then
                            thanosEnt.attack(False)
                        ElseIf thanosEnt.specialAttack = SpecialAttackType.jump_n_groundsmash Then
                            ' The jump itself is driven by the _jumpStep branch on later ticks.
                            _jumpStep = 1
                            Exit Sub
                        Else
                            thanosEnt.attack_specialAttack()
                        End If

                        ' The release counts as started only if `attackInProgress` confirms it on
                        ' this same tick.
                        If thanosEnt.attackInProgress() Then
                            attackStarted = True
                        End If
                    End If


                    If attackStarted Then
                        ' The counters and `ChooseAttack` run once for each tick on which a charge
                        ' or release reported a started attack. `_nextUpdate` is reset to now.
                        _castCount += 1

                        _totalCasts += 1
                        ChooseAttack()

                        _nextUpdate = Now
                    End If
                End If

                ' A ragdolled but still living target ped counts as busy, so the next attack is
                ' held back while the target is down.
                If thanosEnt.attackInProgress() OrElse thanosEnt.bJumping OrElse (THelper.Exists(thanosEnt.currentTarget) AndAlso THelper.isPed(thanosEnt.currentTarget) AndAlso CType(thanosEnt.currentTarget, Ped).IsRagdoll AndAlso thanosEnt.currentTarget.IsAlive) Then

                    _lastBusyTime = Now
                    _lastAttack = Now

                End If

                ' New selection waits until 2000 ms have passed since the last busy tick. This
                ' early exit also skips the selection block below.
                If Now.Subtract(_lastBusyTime).TotalMilliseconds < 2000 Then Exit Sub


                'select any available attack
                If _isReady Then
                    If thanosEnt.attackInProgress() OrElse _pendingAttack <> SpecialAttackType.none Then
                        'already attacking. Don't retarget until current attack is finished.
                    Else

                        ' The temp target is preferred unless getStoneEnt finds a stone entity for it.
                        ' Only then does the primary target get chosen.
                        If thanosEnt.getStoneEnt(_tempTarget) Is Nothing Then
                            thanosEnt.currentTarget = _tempTarget
                        End If

                        ' The primary target is used only when no temp target was taken or the
                        ' taken one does not exist.
                        If Not THelper.Exists(thanosEnt.currentTarget) Then
                            thanosEnt.currentTarget = _primaryTarget

                        End If

                        If THelper.Exists(thanosEnt.currentTarget) AndAlso thanosEnt.isDeleted(thanosEnt.currentTarget) Then
                            thanosEnt.currentTarget = Nothing
                        End If

                        If Not THelper.Exists(thanosEnt.currentTarget) Then
                            Exit Sub
                        End If

                        ' An airborne target (checked with 2 and 0.5) replaces the
                        ' `_currentAttack` field itself through the ByRef argument, so the change
                        ' also carries over to later selections.
                        If THelper.isEntInAir(thanosEnt.currentTarget, 2, IntersectOptions.Everything, 0.5) Then

                            PickRandomSpecialAttack(_currentAttack)

                        End If

                        thanosEnt.specialAttack = _currentAttack


                        ' Melee, thrown and jump attacks share a fixed 200 ms charge window. Every
                        ' other attack takes its window from `GetSpecialChargeWindow`.
                        If thanosEnt.specialAttack = SpecialAttackType.melee OrElse thanosEnt.specialAttack = SpecialAttackType.thrownEnt OrElse thanosEnt.specialAttack = SpecialAttackType.jump_n_groundsmash Then

                            _pendingAttack = _currentAttack
                            _chargeWindow = 200
                            _chargeStart = Now
                        Else

                            _pendingAttack = _currentAttack
                            _chargeWindow = GetSpecialChargeWindow(_pendingAttack)
                            _chargeStart = Now
                        End If
                    End If
                End If

            End If
#End Region
        End Sub


        ''' <summary>
        ''' The value is left unchanged if it is already one of the four listed attacks. Otherwise
        ''' `Next(0, Count)` picks index 0 to 3, because the upper bound is exclusive, giving each
        ''' of the four an equal chance.
        ''' </summary>
        Private Sub PickRandomSpecialAttack(ByRef specialAttack As SpecialAttackType)

            If Not (specialAttack = SpecialAttackType.glove_shoot OrElse specialAttack = SpecialAttackType.meteor_rain OrElse specialAttack = SpecialAttackType.teleport_car_crash OrElse specialAttack = SpecialAttackType.black_hole) Then

                Dim attacks As New List(Of SpecialAttackType)

                attacks.Add(SpecialAttackType.glove_shoot)
                attacks.Add(SpecialAttackType.meteor_rain)
                attacks.Add(SpecialAttackType.teleport_car_crash)
                attacks.Add(SpecialAttackType.black_hole)

                specialAttack = attacks(PortalScript._random.Next(0, attacks.Count))

            End If

        End Sub

        ''' <summary>
        ''' Returns the charge length in ms for non-melee attacks. For example, `steal_soul` gets
        ''' 2000, the three `turn_into` attacks get 500, and any unlisted attack such as
        ''' `glove_shoot` falls to 1500.
        ''' </summary>
        Private Function GetSpecialChargeWindow(ByVal specialAttack As SpecialAttackType) As Integer
            If specialAttack = SpecialAttackType.meteor_rain Then
                Return 200
            ElseIf specialAttack = SpecialAttackType.black_hole Then
                Return 300
            ElseIf specialAttack = SpecialAttackType.steal_soul Then
                Return 2000
            ElseIf specialAttack = SpecialAttackType.turn_into_animal OrElse specialAttack = SpecialAttackType.turn_into_stone OrElse specialAttack = SpecialAttackType.turn_into_water Then
                Return 500
            ElseIf specialAttack = SpecialAttackType.teleport_car_crash Then
                Return 200
            Else
                Return 1500
            End If

        End Function

    End Class


End Class
