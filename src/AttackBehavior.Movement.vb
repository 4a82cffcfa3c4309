' Runs one tick of an AI-controlled ped's behaviour: it refreshes the ped from thanosEnt, shows a
' hidden ped again once it is on screen, plays a timed entry sequence, and every 200 frames points
' player-based roles back at the current player character. It then handles revives and passes
' through gates in a fixed order (falling animation, chase movement, attack start, portal travel);
' a gate returning False ends the tick. Portal trips are a small state machine in _portalStep,
' started by QueueMoveTarget and advanced by UpdatePortalTravel. _lastHealth, saved at the end of
' a full tick, is what the revive and death checks read on later ticks.
Imports SA = GTA.Native.Hash
Imports GTA
Imports GTA.Math
Imports GTA.Native
Imports System.Windows.Forms
Imports System.Media

Partial Public Class PortalScript
    Inherits GTA.Script

    Partial Public Class AttackBehavior

        Public Sub RunBehaviour()
            _ped = thanosEnt.user
            'Exit if ped doesn't exist.
            If Not (THelper.Exists(_ped)) Then
                Return
            End If

            'Checks if we should delete the ped
            If _isHidden AndAlso _ped.IsOnScreen Then
                _isHidden = False
                ' Each Wait yields the script for about 10 ms around breakPedInHalf, so the rest
                ' of this tick runs after those pauses.
                GTA.Script.Wait(10)
                thanosEnt.suit.suit.breakPedInHalf(_ped, False, False, False)
                GTA.Script.Wait(10)
            End If

            ' Entry sequence: phase 1 waits more than 1.5 s, then jumps toward a point 10 units
            ' above the ped and moves to phase 2. Phase 2 waits more than 0.5 s, clears the
            ' current target, does a ground smash and ends at phase 0.
            If _entryPhase > 0 Then
                If _entryPhase = 1 Then
                    Dim totMSec As Double = Now.Subtract(_entryPhaseTime).TotalMilliseconds
                    If totMSec > 1500 Then
                        _entryPhase = 2
                        thanosEnt.jump(thanosEnt.user.Position + Vector3.WorldUp * 10, Nothing, 0)
                        _entryPhaseTime = Now
                    End If
                ElseIf _entryPhase = 2 Then
                    Dim totMSec As Double = Now.Subtract(_entryPhaseTime).TotalMilliseconds
                    If totMSec > 500 Then
                        _entryPhase = 0
                        thanosEnt.currentTarget = Nothing
                        thanosEnt.groundSmashAttack()
                    End If
                End If
            End If

            ' Every 200th frame, a role flagged as the player is set again if its stored entity is
            ' no longer the player character. Because of ElseIf, at most one role is fixed per
            ' check, in the order VIP, primary, temp.
            If PortalScript._frameCounter Mod 200 = 0 Then
                If _isVipPlayer AndAlso Not THelper.entityIs(_vip, GTA.Game.Player.Character) Then
                    setVip(GTA.Game.Player.Character)
                ElseIf _isPrimaryTargetPlayer AndAlso Not THelper.entityIs(_primaryTarget, GTA.Game.Player.Character) Then
                    setPrimaryTarget(GTA.Game.Player.Character)
                ElseIf _isTempTargetPlayer AndAlso Not THelper.entityIs(_tempTarget, GTA.Game.Player.Character) Then
                    setTempTarget(GTA.Game.Player.Character)
                End If
            End If

            ' Runs before the alive check below, so a ped with enough saved health gets its health
            ' restored before being removed.
            UpdateRevive()

            If Not (_ped.IsAlive) Then
                remove(False)
                Return
            End If

            PlayFallingAnim()

            If Not (UpdateChaseMovement()) Then
                Return
            End If

            ' The gates run in this order because chase movement sets attackDir, which is ready
            ' before an attack can start.
            If Not (CanStartAttack()) Then
                Return
            End If

            If Not (UpdatePortalTravel()) Then
                Return
            End If

            ' After more than three revives, queue a portal to a far-off point as a last way
            ' out, then start counting again.
            If _reviveCount > 3 Then
                _reviveCount = 0
                QueueMoveTarget(Vector3.WorldUp.Around(200) * 100)
            End If

            ' Saved only when every gate passed, so a tick that returns early leaves the health
            ' from an older tick in place for the revive checks.
            _lastHealth = _ped.Health

        End Sub

        ''' <summary>
        ''' Loops the fall animation only while the ped is alive, not ragdolling, not attacking,
        ''' charging a jump or jumping, and falling. It is started only when the check animation is
        ''' not already playing, so it is not restarted every tick.
        ''' </summary>
        Private Sub PlayFallingAnim()
            If _ped.IsAlive AndAlso Not (_ped.IsRagdoll) AndAlso Not (thanosEnt.attackInProgress()) AndAlso Not (thanosEnt.bWasChargingJump) AndAlso Not (thanosEnt.bJumping) AndAlso thanosEnt.falling() Then
                If Not (THelper.anim_isPlayingPedAnim(_ped, TokenDecoder.FallCheckDict, TokenDecoder.FallCheckAnim, 1)) Then
                    THelper.anim_playPedAnim(_ped, TokenDecoder.FallDict, TokenDecoder.FallAnim, 8, THelper.animFlags.repeat, False, 1, 0, True)
                End If
            End If
        End Sub

        Private Sub UpdateRevive()
            ' The timer is measured from the last revive, not from the death. If the last revive
            ' was more than a second ago, a revive marked pending on this tick is finished on the
            ' next tick.
            If _revivePending Then
                Dim totMSec As Double = Now.Subtract(_lastRevive).TotalMilliseconds
                ' Revive at most once per second while a revive is pending.
                If totMSec > 1000 Then
                    _revivePending = False
                    _lastRevive = Now
                    _ped.Task.ClearAllImmediately()
                    GTA.Native.[Function].Call(CType(10199190270953494990UL, SA), _ped)
                    _reviveCount += 1
                End If
            End If

            If Not (_ped.IsAlive) Then
                ' Only a ped whose saved health was above 500 comes back. For example, 800 is
                ' restored as 800, while a ped last seen at 400 stays dead.
                If _lastHealth > 500 Then
                    ' Revive with last-frame health and mark a revive pending, so about a second later the
                    ' tasks are cleared and the revive count rises.
                    _ped.Health = CInt(_lastHealth)
                    _revivePending = True
                End If
            End If
        End Sub

        ''' <summary>
        ''' Ignored during an attack and while a trip is under way (_portalStep above 0), so the
        ''' first destination queued wins until the trip ends.
        ''' </summary>
        Private Sub QueueMoveTarget(destination As Vector3)
            If thanosEnt.attackInProgress() Then
                Return
            End If

            If _portalStep = 0 Then
                _targetPos = destination
                _portalStep = 1
            End If
        End Sub

        ''' <summary>
        ''' Returns False only for a permanently dead ped. While an attack runs, it returns True
        ''' without advancing, which pauses the portal steps.
        ''' </summary>
        Private Function UpdatePortalTravel() As Boolean
            Dim portalDest As Vector3
            ' This also restores health as a side effect, like UpdateRevive.
            If IsPermanentlyDead() Then
                Return False
            End If

            If thanosEnt.attackInProgress() Then
                Return True
            End If

            ' Step 1 creates the portal. Step 2 waits more than 1 s, sends the ped through it and
            ' lets the portal expire after 1000. Step 3 waits more than 0.5 s before a new trip
            ' can be queued, so a trip takes at least about 1.5 s.
            If _portalStep > 0 Then
                If _portalStep = 1 Then
                    _portal = thanosEnt.createPortal(_targetPos, Vector3.Zero, True, portalDest, 1)
                    ' Nothing while another portal is being made: step 1 is tried on the next tick.
                    If _portal Is Nothing Then Return True
                    _portal.bAttackMode = True
                    _portalStep = 2
                    _portalStepTime = Now
                ElseIf _portalStep = 2 Then
                    Dim totMSec As Double = Now.Subtract(_portalStepTime).TotalMilliseconds
                    If totMSec > 1000 Then
                        _portal.teleportToDest(_ped, portalDest, portalDest)
                        _portal.timeToDelete = 1000
                        _portalStep = 3
                        _portalStepTime = Now
                    End If
                ElseIf _portalStep = 3 Then
                    Dim totMSec As Double = Now.Subtract(_portalStepTime).TotalMilliseconds
                    If totMSec > 500 Then
                        _portalStep = 0
                    End If
                End If
            End If
            Return True
        End Function

        ''' <summary>
        ''' A dead ped whose saved health is above 500 gets that health back and counts as not dead.
        ''' At 500 or below it is dead for good.
        ''' </summary>
        Private Function IsPermanentlyDead() As Boolean
            If Not (_ped.IsAlive) Then
                If _lastHealth > 500 Then
                    _ped.Health = CInt(_lastHealth)
                    Return False
                Else
                    Return True
                End If
            Else
                Return False
            End If
        End Function

        ''' <summary>
        ''' Returns False only for a permanently dead ped. Attacks, portal trips, ragdoll and jumps
        ''' return True early and skip movement for this tick.
        ''' </summary>
        Private Function UpdateChaseMovement() As Boolean

            If IsPermanentlyDead() Then
                Return False
            End If

            'Blind thanos to target while attacking or sprinting.
            If thanosEnt.attackInProgress() Then
                Return True
            End If

            If _portalStep > 0 Then
                Return True
            End If

            'Thanos is on fire or something happened, let the script cycle through all animations
            If _ped.IsRagdoll Then
                Return True
            End If

            If thanosEnt.bJumping OrElse _jumpStep > 0 Then
                Return True
            End If

            'Tasks are just being an ass, get up!
            If _ped.IsGettingUp Then
                _ped.Task.ClearAllImmediately()
            End If

            ' Target priority is primary target, then temp target, then VIP; a deleted target counts as none.
            Dim targetEnt As GTA.Entity = _primaryTarget

            If Not (THelper.Exists(targetEnt)) Then
                targetEnt = _tempTarget
            End If

            If Not (THelper.Exists(targetEnt)) Then
                targetEnt = _vip
            End If

            If THelper.Exists(targetEnt) AndAlso thanosEnt.isDeleted(targetEnt) Then
                targetEnt = Nothing
            End If

            ' With no target, chasePos stays at the ped's own position with standoff 1, so
            ' distance is 0 and the in-range branch runs.
            Dim chasePos As Vector3 = _ped.Position
            Dim standoff As Double = 1
            Dim targetSpeed As Double = 0
            If THelper.Exists(targetEnt) AndAlso Not (thanosEnt.isDeleted(targetEnt)) Then
                chasePos = targetEnt.Position
                targetSpeed = targetEnt.Velocity.Length()

                If THelper.entityIs(targetEnt, _vip) Then
                    ' The VIP is kept at 5 units; other targets use the attack range.
                    standoff = 5
                Else
                    standoff = GetAttackRange()
                End If

            End If

            thanosEnt.attackDir = Vector3.Normalize(chasePos - _ped.Position)
            thanosEnt.sprintDir = thanosEnt.attackDir

            Dim distance As Double = _ped.Position.DistanceTo(chasePos)

            ' For a target in the air, only horizontal distance counts and standoff becomes 50. A
            ' target within 55 units across is then treated as in range.
            If THelper.Exists(targetEnt) AndAlso THelper.isEntInAir(targetEnt, 2, IntersectOptions.Everything, 0.5) Then
                distance = THelper.getDistance2D(_ped.Position, chasePos)
                standoff = 50
            End If

            ' The 1.1 factor gives some slack. With the VIP's standoff of 5, chasing starts only
            ' beyond 5.5 units.
            If distance > standoff * 1.1 Then
                _inRange = False

                _lastBusyTime = Now - New TimeSpan(0, 0, 10)
                If distance > 200 Then
                    ' A temp target more than 200 units away is dropped instead of being reached by
                    ' portal.
                    If THelper.Exists(targetEnt) AndAlso THelper.entityIs(targetEnt, _tempTarget) Then
                        _tempTarget = Nothing
                        Return True
                    End If
                    ' Any other target more than 200 units away, or no target, queues a portal
                    ' trip to a random point within 5 units of chasePos.
                    QueueMoveTarget(chasePos.Around(5))
                Else
                    ' Sprints when the target is far (over 15) or fast (over 6) and in clear line
                    ' of sight. Sprint speed is at least 15; when far, it is 1.2 times the
                    ' target's speed, so a target at 20 gives 24 and one at 10 gives 15.
                    If (distance > 15 OrElse targetSpeed > 6) AndAlso THelper.Exists(targetEnt) AndAlso THelper.hasEntClearLOSToEnt(_ped, targetEnt, 17) Then
                        If distance > 15 Then
                            thanosEnt.sprintTempSpeed = System.Math.Max(15, targetSpeed * 1.2)
                        Else
                            thanosEnt.sprintTempSpeed = System.Math.Max(15, targetSpeed)
                        End If
                        thanosEnt.sprintToTarget(chasePos)
                        ' A 0.2-radius capsule at bone 16335 that hits anything other than the ped
                        ' triggers a jump toward a point near the target.
                        Dim boneCoord As Vector3 = _ped.GetBoneCoord(CType(16335, Bone))
                        Dim raycast As RaycastResult = World.RaycastCapsule(boneCoord, boneCoord, 0.2F, IntersectOptions.Everything, _ped)
                        If raycast.DitHitAnything Then
                            thanosEnt.jump(chasePos.Around(5), Nothing, 0.1)
                        End If
                        _wasMoving = True
                    Else
                        ' Ground tasks are reissued at most every 200 ms. The goal is 0.9 ×
                        ' standoff short of the target on the ped's side; with standoff 5, that is
                        ' 4.5 units away. It runs when the target moves faster than 4 or is beyond
                        ' 1.2 × standoff, and walks otherwise.
                        Dim totMSec As Double = Now.Subtract(_lastGroundTask).TotalMilliseconds
                        If totMSec > 200 Then
                            _lastGroundTask = Now
                            _ped.AlwaysKeepTask = True
                            If targetSpeed > 4 OrElse distance > standoff * 1.2 Then
                                _ped.Task.RunTo(chasePos + Vector3.Normalize(_ped.Position - chasePos) * CSng(standoff) * 0.9F)
                            Else
                                _ped.Task.GoTo(chasePos + Vector3.Normalize(_ped.Position - chasePos) * CSng(standoff) * 0.9F)
                            End If
                            _wasMoving = True
                        End If
                    End If
                End If
            Else
                ' In range: the sprint stops, and the ped turns toward the target only once after
                ' moving, because _wasMoving is cleared here.
                thanosEnt.stopSprintToTarget()
                If _wasMoving Then
                    _wasMoving = False
                    If THelper.Exists(targetEnt) Then
                        _ped.Task.TurnTo(targetEnt)
                    Else
                        _ped.Task.TurnTo(chasePos)
                    End If
                End If
                _inRange = True
                ' While a current target exists, _nextUpdate is reset to now once more than 5 s
                ' have passed since it was last set.
                If THelper.Exists(thanosEnt.currentTarget) Then
                    Dim totMSec As Double = Now.Subtract(_nextUpdate).TotalMilliseconds
                    If totMSec > 5000 Then
                        _nextUpdate = Now
                    End If
                End If
            End If

            Return True
        End Function
    End Class
End Class
