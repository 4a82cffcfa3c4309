Imports GTA
Imports GTA.Math
Imports GTA.Native
Imports System.Drawing

Partial Public Class PortalScript
    Inherits GTA.Script

    Partial Public Class Effects

        Private Sub StartHandBeamFX(fx As TGlovePowerFX, Optional direction As Vector3 = Nothing)
            StopParticleEffects()

            If EnsureHandProp() Then
                If direction = Vector3.Zero Then direction = attackDir

                Dim handRotation As Vector3 = THelper.directionToRotation(direction, 0.0)
                _handProp.Rotation = handRotation
                ' Taken after the rotation is set, so the offset is in the prop's new local frame.
                Dim localOffset As Vector3 = _handProp.GetOffsetFromWorldCoords(user.GetBoneCoord(Bone.IK_L_Hand, getHandOffset()))

                For offset As Double = -0.1 To 0.1 Step 0.025
                    _handBeamFx.Add(THelper.ptfx_startOnEntity(_handProp, TokenDecoder.HandFxAsset, TokenDecoder.HandFxName, localOffset + Vector3.RelativeTop * CSng(offset), New Vector3(-90, 0, 0), 1 + _random.NextDouble() * 7, 1 + _random.NextDouble() * 50, False))
                    ' Colors the handle added just above.
                    THelper.ptfx_setColorValues(_handBeamFx(_handBeamFx.Count - 1), fx.fxColor.R, fx.fxColor.G, fx.fxColor.B)
                Next
            End If
        End Sub

        Private Sub PlayChargeRelease()
            ' Zeroing the level makes later calls do nothing until charging starts again.
            If _beamStage > 0 Then
                _beamStage = 0
                THelper.anim_stopPedAnim(user, TokenDecoder.ChargeAnimDict1, TokenDecoder.ChargeAnimName1, 2)
                THelper.anim_stopPedAnim(user, TokenDecoder.ChargeAnimDict2, TokenDecoder.ChargeAnimName2, 2)
                THelper.anim_stopPedAnim(user, TokenDecoder.ChargeAnimDict3, TokenDecoder.ChargeAnimName3, 2)

                GTA.Native.Function.Call(Hash.SET_PED_DESIRED_HEADING, user, THelper.directionToHeading(attackDir) - 25)

                StopParticleEffects()
                THelper.play3DSound(_resourcesPath + TokenDecoder.ChargeReleaseSound + _soundSuffix, user, False, 1, 150, False, False)

                If _beamSound IsNot Nothing Then _beamSound.stopPlay(True)
            End If
        End Sub

        Public Sub startShockWaveFX(sizeCoef As Double, pos As Vector3, pAlphaCoef As Double, pGreen As Boolean)
            ' A request made while a wave is running is dropped, not queued.
            If _handStage = 0 Then
                _handStage = 1
                _handSpeed = sizeCoef
                _handPosition = pos
                _handVelocity = _handPosition
                _handAlpha = pAlphaCoef
                _handActive = pGreen
                _handScale = 0.1
                _handDistance = 1
                _handTimer = 500
                THelper.checkPTFXPropAux()
                _handStageTime = Now
            End If
        End Sub

        Private Sub UpdateShockWaveFX()
            If _handStage > 0 Then
                ' Both effects are created here rather than in startShockWaveFX and are retried on
                ' each update until the auxiliary prop exists. Progress keeps running meanwhile.
                If _handParticle = 0 AndAlso THelper.checkPTFXPropAux() Then
                    _handParticle = THelper.ptfx_startOnEntity(THelper.ptfxPropAux, TokenDecoder.ShockWaveFxAsset, TokenDecoder.ShockWaveFxName, THelper.ptfxPropAuxGetOffset(_handPosition), New Vector3(90, 0, 0), 1, 0.2 * _handAlpha, False)
                    _handBoneIndex = THelper.ptfx_startOnEntity(THelper.ptfxPropAux, TokenDecoder.ShockRingFxAsset, TokenDecoder.ShockRingFxName, THelper.ptfxPropAuxGetOffset(_handPosition), New Vector3(0, 0, 0), _handSpeed * 15, 0.35 * _handAlpha, False)
                End If

                ' Progress is elapsed time over the duration: 250 ms of 500 gives 0.5. While time
                ' is frozen it advances at 0.35 speed, so the wave lasts about 1429 ms.
                Dim progress As Double = Now.Subtract(_handStageTime).TotalMilliseconds / _handTimer
                If timeFrozen() Then progress *= 0.35

                If _handParticle > 0 AndAlso progress >= 1 Then
                    THelper.ptfx_remove(_handParticle, False)
                    THelper.ptfx_remove(_handBoneIndex, False)
                    _handParticle = 0
                    _handStage = 0
                Else
                    ' Scale and descent grow per update call, not per elapsed time, so final size
                    ' depends on frame rate.
                    _handScale += 2
                    _handVelocity += Vector3.WorldDown * 0.045F
                    THelper.ptfx_setScale(_handParticle, _handScale * _handSpeed)
                    THelper.ptfx_setAlpha(_handParticle, 0.2 * (1 - progress) * _handAlpha)
                    THelper.ptfx_setOffset(_handParticle, THelper.ptfxPropAuxGetOffset(_handVelocity), New Vector3(90, 0, 0))

                    _handDistance += 0.1
                    THelper.ptfx_setScale(_handBoneIndex, _handDistance * _handSpeed * 15)

                    ' Fade hits zero at progress 2/3 (about 333 ms of 500), so the lights vanish
                    ' before the rings do.
                    Dim fade As Double = System.Math.Max(0, 1 - progress * 1.5)
                    Dim lightColor As Color = Color.FromArgb(255, 203, 135, 255)
                    World.DrawLightWithRange(_handPosition + Vector3.WorldUp * 0.3F, lightColor, CSng(_handSpeed * 10), CSng(2 * fade * 5))
                    World.DrawLightWithRange(_handPosition + Vector3.WorldUp * 0.3F, lightColor, CSng(_handSpeed * 1.35), CSng(100 * fade * 5))
                End If
            End If
        End Sub

        ''' <summary>
        ''' True for a prop of one of the lamp-pole models that FillLampPoleHashes lists.
        ''' </summary>
        Public Function isLampPole(ent As Entity) As Boolean
            Return THelper.Exists(ent) AndAlso _lampPoleHashes.Contains(ent.Model.Hash)
        End Function

        Private Function FindClosestLampPole(maxDistance As Double) As Prop
            Dim userPos As Vector3 = user.Position

            ' The first model in _lampPoleHashes with any prop in range wins, even if a later model's
            ' prop is nearer.
            For Each modelHash As Integer In _lampPoleHashes
                Dim found As Prop = THelper.getClosestProp(modelHash, userPos, maxDistance, False)
                If THelper.Exists(found) Then Return found
            Next

            Return Nothing
        End Function

        Private Sub PlayEffortSound(withExtra As Boolean)
            Dim soundNames As New List(Of String)

            ' Six picks of 1 to 4, since the upper bound of Next is exclusive. The extra sound is
            ' added once, so it is chosen with chance 1 in 7.
            For i As Short = 0 To 5
                soundNames.Add(TokenDecoder.EffortSoundPrefix & CStr(_random.Next(1, 5)))
            Next

            If withExtra Then soundNames.Add(TokenDecoder.EffortSoundExtra)

            Dim soundPath As String = _resourcesPath & TokenDecoder.EffortSoundFolder & soundNames(_random.Next(0, soundNames.Count)) & "" & _soundSuffix
            THelper.play3DSound(soundPath, user, False, 0.8, 150, False, False)
        End Sub

    End Class

End Class
