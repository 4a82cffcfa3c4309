' Plays the glove's particle, light and sound effects around the user ped. The shock wave is split
' into two steps: startShockWaveFX stores its settings in shared _shockWave fields and sets the
' stage to 1, then UpdateShockWaveFX must be called on every tick to create, grow, fade and
' finally remove it. The hand beam attaches a fan of particle emitters to a hand prop, and
' PlayChargeRelease ends the charge by stopping its animations, effects and looping sound. The
' remaining helpers find nearby lamp-pole props and play a random effort sound.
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
                ' An omitted direction defaults to Vector3.Zero, so the beam then follows
                ' attackDir.
                If direction = Vector3.Zero Then direction = attackDir

                Dim handRotation As Vector3 = THelper.directionToRotation(direction, 0.0)
                _handProp.Rotation = handRotation
                ' The rotation must be set first, because this converts the hand bone's world
                ' position into the rotated prop's local frame.
                Dim localOffset As Vector3 = _handProp.GetOffsetFromWorldCoords(user.GetBoneCoord(Bone.IK_L_Hand, getHandOffset()))

                ' The emitters are spaced 0.025 apart from -0.1 to 0.1 along the prop's up axis.
                For offset As Double = -0.1 To 0.1 Step 0.025
                    ' Two random factors, in the ranges 1 to 8 and 1 to 51, vary each emitter.
                    _handBeamFx.Add(THelper.ptfx_startOnEntity(_handProp, TokenDecoder.HandFxAsset, TokenDecoder.HandFxName, localOffset + Vector3.RelativeTop * CSng(offset), New Vector3(-90, 0, 0), 1 + _random.NextDouble() * 7, 1 + _random.NextDouble() * 50, False))
                    ' This colors the emitter that was just added, which is always the last one in
                    ' the list.
                    THelper.ptfx_setColorValues(_handBeamFx(_handBeamFx.Count - 1), fx.fxColor.R, fx.fxColor.G, fx.fxColor.B)
                Next
            End If
        End Sub

        Private Sub PlayChargeRelease()
            ' Resetting the stage to 0 makes any repeated call a no-op until charging starts
            ' again.
            If _beamStage > 0 Then
                _beamStage = 0
                THelper.anim_stopPedAnim(user, TokenDecoder.ChargeAnimDict1, TokenDecoder.ChargeAnimName1, 2)
                THelper.anim_stopPedAnim(user, TokenDecoder.ChargeAnimDict2, TokenDecoder.ChargeAnimName2, 2)
                THelper.anim_stopPedAnim(user, TokenDecoder.ChargeAnimDict3, TokenDecoder.ChargeAnimName3, 2)

                ' The ped turns to 25 degrees less than the heading of attackDir.
                GTA.Native.Function.Call(Hash.SET_PED_DESIRED_HEADING, user, THelper.directionToHeading(attackDir) - 25)

                StopParticleEffects()
                THelper.play3DSound(_resourcesPath + TokenDecoder.ChargeReleaseSound + _soundSuffix, user, False, 1, 150, False, False)

                If _beamSound IsNot Nothing Then _beamSound.stopPlay(True)
            End If
        End Sub

        Public Sub startShockWaveFX(sizeCoef As Double, pos As Vector3, pAlphaCoef As Double, pGreen As Boolean)
            ' A call made while a wave is still running is ignored.
            If _shockWaveStage = 0 Then
                _shockWaveStage = 1
                _shockWaveSize = sizeCoef
                _shockWavePos = pos
                _shockWaveFxPos = _shockWavePos
                _shockWaveAlpha = pAlphaCoef
                _shockWaveGreen = pGreen
                _shockWaveScale = 0.1
                _shockRingScale = 1
                _shockWaveDuration = 500
                THelper.checkPTFXPropAux()
                _shockWaveStartTime = Now
            End If
        End Sub

        Private Sub UpdateShockWaveFX()
            If _shockWaveStage > 0 Then
                ' The effects are created on the first update that finds the auxiliary prop
                ' available.
                If _shockWaveFx = 0 AndAlso THelper.checkPTFXPropAux() Then
                    _shockWaveFx = THelper.ptfx_startOnEntity(THelper.ptfxPropAux, TokenDecoder.ShockWaveFxAsset, TokenDecoder.ShockWaveFxName, THelper.ptfxPropAuxGetOffset(_shockWavePos), New Vector3(90, 0, 0), 1, 0.2 * _shockWaveAlpha, False)
                    _shockRingFx = THelper.ptfx_startOnEntity(THelper.ptfxPropAux, TokenDecoder.ShockRingFxAsset, TokenDecoder.ShockRingFxName, THelper.ptfxPropAuxGetOffset(_shockWavePos), New Vector3(0, 0, 0), _shockWaveSize * 15, 0.35 * _shockWaveAlpha, False)
                End If

                ' For example, 250 ms after the start the progress is 0.5. While time is frozen,
                ' progress is multiplied by 0.35, so the wave lasts about 1429 ms instead of 500
                ' ms.
                Dim progress As Double = Now.Subtract(_shockWaveStartTime).TotalMilliseconds / _shockWaveDuration
                If timeFrozen() Then progress *= 0.35

                ' Setting the stage back to 0 lets startShockWaveFX accept a new wave.
                If _shockWaveFx > 0 AndAlso progress >= 1 Then
                    THelper.ptfx_remove(_shockWaveFx, False)
                    THelper.ptfx_remove(_shockRingFx, False)
                    _shockWaveFx = 0
                    _shockWaveStage = 0
                Else
                    ' The scale and the downward drift grow by a fixed step on each call, so they
                    ' depend on how many updates run rather than on elapsed time.
                    _shockWaveScale += 2
                    _shockWaveFxPos += Vector3.WorldDown * 0.045F
                    THelper.ptfx_setScale(_shockWaveFx, _shockWaveScale * _shockWaveSize)
                    THelper.ptfx_setAlpha(_shockWaveFx, 0.2 * (1 - progress) * _shockWaveAlpha)
                    THelper.ptfx_setOffset(_shockWaveFx, THelper.ptfxPropAuxGetOffset(_shockWaveFxPos), New Vector3(90, 0, 0))

                    _shockRingScale += 0.1
                    THelper.ptfx_setScale(_shockRingFx, _shockRingScale * _shockWaveSize * 15)

                    ' The fade reaches 0 at a progress of 2/3. For example, at a progress of 0.4
                    ' it is 0.4.
                    Dim fade As Double = System.Math.Max(0, 1 - progress * 1.5)
                    Dim lightColor As Color = Color.FromArgb(255, 203, 135, 255)
                    ' This adds a wide, dim light; the next line adds a narrow light with 50 times
                    ' the intensity.
                    World.DrawLightWithRange(_shockWavePos + Vector3.WorldUp * 0.3F, lightColor, CSng(_shockWaveSize * 10), CSng(2 * fade * 5))
                    World.DrawLightWithRange(_shockWavePos + Vector3.WorldUp * 0.3F, lightColor, CSng(_shockWaveSize * 1.35), CSng(100 * fade * 5))
                End If
            End If
        End Sub

        ''' <summary>
        ''' True for a prop of one of the lamp-pole models that FillLampPoleHashes lists.
        ''' </summary>
        Public Function isLampPole(ent As Entity) As Boolean
            ' AndAlso checks Exists before the model is read.
            Return THelper.Exists(ent) AndAlso _lampPoleHashes.Contains(ent.Model.Hash)
        End Function

        Private Function FindClosestLampPole(maxDistance As Double) As Prop
            Dim userPos As Vector3 = user.Position

            ' The first model in _lampPoleHashes with any prop in range wins, even if a later model's
            ' prop is nearer.
            For Each modelHash As Integer In _lampPoleHashes
                ' This looks for the nearest prop of this model within maxDistance.
                Dim found As Prop = THelper.getClosestProp(modelHash, userPos, maxDistance, False)
                If THelper.Exists(found) Then Return found
            Next

            Return Nothing
        End Function

        Private Sub PlayEffortSound(withExtra As Boolean)
            Dim soundNames As New List(Of String)

            ' This adds six entries, each ending in a random number from 1 to 4, because the upper
            ' bound of Next is exclusive.
            For i As Short = 0 To 5
                soundNames.Add(TokenDecoder.EffortSoundPrefix & CStr(_random.Next(1, 5)))
            Next

            ' With the extra entry, it is picked one time in seven.
            If withExtra Then soundNames.Add(TokenDecoder.EffortSoundExtra)

            Dim soundPath As String = _resourcesPath & TokenDecoder.EffortSoundFolder & soundNames(_random.Next(0, soundNames.Count)) & "" & _soundSuffix
            THelper.play3DSound(soundPath, user, False, 0.8, 150, False, False)
        End Sub

    End Class

End Class
