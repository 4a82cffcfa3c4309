' The partial AttackBehavior class chooses and tracks which entity the behavior fights, and holds
' its target, VIP and cleanup state. UpdateTempTarget is meant to run repeatedly: it keeps a dead
' or stoned temporary target for about a second, then rescans nearby entities, every 10 s while a
' target exists and every 1 s without one. The scan prefers whoever harmed the VIP, then whoever
' harmed this ped. The setters store each entity together with a flag saying whether it is the
' player, and setVip also registers the VIP in thanosEnt's protected entities.
Imports GTA

Partial Public Class PortalScript
    Inherits Script

    Partial Public Class AttackBehavior
        Private _isTempTargetPlayer As Boolean

        Private _lastScan As Date
        Private _tempTargetSince As Date

        ''' <summary>
        ''' Maps a special attack type to its cooldown value; steal_soul and any type not listed
        ''' both give 1500.
        ''' </summary>
        Private Function GetAttackCooldown(attackType As SpecialAttackType) As Integer
            If attackType = SpecialAttackType.meteor_rain Then
                Return 200
            ElseIf attackType = SpecialAttackType.black_hole Then
                Return 300
            ElseIf attackType = SpecialAttackType.steal_soul Then
                Return 1500
            ElseIf attackType = SpecialAttackType.turn_into_animal OrElse attackType = SpecialAttackType.turn_into_stone OrElse attackType = SpecialAttackType.turn_into_water Then
                Return 1000
            Else
                Return 1500
            End If
        End Function

        Private Sub UpdateTempTarget()
            ' Ten seconds between rescans is the default while a live target is held.
            Dim MIN_UPDATE_RATE As Integer = 10000

            ' Because _tempTargetSince is reset to Now on every call while the target is alive, it
            ' marks when the target was last seen alive. After death or stoning the target is
            ' kept, and scanning is skipped, until more than 1000 ms have passed.
            If THelper.Exists(_tempTarget) AndAlso (_tempTarget.IsDead OrElse thanosEnt.isStone(_tempTarget)) Then
                ' drop the last target once it has been dead or stoned for a second
                If (Now.Subtract(_tempTargetSince).TotalMilliseconds > 1000) Then
                    _tempTarget = Nothing
                Else
                    Exit Sub
                End If
            Else
                _tempTargetSince = Now
            End If
            If Not THelper.Exists(_tempTarget) Then
                ' With no target, rescan after one second, so a lost target is replaced quickly.
                MIN_UPDATE_RATE = 1000
            End If
            If Now.Subtract(_lastScan).TotalMilliseconds > MIN_UPDATE_RATE Then
                _lastScan = Now
                ' clean up
                _tempTarget = Nothing
                ' cache mobs near within range
                THelper.reloadEntitiesAround(Game.Player.Character, 100, True, True, 100)
                Dim mobs = New List(Of Entity)()
                For Each candidate In THelper.getEntitiesAround()
                    ' Entities with frozen position are never candidates.
                    If THelper.Exists(candidate) AndAlso Not candidate.FreezePosition Then
                        mobs.Add(candidate)
                    End If
                Next
                ' We don't want to attack the player if our type is ally
                If type <> Allegiance.Ally Then
                    mobs.Add(Game.Player.Character)
                End If
                ' Fallback pick, used only if no entity that harmed the VIP is found.
                Dim attacker As Entity = Nothing
                ' Only entities in the same room as this ped can be chosen.
                Dim roomId As Integer = THelper.getRoomOfEntity(_ped)
                For Each ent In mobs
                    If (
                        THelper.Exists(ent) AndAlso
                        ent.IsAlive AndAlso
                        Not THelper.entityIs(ent, _vip) AndAlso
                        Not THelper.entityIs(ent, _ped) AndAlso
                        THelper.getRoomOfEntity(ent) = roomId
                    ) Then
                        ' check if ent has damaged the vip
                        If (
                            (THelper.Exists(_vip) AndAlso
                             (
                                THelper.hasEntityBeenDamagedByEnt(_vip, ent, 1) OrElse
                                (
                                    THelper.isPed(ent) AndAlso
                                    THelper.entityIs(_vip, Game.Player.Character) AndAlso
                                    THelper.isCop(ent) AndAlso
                                    Game.Player.WantedLevel > 0)))) Then
                            ' Clearing the VIP's last-damage record stops the same hit from
                            ' matching again on later scans. A stoned aggressor is not taken, and
                            ' the loop goes on.
                            THelper.clearEntityLastDamageEntity(_vip)
                            If Not thanosEnt.isStone(ent) Then
                                _tempTarget = ent
                                Exit For
                            End If
                        Else
                            ' check if ent has damaged us
                            If THelper.hasEntityBeenDamagedByEnt(_ped, ent, 1) Then
                                THelper.clearEntityLastDamageEntity(_ped)
                                ' While a primary target exists, attackers with MaxHealth of 300
                                ' or less are ignored. A later damaging attacker overwrites an
                                ' earlier one.
                                If Not thanosEnt.isStone(ent) AndAlso Not (THelper.Exists(_primaryTarget) AndAlso ent.MaxHealth <= 300) Then
                                    attacker = ent
                                End If
                            Else
                                ' A killer takes the first eligible entity in list order, though a
                                ' damaging attacker found later in the loop still replaces it.
                                If (type = Allegiance.killer) Then
                                    If Not (THelper.Exists(attacker)) Then
                                        attacker = ent
                                    End If
                                End If
                            End If
                        End If
                    End If
                Next
                ' An entity that harmed the VIP wins over the attacker fallback.
                If (Not THelper.Exists(_tempTarget)) Then
                    If (THelper.Exists(attacker)) Then
                        _tempTarget = attacker
                    End If
                End If
            End If
        End Sub

        Sub remove(bDelete As Boolean)
            ' Any exception is swallowed, and _blip is reset to Nothing even if its blip no
            ' longer exists.
            Try
                If (THelper.blipExists(_blip)) Then
                    _blip.Remove()
                End If
                _blip = Nothing
                If (Not thanosEnt Is Nothing) Then
                    ' The first argument is True unless this ped is the player character.
                    thanosEnt.remove(Not THelper.entityIs(_ped, Game.Player.Character), bDelete)
                End If
            Catch ex As Exception
            End Try
        End Sub

        Sub setPrimaryTarget(e As Entity)
            _primaryTarget = e
            _isPrimaryTargetPlayer = THelper.entityIs(_primaryTarget, Game.Player.Character)
        End Sub

        Sub setTempTarget(e As Entity)
            _tempTarget = e
            _isTempTargetPlayer = THelper.entityIs(_tempTarget, Game.Player.Character)
        End Sub

        Sub setVip(e As Entity)
            _vip = e
            _isVipPlayer = THelper.entityIs(_vip, Game.Player.Character)
            ' The handle check keeps the VIP from being added twice to the protected list.
            If (Not THelper.entityListContains(thanosEnt.protectedEntities, _vip.Handle)) Then
                thanosEnt.protectedEntities.Add(_vip)
            End If
        End Sub

        Public Function getPrimaryTarget(e As Entity) As Entity
            Return _primaryTarget
        End Function

        Public Function getTempTarget(e As Entity) As Entity
            Return _tempTarget
        End Function

        Public Function getVip(e As Entity) As Entity
            Return _vip
        End Function
    End Class
End Class
