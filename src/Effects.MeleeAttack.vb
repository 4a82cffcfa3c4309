' Picks a random spawn model for the current phase and drives a melee strike on a target entity.
' StartMeleeAttack chooses an attack and turns on approach mode. RunMeleeAttack then advances that
' state across repeated calls: it sprints the user toward LastTarget until in range, then strikes
' once, or lifts instead when lifting is possible. When the attack's end trigger fires, it clears
' the attack. CanLiftTarget and TryLiftTarget share _liftStatus, _heldEntity and _throwTarget with
' the melee path, so a lift can replace the strike.
Imports System
Imports System.Windows.Forms
Imports GTA
Imports GTA.Native
Imports GTA.Math
Imports SHDN
Imports System.Media

Partial Public Class PortalScript
    Inherits Script

    Partial Public Class Effects

        ''' <summary>
        ''' True from StartMeleeAttack until RunMeleeAttack finds the target in range; it selects
        ''' the approach branch over the strike branch.
        ''' </summary>
        Dim _isApproaching As Boolean


        Private Function PickCarCrashModel() As Model
            Dim models As New List(Of String)
            Dim result As Model

            ' Phase 1 draws from eight prop models and phase 2 from sixteen vehicle entries
            ' including "bus". TargetPhase must be 1 or 2, otherwise the list stays empty and the
            ' indexing below throws.
            If TargetPhase = 1 Then
                models.Add(TokenDecoder.PropModel1)
                models.Add(TokenDecoder.PropModel2)
                models.Add(TokenDecoder.PropModel3)
                models.Add(TokenDecoder.PropModel4)
                models.Add(TokenDecoder.PropModel5)
                models.Add(TokenDecoder.PropModel6)
                models.Add(TokenDecoder.PropModel7)
                models.Add(TokenDecoder.PropModel8)
            ElseIf TargetPhase = 2 Then
                models.Add(TokenDecoder.VehicleModel1)
                models.Add(TokenDecoder.VehicleModel2)
                models.Add(TokenDecoder.VehicleModel3)
                models.Add(TokenDecoder.VehicleModel4)
                models.Add(TokenDecoder.VehicleModel5)
                models.Add(TokenDecoder.VehicleModel6)
                models.Add("bus")
                models.Add(TokenDecoder.VehicleModel7)
                models.Add(TokenDecoder.VehicleModel8)
                models.Add(TokenDecoder.VehicleModel9)
                models.Add(TokenDecoder.VehicleModel10)
                models.Add(TokenDecoder.VehicleModel11)
                models.Add(TokenDecoder.VehicleModel12)
                models.Add(TokenDecoder.VehicleModel13)
                models.Add(TokenDecoder.VehicleModel14)
                models.Add(TokenDecoder.VehicleModel15)
            End If

            ' Next excludes its upper bound, so with 8 entries the index is 0 to 7, each equally
            ' likely.
            result = New Model(models(_random.Next(0, models.Count)))
            Return result
        End Function

        Private Sub StartMeleeAttack(ByVal targetEnt As Entity)

            If THelper.Exists(targetEnt) Then
                ' A running attack blocks new targets until RunMeleeAttack sets _meleeAttack to
                ' Nothing.
                If _meleeAttack Is Nothing Then
                    LastTarget = targetEnt
                    _meleeAttack = THelper.meleeAttacks(_random.Next(0, THelper.meleeAttacks.Count))
                    _isApproaching = True
                    ' Makes the strike branch fire only once per attack.
                    _targetJustAcquired = True
                    pointUserToCoord(LastTarget.Position)
                End If

            ElseIf CanLiftTarget() Then
                ' Here targetEnt does not exist, so in TryLiftTarget a held ped gets _slamMode
                ' True.
                _throwTarget = targetEnt
                TryLiftTarget()
            End If

        End Sub

        'check if is doing the attack animation and attack
        Private Sub RunMeleeAttack()
            Dim inRange As Boolean, approachDist As Double

            If Not _meleeAttack Is Nothing Then

                If _isApproaching Then              'start attack aproximation 
                    approachDist = 6D           'Distancia que busca aproximarse a las entidad de golpeo
                    ' Approach distance is 6, or 5 when a lift is possible; inRange is True when
                    ' HasClearPathTo returns False for that distance.
                    If CanLiftTarget() Then approachDist = 5D
                    inRange = Not HasClearPathTo(approachDist, LastTarget)
                    If Not inRange Then 'close to objective?
                        pointUserToCoord(LastTarget.Position)
                        ' If sprinting fails, the attack is dropped so a later StartMeleeAttack
                        ' can begin again.
                        If Not sprintToTarget(LastTarget.Position) Then 'sprint to objective
                            _meleeAttack = Nothing
                            Return
                        End If
                    Else : _isApproaching = False 'once arrived stop sprinting
                    End If

                Else 'attack begin

                    stopSprintToTarget()
                    ' Waits for any running attack animation to finish before striking.
                    If Not _meleeAttack.bPerformingMeleeAttack Then                 'wait until end attack animation 
                        If _targetJustAcquired Then
                            _targetJustAcquired = False
                            _throwTarget = LastTarget
                            ' A successful lift replaces the strike and ends the attack.
                            If TryLiftTarget() Then
                                _meleeAttack = Nothing
                                Return
                            End If
                            ' Example: with _baseDamageCoef 0.4, hit force is 2.0 and temporary
                            ' damage is 1.4.
                            ClampVelocity(4.0)
                            _meleeAttack.hitForceCoef = _baseDamageCoef * 5D
                            _meleeAttack.tempDamageCoef = _baseDamageCoef + 1D
                            _meleeAttack.attack(LastTarget, Vector3.Zero, user, 1.0)
                        End If
                    End If

                End If

                'trigger start actions 
                If _meleeAttack.start_triggered Then  'Son acciones que se ejecutan solo una vez
                    ' Resetting each trigger flag keeps its action to one run per attack.
                    _meleeAttack.start_triggered = False
                    PlayEffortSound(False)
                End If

                'trigger end actions 
                If _meleeAttack.endTrigered Then   'Son acciones que se ejecutan solo una vez
                    _meleeAttack.endTrigered = False
                    ' Clearing the attack lets StartMeleeAttack accept the next target.
                    _meleeAttack = Nothing
                    ClampVelocity(4.0)
                End If

            End If

        End Sub

        Private Function CanLiftTarget() As Boolean

            ' Returns False when canGrabEnt is True or no lifted entity exists. Otherwise it
            ' returns True only while _liftStatus is 0.
            If canGrabEnt() OrElse THelper.Exists(liftThrown.LiftedEntity) = False Then Return False

            If _liftStatus = 0 Then Return True

            Return False
        End Function

        Private Function TryLiftTarget() As Boolean

            If CanLiftTarget() Then
                ' With _liftStatus at 1, CanLiftTarget returns False, so repeated calls cannot
                ' lift twice.
                _liftStatus = 1
                _heldEntity = liftThrown.LiftedEntity
                ' True only when the held entity is a ped and _throwTarget does not exist.
                _slamMode = Not (THelper.isPed(_heldEntity) = False OrElse THelper.Exists(_throwTarget))
                ' Pushes the user downward at the moment the lift begins.
                SetEntityVelocity(user, Vector3.WorldDown, 1.0)
                ' Single-line If: the velocity reset and the pointing both run only when
                ' _throwTarget exists.
                If THelper.Exists(_throwTarget) Then _throwTarget.Velocity = Vector3.Zero : pointUserToCoord(_throwTarget.Position)

                Return True
            End If

            Return False
        End Function
    End Class
End Class
