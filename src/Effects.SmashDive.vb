' Runs a ground-smash attack as a state machine on _animStage, moving at most one stage per call,
' so it has to be called repeatedly. Stage 1 holds a charge pose and a raised-arm pose, then
' starts three tinted glow particles and a charge sound. Stage 2 drives the user downward until
' they land or time out. Stage 3 holds the smash pose and fires the shockwave, burst particle,
' sound, push and shot. Stage 4 waits before stopping the animations. _lastSmashTime times both
' stage 2 and stage 4, and _particleHandles keeps the glows until RemoveTrackedEffects.
Imports GTA
Imports GTA.Math

Partial Public Class PortalScript
	Inherits Script

	Partial Public Class Effects

		Private Sub UpdateGroundSmash()
			Dim vTmp As Vector3

			If _animStage > 0 Then
				' Facing follows attackDir only while charging and diving, and stays fixed from
				' the landing onward.
				If _animStage < 3 Then FaceDirection(attackDir)

				_glowColor = powerStone.fxColor

				If _animStage = 1 Then
					' The first call starts the anim, and a later call freezes it at a fixed time
					' with near-zero speed. The upper-body raise anim is layered the same way, and
					' the stage only advances once both poses are held.
					If THelper.anim_isPlayingPedAnim(user, TokenDecoder.ChargeAnimDictA, TokenDecoder.ChargeAnimNameA, 1.0) = False Then
						THelper.anim_playPedAnim(user, TokenDecoder.ChargeAnimDictB, TokenDecoder.ChargeAnimNameB, 3.0, THelper.animFlags.unk2_air, False, 1.0, 0.609008967876434, True)
					Else
						THelper.anim_setAnimSpeed(user, TokenDecoder.ChargeAnimDictC, TokenDecoder.ChargeAnimNameC, 0.01)
						THelper.anim_setAnimTime(user, TokenDecoder.ChargeAnimDictD, TokenDecoder.ChargeAnimNameD, 0.609008967876434)

						If THelper.anim_isPlayingPedAnim(user, TokenDecoder.RaiseAnimDictA, TokenDecoder.RaiseAnimNameA, 1.0) = False Then
							THelper.anim_playPedAnim(user, TokenDecoder.RaiseAnimDictB, TokenDecoder.RaiseAnimNameB, 3.0, THelper.animFlags.ANIM_FLAG_UPPERBODY, False, 1.0, 0.503893435001373, True)
						Else
							THelper.anim_setAnimSpeed(user, TokenDecoder.RaiseAnimDictC, TokenDecoder.RaiseAnimNameC, 0.01)
							THelper.anim_setAnimTime(user, TokenDecoder.RaiseAnimDictD, TokenDecoder.RaiseAnimNameD, 0.503893435001373)

							_animStage = 2

							THelper.play3DSound(PortalScript._resourcesPath & TokenDecoder.ChargeSoundName & PortalScript._soundSuffix, user, False, 1.0, 150.0, False, False)

							_particleHandles.Add(THelper.ptfx_startOnPedBone(user, 36029, TokenDecoder.GlowFxAssetA, TokenDecoder.GlowFxNameA, getHandOffset() * 0.8F, New Vector3(0, 0, 0), 1.0, 100.0))
							THelper.ptfx_setColorValues(_particleHandles(_particleHandles.Count - 1), _glowColor.R, _glowColor.G, _glowColor.B)

							_particleHandles.Add(THelper.ptfx_startOnPedBone(user, 36029, TokenDecoder.GlowFxAssetB, TokenDecoder.GlowFxNameB, getHandOffset() * 0.8F + Vector3.RelativeRight * -0.1F + Vector3.RelativeTop * 0.1F, New Vector3(0, 0, 0), 1.0, 100.0))
							THelper.ptfx_setColorValues(_particleHandles(_particleHandles.Count - 1), _glowColor.R, _glowColor.G, _glowColor.B)

							_particleHandles.Add(THelper.ptfx_startOnPedBone(user, 36029, TokenDecoder.GlowFxAssetC, TokenDecoder.GlowFxNameC, getHandOffset() * 0.8F + Vector3.RelativeRight * -0.2F + Vector3.RelativeTop * 0.2F, New Vector3(0, 0, 0), 1.0, 100.0))
							THelper.ptfx_setColorValues(_particleHandles(_particleHandles.Count - 1), _glowColor.R, _glowColor.G, _glowColor.B)

							_lastSmashTime = Now
						End If
					End If
				ElseIf _animStage = 2 Then
					' The dive gives up after 3000 ms, but only once the user is no longer falling
					' faster than 0.1 downward.
					Dim dDiff = (Now - _lastSmashTime).TotalMilliseconds
					If dDiff > 3000 AndAlso user.Velocity.Z > -0.1 Then
						StopGloveAnims()
					Else
						powerStone.StartGlow()

						vTmp = attackDir
						' Z is capped at -0.5 and then lowered by 0.1, so the dive always points
						' down. For example, an attackDir Z of 0.3 becomes -0.6, then -1.8 after
						' scaling.
						vTmp.Z = CSng(System.Math.Min(vTmp.Z, -0.5) - 0.1)
						vTmp *= 3.0F

						If bPlayer AndAlso THelper.getLookingBehind(200) Then
							vTmp = Vector3.WorldDown
						End If

						' A living previous target overrides both other directions. It is dropped
						' within 10 units, so later calls fall back to attackDir.
						If THelper.Exists(_previousTarget) Then
							vTmp = (_previousTarget.Position - user.Position).Normalized * 5.0F

							If _previousTarget.Position.DistanceTo(user.Position) < 10.0F Then _previousTarget = Nothing
						End If

						' In normal time the push adds to velocity on each call. In frozen time,
						' velocity is set outright and ramps in 0.05 steps of _chargeLevel3.
						If timeFrozen() = False Then
							user.Velocity += vTmp * 1.2F
						Else
							SetEntityVelocity(user, vTmp * 20.0F * CSng(_chargeLevel3), 1.0)
							If _chargeLevel3 < 1.0 Then _chargeLevel3 += 0.05
						End If

						' The rotation tilts a little more on each call while diving.
						vTmp = user.Rotation
						vTmp.X -= 30
						vTmp.Y -= 5
						THelper.setEntRotation(user, vTmp, 0, True)

						If THelper.isEntInAir(user) = False Then
							_animStage = 3
							THelper.anim_stopPedAnim(user, TokenDecoder.RaiseAnimDictE, TokenDecoder.RaiseAnimNameE, 10.0)
						End If
					End If
				ElseIf _animStage = 3 Then
					If THelper.anim_isPlayingPedAnim(user, TokenDecoder.SmashAnimDictA, TokenDecoder.SmashAnimNameA, 1.0) = False Then
						THelper.anim_playPedAnim(user, TokenDecoder.SmashAnimDictB, TokenDecoder.SmashAnimNameB, 8.0, THelper.animFlags.unk2_air, False, 1.0, 0.1919, True)
					Else
						_animStage = 4

						user.Velocity = Vector3.WorldDown * 2.0F

						RemoveTrackedEffects()

						THelper.anim_setAnimSpeed(user, TokenDecoder.SmashAnimDictC, TokenDecoder.SmashAnimNameC, 0.01)
						THelper.anim_setAnimTime(user, TokenDecoder.SmashAnimDictD, TokenDecoder.SmashAnimNameD, 0.1919)

						' Strength is _smoothedSpeed/180 clamped to 0.2–1, so a speed of 90 gives
						' 0.5.
						_shockWaveStrength = System.Math.Min(1.0, System.Math.Max(0.2, _smoothedSpeed / 180.0))
						startShockWaveFX(_shockWaveStrength, THelper.getGroundPos(user.GetBoneCoord(Bone.IK_L_Hand)) + Vector3.WorldUp * 0.1F, 1.0, False)
						Dim fxSize = _shockWaveStrength
						' Weak smashes shrink sharply, so 0.3 becomes 0.015. A strong smash by the
						' player jumps to 3.
						If fxSize < 0.45 Then
							fxSize *= 0.05
						ElseIf bPlayer AndAlso fxSize > 0.8 Then
							fxSize = 3.0
						End If
						Dim pHandle = THelper.ptfx_startOnPedBone(user, 36029, TokenDecoder.SmashFxAsset, TokenDecoder.SmashFxName, getHandOffset(), New Vector3(0, 0, 0), 0.0001, 2000 * PortalScript._ptfxScale * fxSize)
						THelper.ptfx_setColorValues(pHandle, _glowColor.R, _glowColor.G, _glowColor.B)

						THelper.addTempFX(pHandle, user, 1000, -1.0, -1.0, True)

						THelper.play3DSound(PortalScript._resourcesPath & TokenDecoder.SmashSoundName & PortalScript._soundSuffix, user, False, 1.0, 150.0, False, False)
						PushNearbyEntities(fxSize)
						FireShotAndDispatch()
						_lastSmashTime = Now
					End If
				ElseIf _animStage = 4 Then
					' The landing pose is held for one second after the smash before the
					' animations are released.
					If (Now - _lastSmashTime).TotalMilliseconds > 1000 Then StopGloveAnims()
				End If
			End If
		End Sub
	End Class
End Class
