' Runs a staged snap effect. StartSnapSequence arms it only from stage 0, picks a focus ped from
' the player's target or, if there is none, lowers FleeCooldown and _fleeRadius toward zero.
' UpdateSnapSequence then moves FleeStage from 1 to 5, using _focusStartTime as the timer for each
' stage. On every call it also ticks and prunes Agents, updates the time cycle and passes the two
' lowered values to natives. A repeating sweep hides nearby peds once the cooldown has reached
' zero.
Imports GTA
Imports GTA.Math
Imports GTA.Native

Partial Public Class PortalScript
    Inherits Script

    Partial Public Class Effects

        Private Sub StartSnapSequence()
            ' Calls made while a sequence is already running (FleeStage above 0) are ignored.
            If FleeStage = 0 Then
                If THelper.checkPTFXPropAux() Then
                    FocusPed = Nothing

                    ' A focus ped is set only in player mode, and only when the current target
                    ' exists and is a ped. Otherwise FocusPed stays Nothing and the snap is
                    ' global.
                    If bPlayer AndAlso THelper.Exists(currentTarget) AndAlso THelper.isPed(currentTarget) Then
                        FocusPed = CType(currentTarget, Ped)
                    End If

                    ' In a global snap both values drop by their steps and are clamped at 0. For
                    ' example, a cooldown of 0.3 with a step of 0.5 gives -0.2, which is clamped
                    ' to 0, so _timeCycleActive becomes True.
                    If Not THelper.Exists(FocusPed) Then
                        FleeCooldown -= PortalScript._throttleStep
                        _fleeRadius -= PortalScript._recoverStep
                        If FleeCooldown < 0 Then FleeCooldown = 0
                        If _fleeRadius < 0 Then _fleeRadius = 0
                        _timeCycleActive = (FleeCooldown <= 0)
                    End If

                    ' Stage 1 is entered in both the focused and the global case, so both play the
                    ' same animation.
                    FleeStage = 1
                End If
            End If
        End Sub

        Private Sub UpdateSnapSequence()

            If FleeStage > 0 Then
                Select Case FleeStage
                    Case 1
                        ' Stage 1 restarts the snap animation on each call until the check reports
                        ' it playing. Only then does it reset TimeCycleStrength and play the
                        ' charge sound, once, while moving to stage 2.
                        If Not THelper.anim_isPlayingPedAnim(user, TokenDecoder.SnapAnimDict, TokenDecoder.SnapAnimName, 1.0) Then
                            THelper.anim_playPedAnim(user, TokenDecoder.SnapAnimDictPlay, TokenDecoder.SnapAnimNamePlay, 8.0, THelper.animFlags.unk2_air, False, 1.0, 0.0, True)
                            Exit Select
                        End If
                        FleeStage = 2
                        TimeCycleStrength = 0.0
                        THelper.play3DSound(PortalScript._resourcesPath + TokenDecoder.SnapChargeSound + PortalScript._soundSuffix, user, False, 1.0, 150.0, False, False)
                        Exit Select
                    Case 2
                        ' Stage 2 waits until the check at time 0.138036340475082 fails. It then
                        ' freezes the animation at that time and starts the stage 3 timer.
                        If Not THelper.anim_isPlayingPedAnim(user, TokenDecoder.SnapAnimDictCheck, TokenDecoder.SnapAnimNameCheck, 0.138036340475082) Then
                            THelper.anim_setAnimSpeed(user, TokenDecoder.SnapAnimDictPause, TokenDecoder.SnapAnimNamePause, 0.0)
                            THelper.anim_setAnimTime(user, TokenDecoder.SnapAnimDictHold, TokenDecoder.SnapAnimNameHold, 0.138036340475082)
                            _focusStartTime = Now
                            FleeStage = 3
                            Exit Select
                        End If
                        Exit Select
                    Case 3
                        ' Stage 3 holds the frozen pose and dims the stones on every call until
                        ' more than 1000 ms have passed.
                        DimStones()
                        THelper.anim_setAnimSpeed(user, TokenDecoder.SnapAnimDictFreeze, TokenDecoder.SnapAnimNameFreeze, 0.0)
                        THelper.anim_setAnimTime(user, TokenDecoder.SnapAnimDictFreezeTime, TokenDecoder.SnapAnimNameFreezeTime, 0.138036340475082)
                        If Now.Subtract(_focusStartTime).TotalMilliseconds > 1000.0 Then
                            FleeStage = 4
                            ' Black holes and portals are removed only in a global snap.
                            If Not THelper.Exists(FocusPed) Then
                                For i As Integer = blackHoles.Count - 1 To 0 Step -1
                                    blackHoles(i).remove()
                                Next
                                blackHoles.Clear()
                                For i As Integer = portalsList.Count - 1 To 0 Step -1
                                    portalsList(i).remove()
                                Next
                            End If
                            THelper.anim_setAnimTime(user, TokenDecoder.SnapAnimDictRelease, TokenDecoder.SnapAnimNameRelease, 0.14903636276722)
                            THelper.play3DSound(PortalScript._resourcesPath + TokenDecoder.SnapReleaseSound + PortalScript._soundSuffix, user, False, 1.0, 150.0, False, False)
                            TimeCycleStrength = 1.04
                            THelper.changeTimeCycle(TokenDecoder.SnapTimeCycleName, TimeCycleStrength)
                            startShockWaveFX(5.0, user.GetBoneCoord(Bone.IK_L_Foot), 1.0, False)
                            ' Peds are collected before agents are created. _focusStartTime is
                            ' reset so that the stage 4 timer counts from the release.
                            CollectNearbyPeds()
                            CreateAgents()
                            _focusStartTime = Now
                            LastCheckTime = Now
                            Exit Select
                        End If
                        Exit Select
                    Case 4
                        DimStones()
                        UpdateAgents()
                        ' The mind and space stone beams are aimed from the hand to the focus
                        ' ped's head, and the aim is recomputed on every call so it follows the
                        ' ped.
                        If THelper.Exists(FocusPed) Then
                            StartHandBeamFX(mindStone, Vector3.Normalize(FocusPed.GetBoneCoord(Bone.IK_Head) - getHandPos()))
                            StartHandBeamFX(spaceStone, Vector3.Normalize(FocusPed.GetBoneCoord(Bone.IK_Head) - getHandPos()))
                        End If
                        ' After a further 1000 ms the animation is stopped and the stage 5 timer
                        ' starts.
                        If Now.Subtract(_focusStartTime).TotalMilliseconds > 1000.0 Then
                            THelper.anim_stopPedAnim(user, TokenDecoder.SnapAnimDictStop, TokenDecoder.SnapAnimNameStop, 2.0)
                            FleeStage = 5
                            _focusStartTime = Now
                            Exit Select
                        End If
                        Exit Select
                    Case 5
                        UpdateAgents()
                        ' FleeStage is not changed here, so TriggerPanic runs on every call once
                        ' 2000 ms have passed in stage 5.
                        If Now.Subtract(_focusStartTime).TotalMilliseconds > 2000.0 Then
                            TriggerPanic()
                        End If
                        Exit Select
                End Select
            End If

            ' The loop runs backwards so that RemoveAt does not skip an agent. A finished agent
            ' throws on purpose so the catch removes it, and an agent whose tick throws for any
            ' other reason is removed the same way.
            For i As Integer = Agents.Count - 1 To 0 Step -1
                Try
                    Agents(i).tick()
                    If Agents(i).bDone Then
                        Throw New Exception(TokenDecoder.AgentDoneMessage)
                    End If
                Catch ex As Exception
                    Agents.RemoveAt(i)
                End Try
            Next

            UpdateTimeCycle()

            ' The current value is passed only while it is below 1 and mass kill is enabled. At 1
            ' or above these calls are skipped.
            If FleeCooldown < 1.0 AndAlso PortalScript._massKillEnabled Then
                [Function].Call(CType(&H95E3D6257B166CF2UL, Hash), FleeCooldown)
                [Function].Call(CType(&H7A556143A1C03898UL, Hash), FleeCooldown)
            End If

            ' _fleeRadius is also withheld while reversing.
            If _fleeRadius < 1.0 AndAlso Not PortalScript._isReversing AndAlso PortalScript._massKillEnabled Then
                [Function].Call(CType(&H245A6883D966D537UL, Hash), _fleeRadius)
            End If

            ' In player mode the wanted level is cleared on every call once the cooldown reaches
            ' zero, whether or not the sweep below runs.
            If massKill_keepTasks Then
                If FleeCooldown <= 0 AndAlso PortalScript._massKillEnabled Then
                    If bPlayer Then
                        [Function].Call(CType(&HDB172424876553F4UL, Hash), Game.Player, False)
                        Game.Player.WantedLevel = 0
                    End If

                    ' _focusStartTime is reset first, so this sweep runs at most once per 1000 ms.
                    ' It needs stage 0 and no agents or snap victims left.
                    If _timeCycleActive AndAlso Now.Subtract(_focusStartTime).TotalMilliseconds > 1000.0 AndAlso Agents.Count <= 0 AndAlso _snapVictims.Count <= 0 AndAlso FleeStage = 0 Then
                        _focusStartTime = Now
                        CollectNearbyPeds()
                        For index As Integer = _snapVictims.Count - 1 To 0 Step -1
                            Try
                                Dim ped As Ped = _snapVictims(index)
                                ' The player's character is skipped. Ground vehicles are stopped,
                                ' while airborne ones keep their speed. The ped's tasks are
                                ' cleared, and it is attached to the aux prop and hidden. A
                                ' failure on one ped is swallowed so the rest are still processed.
                                If THelper.Exists(ped) AndAlso Not THelper.entityIs(ped, Game.Player.Character) Then
                                    If THelper.Exists(ped.CurrentVehicle) AndAlso Not THelper.isEntInAir(ped.CurrentVehicle) Then ped.CurrentVehicle.Speed = 0.0F
                                    ped.Task.ClearAllImmediately()
                                    ped.AttachTo(THelper.ptfxPropAux, 0)
                                    ped.IsVisible = False
                                End If
                            Catch ex As Exception
                            End Try
                        Next
                        ' Emptying _snapVictims and Agents lets the guard pass again after the
                        ' next 1000 ms, which keeps the sweep repeating.
                        _sparedPeds.Clear()
                        Agents.Clear()
                        _snapVictims.Clear()
                    End If
                End If
            End If
        End Sub

        ''' <summary>
        ''' All six stones get the same 0.1 size coefficient and have their glow restarted. Stages 3
        ''' and 4 call this on every update so the stones stay dimmed.
        ''' </summary>
        Private Sub DimStones()
            spaceStone.tempSizeCoef = 0.1
            spaceStone.StartGlow()
            realityStone.tempSizeCoef = 0.1
            realityStone.StartGlow()
            timeStone.tempSizeCoef = 0.1
            timeStone.StartGlow()
            mindStone.tempSizeCoef = 0.1
            mindStone.StartGlow()
            powerStone.tempSizeCoef = 0.1
            powerStone.StartGlow()
            soulStone.tempSizeCoef = 0.1
            soulStone.StartGlow()
        End Sub

    End Class

End Class
