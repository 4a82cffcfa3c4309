' Chooses the boss's next special attack and gives a per-attack range value for the current one.
' ChooseAttack builds a weighted pool of attacks each time the cast count reaches the interval,
' and sets a new interval, so attacks change only every few casts. CanStartAttack blocks attacks
' during the entry phase and refreshes the attack and temporary target when no portal sequence is
' running.
Imports GTA

Partial Public Class PortalScript
    Inherits Script

    Partial Public Class AttackBehavior

        ''' <summary>
        ''' Maps the current special attack to a fixed value, which the existing comments count in
        ''' seconds; any attack not listed falls to 5.
        ''' </summary>
        Private Function GetAttackRange() As Double
            If thanosEnt.specialAttack = SpecialAttackType.glove_shoot Then
                Return 20 '20 Seconds
            ElseIf thanosEnt.specialAttack = SpecialAttackType.meteor_rain Then
                Return 20 '20 Seconds
            ElseIf thanosEnt.specialAttack = SpecialAttackType.steal_soul Then
                Return 10 '10 Seconds
            ElseIf thanosEnt.specialAttack = SpecialAttackType.teleport_car_crash Then
                Return 35 '35 Seconds
            ElseIf thanosEnt.specialAttack = SpecialAttackType.melee Then
                Return 3 '3 Seconds
            ElseIf thanosEnt.specialAttack = SpecialAttackType.thrownEnt Then
                ' A thrown entity uses the short value 3 once its last throw struck, and 15
                ' otherwise.
                If thanosEnt.liftThrown.lastThrowStruck() Then
                    Return 3
                Else
                    Return 15 '15 Seconds
                End If
            ElseIf thanosEnt.specialAttack = SpecialAttackType.turn_into_stone OrElse thanosEnt.specialAttack = SpecialAttackType.turn_into_animal OrElse thanosEnt.specialAttack = SpecialAttackType.turn_into_water Then
                Return 15 '15 Seconds
            ElseIf thanosEnt.specialAttack = SpecialAttackType.black_hole Then
                Return 35 '35 Seconds
            ElseIf thanosEnt.specialAttack = SpecialAttackType.jump_n_groundsmash Then
                Return 35 '35 Seconds
            ElseIf thanosEnt.specialAttack = SpecialAttackType.mass_kill Then
                ' Mass kill gets 1000, far above every other case.
                Return 1000 '16 Minutes
            Else
                Return 5 '5 Seconds
            End If
        End Function

        ''' <summary>
        ''' Returns False only while the entry phase is positive; in every other case it returns
        ''' True, so its side effects matter more than its result.
        ''' </summary>
        Private Function CanStartAttack() As Boolean

            If _entryPhase > 0 Then
                Return False
            Else
                ' When the portal step is zero (no portal sequence running), the attack is updated
                ' and then the temp target is chosen again.
                If _portalStep > 0 Then
                    Return True
                Else
                    ' UpdateAttack runs before UpdateTempTarget, so the target is chosen with the
                    ' attack just updated.
                    UpdateAttack()
                    UpdateTempTarget()
                    Return True
                End If
            End If
        End Function

        Private Sub ChooseAttack()

            Dim specialAttacks As List(Of SpecialAttackType)

            ' The cast count rises to the current interval, and a new attack is picked only when
            ' it gets there.
            If Me._castCount >= Me._attackInterval Then
                Me._castCount = 0

                specialAttacks = New List(Of SpecialAttackType)

                specialAttacks.Add(SpecialAttackType.glove_shoot)
                specialAttacks.Add(SpecialAttackType.meteor_rain)
                specialAttacks.Add(SpecialAttackType.steal_soul)
                ' The transform and car-crash attacks join the pool only when a target exists and
                ' its MaxHealth is below 300.
                If THelper.Exists(thanosEnt.currentTarget) AndAlso thanosEnt.currentTarget.MaxHealth < 300 Then
                    specialAttacks.Add(SpecialAttackType.turn_into_animal)
                    specialAttacks.Add(SpecialAttackType.teleport_car_crash)
                    specialAttacks.Add(SpecialAttackType.turn_into_water)
                End If

                specialAttacks.Add(SpecialAttackType.turn_into_stone)

                ' Groundsmash is added three times so it is weighted: with a grounded, low-health
                ' target the pool holds 10 entries, 3 of them groundsmash, a 3 in 10 chance before
                ' removals.
                If THelper.Exists(thanosEnt.currentTarget) AndAlso Not (THelper.isEntInAir(thanosEnt.currentTarget, 2.0, IntersectOptions.Everything, 0.5)) Then
                    specialAttacks.Add(SpecialAttackType.jump_n_groundsmash)
                    specialAttacks.Add(SpecialAttackType.jump_n_groundsmash)
                    specialAttacks.Add(SpecialAttackType.jump_n_groundsmash)
                End If


                If specialAttacks.Contains(Me._currentAttack) Then
                    specialAttacks.Remove(Me._currentAttack)
                End If



                For Each excluded As SpecialAttackType In _excludedAttacks
                    If specialAttacks.Contains(excluded) Then
                        specialAttacks.Remove(excluded)
                    End If
                Next

                'Set random special attack
                Me._currentAttack = specialAttacks(_random.Next(0, specialAttacks.Count))

                'Set special amount casts
                Me._attackInterval = _random.Next(2, 4)

                If Me._currentAttack = SpecialAttackType.glove_shoot Then
                    _attackInterval = _attackInterval * 2
                ElseIf Me._currentAttack = SpecialAttackType.meteor_rain Then
                    _attackInterval = 1
                End If

            End If

        End Sub

    End Class
End Class
