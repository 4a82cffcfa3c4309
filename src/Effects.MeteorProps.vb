' Spawns falling props that come down on a point near the user's target, and starts the mid-air
' ground-smash attack. PreloadMeteorModels requests the prop models once and fills the two lists
' that SpawnMeteorProp picks from at random, so it has to run before any spawn. SpawnMeteorProp
' creates a prop, moves it high up behind the user, and wraps it in an AirborneProp that joins the
' shared effect list. groundSmashAttack starts only while the user is airborne and no other attack
' is running, and it sets the stage that groundSmashAttackInProgress reports.
Imports System.Windows.Forms
Imports GTA
Imports GTA.Native
Imports GTA.Math
Imports System.Linq
Imports NAudio.Wave
Imports NAudio.CoreAudioApi
Imports NAudio.Dsp

Partial Public Class PortalScript
    Inherits Script

    Partial Public Class Effects

        ''' <summary>
        ''' Shared by every instance; PreloadMeteorModels appends the hashes of four of the models
        ''' it requests.
        ''' </summary>
        Private Shared _loadedHashes As List(Of Integer)

        ''' <summary>
        ''' When keepHandle is True, the new prop's handle is added to _effectHandles. The special
        ''' charge is refreshed first so that _specialModeActive is current when the spawn mode is
        ''' chosen.
        ''' </summary>
        Private Sub SpawnMeteorProp(Optional keepHandle As Boolean = False)

            Me.UpdateSpecialCharge()

            Dim flatDir As New Vector3
            Dim bSpikeStorm As Boolean = False
            Dim nSpikeWavesCnt As Integer = 1 + System.Math.Floor(6 * Me._specialForceCoef)

            If Me._specialModeActive Then
                bSpikeStorm = True
                nSpikeWavesCnt = 1
            End If

            flatDir = Me.attackDir
            ' Zeroing Z keeps the backward offset horizontal, so the height comes only from the
            ' WorldUp term.
            flatDir.Z = 0

            Dim spawnDist As Double = 150
            If bSpikeStorm Then
                spawnDist = 350
            End If
            ' The spawn point sits behind the user, opposite flatDir, and 1.5 times as high as
            ' it is far. For 150 that is 225 up; for 350 it is 525 up. flatDir is not
            ' normalised, so its length scales the horizontal offset.
            Dim spawnPos As Vector3 = Me.user.Position - (flatDir * spawnDist) + Vector3.WorldUp * spawnDist * 1.5
            Dim meteor As Prop
            If bSpikeStorm Then
                ' Both model lists must be filled by PreloadMeteorModels first; indexing an empty
                ' list throws. Spike storms draw only from _preloadedModelHashes.
                meteor = World.CreateProp(Me._preloadedModelHashes(PortalScript._random.Next(0, Me._preloadedModelHashes.Count)), THelper.getCreationPos(15, 15, True), False, False)
            Else
                Dim randomModel As Model = Me._preloadedModels(PortalScript._random.Next(0, Me._preloadedModels.Count))
                meteor = World.CreateProp(randomModel.Hash, THelper.getCreationPos(15, 15, True), False, False)
            End If
            ' Yields one game tick before the prop is moved. Creation can fail, so the prop's
            ' existence is checked before it is used.
            Script.Wait(0)
            If THelper.Exists(meteor) Then
                ' Around(20) scatters the spawn point so that meteors from successive calls do not
                ' stack.
                meteor.Position = spawnPos.Around(20)
                Native.Function.Call(Hash.SET_ENTITY_MAX_SPEED, meteor, 250.0)
                ' Passes the prop's distance to the gameplay camera plus 5 percent, with a floor
                ' of 200: a distance of 300 gives 315, and a distance of 100 gives 200.
                Native.Function.Call(CType(&H5927F96A78577363L, Hash), meteor, CInt(System.Math.Max(200, meteor.Position.DistanceTo(GameplayCamera.Position) * 1.05)))

                ' Falls back to the last aim point. When a target exists, the point becomes the
                ' target's position plus one second of its velocity. It is stored back into
                ' _aimPoint so later spawns without a target reuse it.
                Dim groundZone As Vector3 = Me._aimPoint

                If THelper.Exists(Me._lastTarget) Then
                    groundZone = Me._lastTarget.Position + Me._lastTarget.Velocity
                    Me._aimPoint = groundZone
                End If

                ' A small random offset keeps repeated impacts from landing on exactly the same
                ' spot.
                groundZone = groundZone.Around(5)

                ' Only a normal spawn removes the previous smash effect, so spike-storm props can
                ' stack.
                If Not bSpikeStorm AndAlso Me._smashFx IsNot Nothing Then
                    Me._smashFx.removeFX()
                End If
                Me._smashFx = New AirborneProp(meteor, groundZone, Me._lastTarget)
                Me._activeEffects.Add(Me._smashFx)

                If keepHandle Then
                    ' Count - 1 is the effect added just above.
                    Me._effectHandles.Add(Me._activeEffects(Me._activeEffects.Count - 1).obj.Handle)
                End If

                Me._activeEffects(Me._activeEffects.Count - 1).thanosEnt = Me
                THelper.playSoundFromEntity(-1, "Stock_Explosions_SoundSet", meteor, "Rocket_Pod_Land")
            End If

        End Sub


        Private Sub PreloadMeteorModels()

            ' The guard stops repeated calls from adding duplicates. Request only asks the game to
            ' load each model and does not wait for it.
            If Me._preloadedModels.Count = 0 Then

                Dim meteorModel As New Model(gtaTrafficCone)
                meteorModel.Request()
                ' The first model goes only into the list used for spike storms; the rest go into
                ' _preloadedModels for normal spawns.
                Me._preloadedModelHashes.Add(meteorModel.Hash)

                meteorModel = New Model(gtaWeaponProps)
                meteorModel.Request()
                Me._preloadedModels.Add(meteorModel)
                Me._loadedHashes.Add(meteorModel.Hash)

                meteorModel = New Model(gtaWeaponCrate)
                meteorModel.Request()
                Me._preloadedModels.Add(meteorModel)
                Me._loadedHashes.Add(meteorModel.Hash)

                meteorModel = New Model(TokenDecoder.SmashPropModel4)
                meteorModel.Request()
                Me._preloadedModels.Add(meteorModel)
                Me._loadedHashes.Add(meteorModel.Hash)

                meteorModel = New Model(TokenDecoder.SmashPropModel5)
                meteorModel.Request()
                Me._preloadedModels.Add(meteorModel)
                Me._loadedHashes.Add(meteorModel.Hash)

                ' These models are recorded in _extraModels instead of _loadedHashes.
                meteorModel = New Model(-1714089399)
                meteorModel.Request()
                Me._preloadedModels.Add(meteorModel)
                Me._extraModels.Add(meteorModel)

                meteorModel = New Model(-432178804)
                meteorModel.Request()
                Me._preloadedModels.Add(meteorModel)
                Me._extraModels.Add(meteorModel)

                meteorModel = New Model(-1204312266)
                meteorModel.Request()
                Me._preloadedModels.Add(meteorModel)
                Me._extraModels.Add(meteorModel)

                meteorModel = New Model(-1625949270)
                meteorModel.Request()
                Me._preloadedModels.Add(meteorModel)
                Me._extraModels.Add(meteorModel)

                meteorModel = New Model(-1053433850)
                meteorModel.Request()
                Me._preloadedModels.Add(meteorModel)
                Me._extraModels.Add(meteorModel)

                meteorModel = New Model(-1119102666)
                meteorModel.Request()
                Me._preloadedModels.Add(meteorModel)
                Me._extraModels.Add(meteorModel)

                meteorModel = New Model(2139496847)
                meteorModel.Request()
                Me._preloadedModels.Add(meteorModel)
                Me._extraModels.Add(meteorModel)

            End If

        End Sub

        Public Function groundSmashAttackInProgress() As Boolean

            ' groundSmashAttack sets the stage to 1, and any positive stage counts as in progress.
            Return Me._animStage > 0

        End Function

        Public Sub groundSmashAttack()

            ' Requires that no attack is running and that the user is jumping or in the air.
            If Not Me.attackInProgress AndAlso (Me.bJumping OrElse THelper.isEntInAir(user)) Then
                If Not Me.canGrabEnt Then
                    Me.liftThrown.ReleaseHold(True)
                End If

                Me.bChargingAttack = False
                Me.bChargingSpecialAttack = False

                Dim peVel As Vector3 = Me.user.Velocity

                Me._animStage = 1
                Me.HandleJumpLanding()

                ' Halves the vertical speed, then scales the whole velocity by 0.8, so (10, 0, 20)
                ' becomes (8, 0, 8). _chargeLevel3 records whether this damping happened.
                If Not Me.timeFrozen Then
                    Me._chargeLevel3 = 1
                    peVel.Z *= 0.5
                    Me.user.Velocity = peVel * 0.8
                Else
                    Me._chargeLevel3 = 0
                End If

                ' Records the target and the start time of this smash.
                Me._previousTarget = Me.currentTarget
                Me._lastSmashTime = Now

            End If
        End Sub

    End Class

End Class
