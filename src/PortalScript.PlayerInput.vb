' Reads the player's input on each call and turns it into actions on the player effects object:
' slow motion, time freeze, camera-relative running, jump charging, attacks, grabs and portal
' placement. Nothing runs unless effects exist and their user exists and is alive. Several game
' controls are switched off so that only the script's own key objects act on those buttons.
' Directional keys and the aim and grab keys are timed with stored timestamps, so short taps and
' longer holds lead to different actions.
Imports GTA
Imports GTA.Math
Imports THelper

Partial Public Class PortalScript
    Inherits Script

    ''' <summary>
    ''' Aim state read this call; it is later passed to attack so an attack knows whether aim is
    ''' held.
    ''' </summary>
    Private _aimHeld As Boolean
    ''' <summary>
    ''' Time of the latest aim press, used to require a hold of more than 200 ms before slow motion
    ''' starts.
    ''' </summary>
    Private _aimPressedTime As DateTime

#Region "Main"

    Private Sub ProcessPlayerInput()

        If _playerEffects IsNot Nothing Then
            ' Both checks exit before the controls are switched off, so the game handles those
            ' buttons again while the user is missing or dead.
            If Not THelper.Exists(_playerEffects.user) Then Exit Sub
            If Not _playerEffects.user.IsAlive Then Exit Sub

            ProcessBlackHoles()
            ProcessPortals()

            THelper.toggleControl(controls.INPUT_AIM, False)
            THelper.toggleControl(controls.INPUT_ATTACK, False)
            THelper.toggleControl(controls.INPUT_MELEE_ATTACK_LIGHT, False)
            THelper.toggleControl(controls.INPUT_MELEE_ATTACK_HEAVY, False)
            THelper.toggleControl(controls.INPUT_MELEE_ATTACK_ALTERNATE, False)
            THelper.toggleControl(controls.INPUT_ATTACK2, False)
            THelper.toggleControl(controls.INPUT_COVER, False)
            THelper.toggleControl(controls.INPUT_JUMP, False)
            THelper.toggleControl(controls.INPUT_CONTEXT, False)

            _aimHeld = _aimKey.isPressed()
            If _aimKey.justPressed Then _aimPressedTime = Now
            ' Slow motion needs the double-tap flag set and aim held for over 200 ms; in every
            ' other case the slow-motion time is restored.
            If _doubleTapArmed AndAlso _aimHeld AndAlso Now.Subtract(_aimPressedTime).TotalMilliseconds > 200 Then
                _playerEffects.slowMoTime()
            Else
                _playerEffects.restoreSlowMoTime()
            End If
            ' Each direction stores the time of its last press; forward wins over backward and
            ' left wins over right when both are pressed.
            If THelper.isButtonPressed(controls.INPUT_MOVE_UP_ONLY) Then
                _playerEffects.timerMoveFwd = Now
            ElseIf THelper.isButtonPressed(controls.INPUT_MOVE_DOWN_ONLY) Then
                _playerEffects.timerMoveBwd = Now
            End If
            If THelper.isButtonPressed(controls.INPUT_MOVE_LEFT_ONLY) Then
                _playerEffects.timerMoveLeft = Now
            ElseIf THelper.isButtonPressed(controls.INPUT_MOVE_RIGHT_ONLY) Then
                _playerEffects.timerMoveRight = Now
            End If

            Dim camHeading As Double = THelper.directionToHeading(THelper.getPlayerCamDir)
            ' Heading offset from the camera in degrees: left plus forward gives 90 - 45 = 45,
            ' left plus back 135, right plus forward -90 + 45 = -45, right plus back is set to
            ' 225, and back alone gives 180.
            Dim desiredMoveRadialHeading As Double = 0
            ' A direction counts as held if its key was seen within the last 100 ms.
            If Now.Subtract(_playerEffects.timerMoveLeft).TotalMilliseconds < 100 Then
                desiredMoveRadialHeading += 90
                If Now.Subtract(_playerEffects.timerMoveFwd).TotalMilliseconds < 100 Then
                    desiredMoveRadialHeading += -45
                ElseIf Now.Subtract(_playerEffects.timerMoveBwd).TotalMilliseconds < 100 Then
                    desiredMoveRadialHeading += 45
                End If
            ElseIf Now.Subtract(_playerEffects.timerMoveRight).TotalMilliseconds < 100 Then
                desiredMoveRadialHeading += -90
                If Now.Subtract(_playerEffects.timerMoveFwd).TotalMilliseconds < 100 Then
                    desiredMoveRadialHeading += 45
                ElseIf Now.Subtract(_playerEffects.timerMoveBwd).TotalMilliseconds < 100 Then
                    desiredMoveRadialHeading = 225
                End If
            ElseIf Now.Subtract(_playerEffects.timerMoveBwd).TotalMilliseconds < 100 Then
                desiredMoveRadialHeading += 180
            End If

            ' A turn of more than 45 degrees from the current offset sets the sprint level to
            ' three times its minimum.
            If System.Math.Abs(_runHeadingOffset - desiredMoveRadialHeading) > 45 Then
                _playerEffects.sprintLevel = _playerEffects.sprintMinLevel * 3
            End If

            ' The offset moves 10% of the way to the target on each call; from 0 towards 90 it
            ' goes 9, then 17.1, then 24.39.
            _runHeadingOffset = _runHeadingOffset + ((desiredMoveRadialHeading - _runHeadingOffset) * 0.1)

            ' The run direction is the camera heading plus the eased offset, turned back into a
            ' direction vector.
            _playerEffects.setRunDir(THelper.HeadingToDirection(camHeading + _runHeadingOffset))

            ' While the jump key is up the ignore flag is cleared and chargeJump gets True; while
            ' it is held chargeJump gets False.
            If Not _jumpKey.isPressed Then
                _playerEffects.bIgnoreNextJumpCall = False
                _playerEffects.chargeJump(True)
            Else
                _playerEffects.chargeJump(False)
            End If
            If _sprintKey.isPressed Then
                _playerEffects.timerSprinting = Now
            End If

            ' Two aim presses before the tap window resets call freezeTime and clear the count.
            If _aimKey.justPressed Then
                _aimTapCount = _aimTapCount + 1
                _lastAimTapTime = Now
                If _aimTapCount > 1 Then
                    _aimTapCount = 0
                    _playerEffects.freezeTime()
                End If
            End If
            ' Every 300 ms without a reset, the tap count goes back to zero and the window starts
            ' again from now.
            If Now.Subtract(_lastAimTapTime).TotalMilliseconds > 300 Then
                _lastAimTapTime = Now
                _aimTapCount = 0
            End If


            ' A press starts a charge and the release fires the attack with the current aim state.
            If _attackKey.justPressed Then
                _playerEffects.startChargeAttack()
            ElseIf _attackKey.justReleased Then
                _playerEffects.attack(_aimHeld)
            End If
            ' The special attack key works as a charge attack only when nothing can be grabbed or a mind
            ' grab is under way. The special attack below still fires on the same press.
            If Not _playerEffects.canGrabEnt() OrElse _playerEffects.grabEntWithMind_step > 0 Then
                If _specialAttackKey.justPressed Then
                    _playerEffects.startChargeAttack()
                ElseIf _specialAttackKey.justReleased Then
                    _playerEffects.attack(_aimHeld)
                End If
            End If

            ' Kept current for every call on which the special attack key is down.
            If _specialAttackKey.isPressed Then
                _playerEffects.timerSpecialAttackDown = Now
            End If
            If _specialAttackKey.justPressed Then
                _playerEffects.startChargeSpecialAttack()
            ElseIf _specialAttackKey.justReleased Then
                _playerEffects.attack_specialAttack()
            End If
            ' The context key, switched off for the game above, selects the next special attack.
            If _contextKey.justPressed Then NextSpecialAttack()

            ' The same attack press that starts a charge above also starts the ground smash.
            If _attackKey.justPressed Then
                _playerEffects.groundSmashAttack()
            End If
            ' If a mind grab is under way, the press grabs at once and sets _entityGrabbed so the
            ' release does not grab again. Otherwise the release grabs, or only clears that flag.
            If _grabKey.justPressed Then
                _grabPressedTime = Now
                If _playerEffects.grabEntWithMind_step > 0 Then
                    _playerEffects.grabEnt()
                    _entityGrabbed = True
                End If
                _grabHeld = True
            ElseIf _grabKey.justReleased Then
                If _playerEffects.grabEntWithMind_step = 0 Then
                    If Not _entityGrabbed Then
                        _playerEffects.grabEnt()
                    Else
                        _entityGrabbed = False
                    End If
                End If
            End If
            ' After more than 200 ms of holding, startgrabEntWithMind is called on every call
            ' until the key is released.
            If _grabKey.isPressed Then
                If _grabHeld Then
                    If Now.Subtract(_grabPressedTime).TotalMilliseconds > 200 Then
                        _playerEffects.startgrabEntWithMind()
                    End If
                End If
            Else
                _grabHeld = False
            End If

            If _portalKey.justPressed Then
                ' While jumping, falling or sprinting, the portal goes 0.5 above the targeted
                ' ground plus its direction, or 2.5 above a current target if one exists.
                ' Otherwise a zero default is replaced by a ground position, which is 2 up minus
                ' the direction when the direction's Z is larger than 0.5 in size.
                Dim targetGroundPos As Vector3 = _defaultPortalPos
                If _playerEffects.bJumping OrElse _playerEffects.falling() OrElse _playerEffects.shouldSprint Then
                    targetGroundPos = _playerEffects.targetedGroundPos + GTA.Math.Vector3.WorldUp * 0.5 + _playerEffects.targetedGroundDir
                    If THelper.Exists(_playerEffects.currentTarget) Then
                        targetGroundPos = _playerEffects.currentTarget.Position + GTA.Math.Vector3.WorldUp * 2.5
                    End If
                Else
                    If targetGroundPos = Vector3.Zero Then
                        targetGroundPos = _playerEffects.targetedGroundPos + GTA.Math.Vector3.WorldUp * 0.5 + _playerEffects.targetedGroundDir
                        If System.Math.Abs(_playerEffects.targetedGroundDir.Z) > 0.5 Then
                            targetGroundPos = _playerEffects.targetedGroundPos + GTA.Math.Vector3.WorldUp * 2 - _playerEffects.targetedGroundDir
                        End If
                    End If
                End If
                ' A zero position means no place was found, so no portal is made.
                If targetGroundPos <> Vector3.Zero Then
                    Dim bSprint As Boolean = _playerEffects.bJumping OrElse _playerEffects.falling() OrElse _playerEffects.groundSmashAttackInProgress() OrElse _playerEffects.shouldSprint
                    Dim portal = _playerEffects.createPortal(targetGroundPos, _playerEffects.targetedGroundDir, bSprint, Nothing, 1)
                    If Not portal Is Nothing Then
                        ' Ground detection is turned on only when the portal uses the default
                        ' position.
                        portal.bDetectGroundPos = (targetGroundPos = _defaultPortalPos)
                        portal.targetedEnt = _playerEffects.currentTarget
                        ' With doors locked, a portal made during sprint-like movement gets a
                        ' timeToDelete of 1000.
                        If _doorsLocked AndAlso bSprint Then
                            portal.timeToDelete = 1000
                        End If
                    End If
                End If
            End If

        End If

    End Sub

    ''' <summary>
    ''' Returns one of two fixed labels, chosen by whether a controller is in use.
    ''' </summary>
    Private Function GetDeleteKeyLabel() As String

        If _usingController Then Return TokenDecoder.sx Else Return TokenDecoder.sbQYrvmg7VHb9KTisEkWUK4XE3PPfa4JgVkgdXBPPfa4JgVkgdXAkGqIo6RhwFBA

    End Function

#End Region
End Class
