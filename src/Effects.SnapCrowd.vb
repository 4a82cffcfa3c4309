' Gathers peds within 500 units of the user, splits them into victims and spared peds, and keeps
' the spared ones frozen in a looping animation until they are released to flee. CollectNearbyPeds
' fills _snapVictims and _sparedPeds, CreateAgents wraps the victims in PedAgent objects,
' UpdateAgents keeps the spared peds in place, and TriggerPanic frees them and empties both lists.
' UpdateTimeCycle fades a forced timecycle and AcquireTarget records a target with a phase.
Imports GTA
Imports GTA.Math

Partial Public Class PortalScript
    Inherits Script

    Partial Public Class Effects

        Private Sub UpdateTimeCycle()
            ' The current strength is applied before it is lowered, so a strength at or below 0.01
            ' is forced and then cleared within the same call.
            If TimeCycleStrength > 0 Then
                setTimeCycleForce(TimeCycleStrength)
                If TimeCycleStrength > 0.01 Then
                    ' Each call lowers the strength by 0.01, so a strength of 1.0 fades out over
                    ' about 100 calls; the last one clears the timecycle.
                    TimeCycleStrength -= 0.01
                Else
                    clearTimeCycle()
                    TimeCycleStrength = 0
                End If
            End If
        End Sub

        ''' <summary>
        ''' Each ped in _snapVictims that still exists gets its own PedAgent tied to this instance,
        ''' and an exception for one ped is swallowed so the rest are still wrapped.
        ''' </summary>
        Private Sub CreateAgents()
            For Each elem As Ped In _snapVictims
                Try
                    If Exists(elem) Then
                        Agents.Add(New PedAgent(elem, Me))
                    End If
                Catch ex As Exception
                End Try
            Next
        End Sub

        ''' <summary>
        ''' The match is made on the entity's handle against _hiddenEntities, so ent itself must not
        ''' be Nothing.
        ''' </summary>
        Public Function isDeleted(ent As Entity) As Boolean
            Return entityListContains(_hiddenEntities, ent.Handle)
        End Function

        Private Sub UpdateAgents()
            Dim k As Integer
            Dim tPed As Ped
            Dim currTime = Now
            Dim timeDif = currTime.Subtract(LastCheckTime)
            ' This body runs at most once per second of wall-clock time, and LastCheckTime moves
            ' forward only when it does run.
            If timeDif.TotalMilliseconds > 1000 Then
                LastCheckTime = Now
                ' The loop walks backwards so that RemoveAt(k) does not shift a ped that has not
                ' been visited yet.
                For k = _sparedPeds.Count - 1 To 0 Step -1
                    tPed = _sparedPeds(k)
                    Try
                        If Exists(tPed) Then
                            tPed.BlockPermanentEvents = True
                            ' Peds on foot get no task here; a ped in a vehicle is told to cruise
                            ' at speed 1.
                            If Not tPed.IsInVehicle() Then
                            Else
                                tPed.Task.CruiseWithVehicle(tPed.CurrentVehicle, 1)
                            End If
                            ' On-foot peds that are not already playing the check animation get
                            ' the looping hold animation started again, while peds in vehicles are
                            ' left alone.
                            If tPed.IsInVehicle() OrElse anim_isPlayingPedAnim(tPed, TokenDecoder.CheckAnimDict, TokenDecoder.CheckAnimName, 1) Then
                            Else
                                anim_playPedAnim(tPed, TokenDecoder.LoopAnimDict, TokenDecoder.LoopAnimName, 8, animFlags.repeat, False, 1, 0, True)
                            End If
                        Else
                            ' A ped that no longer exists is dropped from the list.
                            _sparedPeds.RemoveAt(k)
                        End If
                    Catch ex As Exception
                    End Try
                Next
            End If
        End Sub

        Private Sub CollectNearbyPeds()
            _sparedPeds.Clear()
            _snapVictims.Clear()

            ' Only one scan centre is used, the user's position, with a 500-unit radius.
            Dim scanCentres As New List(Of Vector3)
            Dim scanRadius As Double = 500

            scanCentres.Add(user.Position)

            ' With a live FocusPed, only that ped is a victim and nobody nearby is gathered.
            If Exists(FocusPed) Then
                _snapVictims.Add(FocusPed)
            Else
                For Each pos In scanCentres
                    ' Each valid ped is frozen the same way: permanent events are blocked, its
                    ' tasks are cleared and kept, and it is given a 1000 ms wait.
                    For Each elem As Ped In GTA.World.GetNearbyPeds(pos, scanRadius)
                        Try
                            If Exists(elem) Then
                                If IsValidTarget(elem) Then
                                    _sparedPeds.Add(elem)
                                    elem.BlockPermanentEvents = True
                                    elem.Task.ClearAll()
                                    elem.AlwaysKeepTask = True
                                    elem.Task.Wait(1000)
                                End If
                            End If
                        Catch ex As Exception

                        End Try

                    Next
                    ' Passengers are gathered only from valid vehicles, and each passenger must
                    ' also pass IsValidTarget before it gets the same freeze.
                    For Each elem As Vehicle In GTA.World.GetNearbyVehicles(pos, scanRadius)
                        Try
                            If Exists(elem) Then
                                If IsValidTarget(elem) Then
                                    For Each p As Ped In getVehPassengers(elem)
                                        If Exists(p) Then
                                            If IsValidTarget(p) Then
                                                _sparedPeds.Add(p)
                                                p.BlockPermanentEvents = True
                                                p.Task.ClearAll()
                                                p.AlwaysKeepTask = True
                                                p.Task.Wait(1000)
                                            End If
                                        End If
                                    Next
                                End If
                            End If
                        Catch ex As Exception
                        End Try

                    Next
                Next

                ' A coin flip picks the starting parity, then every other ped is picked. For example,
                ' 4 peds with picked True sends peds 0 and 2 to _snapVictims. If FleeCooldown <= 0,
                ' every ped is picked.
                Dim picked As Boolean = (_random.NextDouble() < 0.5)
                For Each elem As Ped In _sparedPeds
                    If picked OrElse FleeCooldown <= 0 Then _snapVictims.Add(elem)
                    picked = Not picked
                Next

                ' Picked peds are taken out of _sparedPeds, so the later agent and hold lists do
                ' not share the same peds.
                For i As Integer = _sparedPeds.Count - 1 To 0 Step -1
                    ' Membership is checked by handle through pedListContains.
                    If pedListContains(_snapVictims, _sparedPeds(i).Handle) Then
                        _sparedPeds.RemoveAt(i)
                    End If
                Next
            End If
        End Sub

        Private Sub TriggerPanic()
            ' FleeStage is reset to 0, so the release runs once per stage. Only _sparedPeds are
            ' sent fleeing; _snapVictims is just emptied.
            If FleeStage > 0 Then
                FleeStage = 0
                ' Clearing FocusPed means the next CollectNearbyPeds scans the whole area again
                ' instead of taking a single victim.
                FocusPed = Nothing
                For Each ndPed As Ped In _sparedPeds
                    Try
                        If Exists(ndPed) Then
                            ndPed.Task.ClearAll()
                            ndPed.BlockPermanentEvents = False
                            ' Permanent events are unblocked first so that the ped reacts to the
                            ' flee task and to the world again.
                            ndPed.Task.ReactAndFlee(user)
                        End If
                    Catch e As Exception
                    End Try
                Next
                _sparedPeds.Clear()
                _snapVictims.Clear()
                anim_stopPedAnim(user, TokenDecoder.UserAnimDict, TokenDecoder.UserAnimName, 2)
                massKill_keepTasks = True
            End If
        End Sub

        ''' <summary>
        ''' This only acts while TargetState is 0, and once a target exists later calls do nothing
        ''' until TargetState goes back to 0.
        ''' </summary>
        Private Sub AcquireTarget()
            If TargetState = 0 Then
                CheckedTarget = currentTarget
                If Exists(CheckedTarget) Then
                    TargetState = 1
                    TargetPhase = 1
                    ' The phase depends only on _specialForceCoef: for example 0.5 gives phase 2,
                    ' while exactly 0.45 stays at phase 1.
                    If _specialForceCoef > 0.45 Then
                        TargetPhase = 2
                    End If
                End If
            End If
        End Sub

    End Class

End Class
