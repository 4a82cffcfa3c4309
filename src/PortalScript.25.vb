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

        Private Shared _loadedHashes As List(Of Integer)

        Private Sub SpawnSmashProp(Optional keepHandle As Boolean = False)

            Me.UpdateSpecialCharge()

            Dim attackDir As New Vector3
            Dim bSpikeStorm As Boolean = False
            Dim nSpikeWavesCnt As Integer = 1 + System.Math.Floor(6 * Me._specialForceCoef)

            If Me._specialModeActive Then
                bSpikeStorm = True
                nSpikeWavesCnt = 1
            End If

            attackDir = Me.attackDir
            ' Zeroing Z keeps the horizontal offset flat, so height comes only from the WorldUp
            ' term.
            attackDir.Z = 0

            Dim spawnDist As Double = 150
            If bSpikeStorm Then
                spawnDist = 350
            End If
            ' The spawn point sits behind the user, opposite attackDir, and 1.5 times as high as
            ' it is far. For 150 that is 225 up; for 350 it is 525 up. attackDir is not
            ' normalised, so its length scales the horizontal offset.
            Dim spawnPos As Vector3 = Me.user.Position - (attackDir * spawnDist) + Vector3.WorldUp * spawnDist * 1.5
            Dim p0 As Prop
            If bSpikeStorm Then
                ' Both model lists must be filled by PreloadSmashModels first; indexing an empty
                ' list throws. Spike storms draw only from _preloadedModelHashes.
                p0 = World.CreateProp(Me._preloadedModelHashes(PortalScript._random.Next(0, Me._preloadedModelHashes.Count)), THelper.getCreationPos(15, 15, True), False, False)
            Else
                Dim randomModel As Model = Me._preloadedModels(PortalScript._random.Next(0, Me._preloadedModels.Count))
                p0 = World.CreateProp(randomModel.Hash, THelper.getCreationPos(15, 15, True), False, False)
            End If
            ' Yields one tick before the prop is checked and moved off its creation position.
            Script.Wait(0)
            If THelper.Exists(p0) Then
                p0.Position = spawnPos.Around(20)
                Native.Function.Call(Hash.SET_ENTITY_MAX_SPEED, p0, 250.0)
                ' The value is 1.05 times the camera distance, but never below 200. A prop 300
                ' away gives 315.
                Native.Function.Call(CType(&H5927F96A78577363L, Hash), p0, CInt(System.Math.Max(200, p0.Position.DistanceTo(GameplayCamera.Position) * 1.05)))

                Dim groundZone As Vector3 = Me._aimPoint

                If THelper.Exists(Me._lastTarget) Then
                    ' Leads the target by one second of its velocity. The result is stored so
                    ' later calls with no target reuse the last aim point.
                    groundZone = Me._lastTarget.Position + Me._lastTarget.Velocity
                    Me._aimPoint = groundZone
                End If

                ' Scatters the impact point up to 5 units around the aim point.
                groundZone = groundZone.Around(5)

                ' A spike storm keeps the earlier effect. Otherwise the earlier effect is removed
                ' before _smashFx is replaced.
                If Not bSpikeStorm AndAlso Me._smashFx IsNot Nothing Then
                    Me._smashFx.removeFX()
                End If
                Me._smashFx = New AirborneProp(p0, groundZone, Me._lastTarget)
                Me._activeEffects.Add(Me._smashFx)

                If keepHandle Then
                    Me._effectHandles.Add(Me._activeEffects(Me._activeEffects.Count - 1).obj.Handle)
                End If

                Me._activeEffects(Me._activeEffects.Count - 1).thanosEnt = Me
                THelper.playSoundFromEntity(-1, "Stock_Explosions_SoundSet", p0, "Rocket_Pod_Land")
            End If

        End Sub


        Private Sub PreloadSmashModels()

            ' This only runs while _preloadedModels is empty, so models are requested once per
            ' instance. The first model goes only into _preloadedModelHashes.
            If Me._preloadedModels.Count = 0 Then

                Dim newModeletWeaponProp As New Model(gtaTrafficCone)
                newModeletWeaponProp.Request()
                Me._preloadedModelHashes.Add(newModeletWeaponProp.Hash)

                newModeletWeaponProp = New Model(gtaWeaponProps)
                newModeletWeaponProp.Request()
                Me._preloadedModels.Add(newModeletWeaponProp)
                Me._loadedHashes.Add(newModeletWeaponProp.Hash)

                newModeletWeaponProp = New Model(gtaWeaponCrate)
                newModeletWeaponProp.Request()
                Me._preloadedModels.Add(newModeletWeaponProp)
                Me._loadedHashes.Add(newModeletWeaponProp.Hash)

                newModeletWeaponProp = New Model(TokenDecoder.SmashPropModel4)
                newModeletWeaponProp.Request()
                Me._preloadedModels.Add(newModeletWeaponProp)
                Me._loadedHashes.Add(newModeletWeaponProp.Hash)

                newModeletWeaponProp = New Model(TokenDecoder.SmashPropModel5)
                newModeletWeaponProp.Request()
                Me._preloadedModels.Add(newModeletWeaponProp)
                Me._loadedHashes.Add(newModeletWeaponProp.Hash)

                newModeletWeaponProp = New Model(-1714089399)
                newModeletWeaponProp.Request()
                Me._preloadedModels.Add(newModeletWeaponProp)
                Me._extraModels.Add(newModeletWeaponProp)

                newModeletWeaponProp = New Model(-432178804)
                newModeletWeaponProp.Request()
                Me._preloadedModels.Add(newModeletWeaponProp)
                Me._extraModels.Add(newModeletWeaponProp)

                newModeletWeaponProp = New Model(-1204312266)
                newModeletWeaponProp.Request()
                Me._preloadedModels.Add(newModeletWeaponProp)
                Me._extraModels.Add(newModeletWeaponProp)

                newModeletWeaponProp = New Model(-1625949270)
                newModeletWeaponProp.Request()
                Me._preloadedModels.Add(newModeletWeaponProp)
                Me._extraModels.Add(newModeletWeaponProp)

                newModeletWeaponProp = New Model(-1053433850)
                newModeletWeaponProp.Request()
                Me._preloadedModels.Add(newModeletWeaponProp)
                Me._extraModels.Add(newModeletWeaponProp)

                newModeletWeaponProp = New Model(-1119102666)
                newModeletWeaponProp.Request()
                Me._preloadedModels.Add(newModeletWeaponProp)
                Me._extraModels.Add(newModeletWeaponProp)

                newModeletWeaponProp = New Model(2139496847)
                newModeletWeaponProp.Request()
                Me._preloadedModels.Add(newModeletWeaponProp)
                Me._extraModels.Add(newModeletWeaponProp)

            End If

        End Sub

        Public Function groundSmashAttackInProgress() As Boolean

            Return Me._animStage > 0

        End Function

        Public Sub groundSmashAttack()

            ' Only starts while airborne or jumping, and never over another attack.
            If Not Me.attackInProgress AndAlso (Me.bJumping OrElse THelper.isEntInAir(CType(user, Entity))) Then
                If Not Me.canGrabEnt Then
                    Me.liftThrown.ReleaseHold(True)
                End If

                Me.bChargingAttack = False
                Me.bChargingSpecialAttack = False

                Dim peVel As Vector3 = Me.user.Velocity

                ' Setting the stage first means groundSmashAttackInProgress already reports true
                ' while HandleJumpLanding runs.
                Me._animStage = 1
                Me.HandleJumpLanding()

                If Not Me.timeFrozen Then
                    Me._chargeLevel3 = 1
                    ' Z ends at 0.4 of its value and horizontal speed at 0.8. For example, (10, 0,
                    ' -20) becomes (8, 0, -8).
                    peVel.Z *= 0.5
                    Me.user.Velocity = peVel * 0.8
                Else
                    Me._chargeLevel3 = 0
                End If

                Me._previousTarget = Me.currentTarget
                Me._lastSmashTime = Now

            End If
        End Sub

    End Class

End Class
