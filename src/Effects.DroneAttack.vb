' Runs a drone attack as a per-tick state machine in _dronePhase. StartDroneAttack locks the
' current target, picks one of three animation variants with their blend speed, phase window, aim
' vectors and heading turn, and sets phase 1. UpdateDroneAttack then sprints toward the target in
' phase 1, starts the animation in phase 2, calls LaunchNearbyEntities in phase 3 and finishes in
' phase 4. EndDroneAttack resets the phase, stops the animation and subtracts _headingTurn once
' from the heading. ShootPed fires a bullet through a ped and applies scaled damage.
Imports GTA
Imports GTA.Math

Partial Public Class PortalScript
    Inherits Script

    Partial Public Class Effects
#Region "Variables"

        ''' <summary>
        ''' Set when phase 1 begins and again when phase 2 begins; in phases 2 to 4, the attack ends
        ''' if the animation is not playing more than 1000 ms after that second reset.
        ''' </summary>
        Dim _launchPhaseTime As Date
#End Region

        ''' <summary>
        ''' Does nothing while an attack is running, so a second call cannot pick a new variant
        ''' mid-animation.
        ''' </summary>
        Private Sub StartDroneAttack()
            If _dronePhase = 0 Then
                _lockedTarget = currentTarget
                Dim roll As Double = PortalScript._random.NextDouble()
                ' Reset here so front and straight rolls do not keep the 45 left by an earlier
                ' side roll, which EndDroneAttack would subtract.
                _headingTurn = 0
                ' roll is in [0, 1): below 0.3 picks front (30%), 0.3 up to 0.6 picks side (30%),
                ' and the rest picks straight (40%); for example, 0.45 picks side.
                If roll < 0.3 Then
                    _animDictionary = TokenDecoder.FrontDictionary
                    _animName = TokenDecoder.FrontAnim
                    _animBlendSpeed = 0.073
                    _animPhaseStart = 0.349
                    _animPhaseEnd = 0.589
                    'Prepare offsets
                    _aimDirection = (user.GetOffsetInWorldCoords(Vector3.RelativeFront * 3 + Vector3.RelativeTop) - user.GetOffsetInWorldCoords(Vector3.Zero)).Normalized
                    ' _aimDirection above is the unit world-space vector toward a point 3 ahead
                    ' and 1 up in the user's frame; subtracting the world offset of Vector3.Zero
                    ' cancels the user's position.
                    _aimOffset = Vector3.RelativeTop * 3 + Vector3.RelativeFront * 3.5F
                Else
                    If roll < 0.6 Then
                        _animDictionary = TokenDecoder.SideDictionary
                        _animName = TokenDecoder.SideAnim
                        _animBlendSpeed = 0.071
                        _animPhaseStart = 0.183
                        _animPhaseEnd = 0.319
                        'Prepare offsets
                        _aimDirection = (user.GetOffsetInWorldCoords(Vector3.RelativeLeft * 3 + Vector3.RelativeTop * 3) - user.GetOffsetInWorldCoords(Vector3.Zero)).Normalized
                        _aimOffset = Vector3.RelativeTop * 3 + Vector3.RelativeFront * 3.5F + Vector3.RelativeRight * 2
                        ' The side variant turns the user a further 45 degrees past the facing
                        ' toward the target, and EndDroneAttack takes it back off.
                        _headingTurn = 45
                    Else
                        _animDictionary = TokenDecoder.StraightDictionary
                        _animName = TokenDecoder.StraightAnim
                        _animBlendSpeed = 0.051
                        _animPhaseStart = 0.215
                        _animPhaseEnd = 0.403
                        'Prepare offsets
                        _aimDirection = (user.GetOffsetInWorldCoords(Vector3.RelativeFront * 3 + Vector3.RelativeTop) - user.GetOffsetInWorldCoords(Vector3.Zero)).Normalized
                        _aimOffset = Vector3.RelativeTop * 3 + Vector3.RelativeFront * 3.5F
                    End If
                End If
                ' With no target, a player aims where the camera looks, 50 units along its
                ' direction.
                If bPlayer AndAlso Not THelper.Exists(_lockedTarget) Then
                    pointUserToCoord(THelper.getPlayerCamPos() + THelper.getPlayerCamDir() * 50)
                    user.Heading += _headingTurn
                End If
                _dronePhase = 1
                _launchPhaseTime = Now
            End If
        End Sub

        Private Sub UpdateDroneAttack()
            If _dronePhase > 0 Then
                ' The 1000 ms gives the animation time to start after phase 2 begins; after that,
                ' an animation that has stopped ends the attack early.
                If _dronePhase > 1 AndAlso GetElapsedMilliseconds(_launchPhaseTime) > 1000 AndAlso
                   Not THelper.anim_isPlayingPedAnim(user, _animDictionary, _animName, 1) Then
                    EndDroneAttack()
                    Return
                End If
                If _dronePhase > 1 AndAlso THelper.Exists(_lockedTarget) Then
                    ' Re-aims every tick and then adds _headingTurn, so the side variant keeps its
                    ' 45-degree offset while the target moves.
                    pointUserToCoord(_lockedTarget.Position)
                    user.Heading += _headingTurn
                    ' In phases 2 and 3, copying the target's velocity while it is more than 4
                    ' away in the horizontal plane keeps the user moving with it.
                    If _dronePhase < 4 AndAlso user.Position.DistanceTo2D(_lockedTarget.Position) > 4 Then
                        SetEntityVelocity(user, _lockedTarget.Velocity, 1)
                    End If
                End If
                If _dronePhase = 1 Then
                    ' A missing target moves the attack to phase 2, as does HasClearPathTo
                    ' returning False; a failed sprint ends the attack instead.
                    If THelper.Exists(_lockedTarget) AndAlso HasClearPathTo(4, _lockedTarget) Then
                        If Not sprintToTarget(_lockedTarget.Position) Then EndDroneAttack()
                    Else
                        stopSprintToTarget()
                        PlayEffortSound(True)
                        _dronePhase = 2
                        _launchPhaseTime = Now
                    End If
                ElseIf _dronePhase = 2 Then
                    If Not THelper.anim_isPlayingPedAnim(user, _animDictionary, _animName, 1) Then
                        ' Requests the animation on each tick until it reports playing, then moves
                        ' to phase 3.
                        THelper.anim_playPedAnim(user, _animDictionary, _animName, 8, THelper.animFlags.unk2_air, False, 1, _animBlendSpeed, True)
                    Else
                        _dronePhase = 3
                    End If
                ElseIf _dronePhase = 3 Then
                    ' Moving to phase 4 right after the launch means LaunchNearbyEntities runs
                    ' only once per attack.
                    If Not THelper.anim_isPlayingPedAnim(user, _animDictionary, _animName, _animPhaseStart) Then
                        LaunchNearbyEntities()
                        _dronePhase = 4
                    End If
                ElseIf _dronePhase = 4 Then
                    If Not THelper.anim_isPlayingPedAnim(user, _animDictionary, _animName, _animPhaseEnd) Then
                        EndDroneAttack()
                    End If
                End If
            End If
        End Sub

        Private Sub EndDroneAttack()
            _dronePhase = 0
            THelper.anim_stopPedAnim(user, _animDictionary, _animName, 2)
            ' Subtracting once matches the single turn added after the last pointUserToCoord;
            ' _headingTurn is 0 for the front and straight variants.
            user.Heading -= _headingTurn
        End Sub

        Private Sub ShootPed(victim As Ped, damage As Integer)
            ' The bullet runs from 0.3 below the victim's position to 10 above it, with user as
            ' the shooter.
            THelper.fireSingleBullet(victim.Position + Vector3.WorldDown * 0.3F, victim.Position + Vector3.WorldUp * 10, user, 1, 100, _weaponHash, True, True, True, True)
            Dim daco As Double = 1
            ' Player and allies deal unscaled damage; other attackers also scale by _enemyDamageScale.
            If Not bAlly AndAlso Not bPlayer Then daco = PortalScript._enemyDamageScale
            ' For example, damage 50 with damageCoef 0.8 and daco 1 deals CInt(40.0) = 40; CInt
            ' rounds halves to even.
            THelper.damagePed(victim, CInt(damage * damageCoef * daco), 1)
        End Sub
    End Class
End Class
