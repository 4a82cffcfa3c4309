' Handles a time-freeze effect: it scales animation, force and elapsed-time values while time is
' frozen, and it restores normal play when the freeze ends. EndTimeFreeze undoes the freeze state
' and hands off to ReleaseFrozenEntities and StopAnimations. The velocity helpers change how they
' push entities depending on timeFrozen(). StartMeteorRain prepares an attack and sets ShootState
' to 1.
Imports GTA
Imports GTA.Math
Imports GTA.Native

Partial Public Class PortalScript
	Inherits Script

	Partial Public Class Effects

		Private _frozenEntities As List(Of Entity)

		''' <summary>
		''' Peds get five native calls, vehicles get one, and any other entity gets gravity back.
		''' When pushDown is set, each entity also gets one extra unit of downward velocity. Each
		''' entity has its own Try, so one failing entity doesn't stop the others from being
		''' released.
		''' </summary>
		Private Sub ReleaseFrozenEntities(ByVal pushDown As Boolean)
			For Each e As Entity In _frozenEntities
				Try
					If (THelper.isPed(e)) Then
						Native.Function.[Call](CType(602347721261201873UL, Hash), e, 1.0)
						Native.Function.[Call](CType(4841514138165184074UL, Hash), e, 1.0)
						Native.Function.[Call](CType(119513419683673053UL, Hash), e, 1.0)
						Native.Function.[Call](CType(2204559057982395077UL, Hash), e, 1.0)
						Native.Function.[Call](CType(11525916196422391306UL, Hash), e, True)
					ElseIf THelper.isVehicle(e) Then
						Native.Function.[Call](CType(9939806898937026522UL, Hash), e, True)
					Else
						e.HasGravity = True
					End If

					If pushDown Then
						e.Velocity = e.Velocity + Vector3.WorldDown
					End If
				Catch
					'Make sure the whole thing doesn't get cancelled because of a weird race condition or stupid bug
				End Try
			Next

			' Emptying the list means a second call does nothing.
			_frozenEntities.Clear()
		End Sub

		Private Sub StopAnimations()
			THelper.anim_stopPedAnim(user, TokenDecoder.LowerBodyDict, TokenDecoder.LowerBodyAnim, 10.0)
			THelper.anim_stopPedAnim(user, TokenDecoder.UpperBodyDict, TokenDecoder.UpperBodyAnim, 1.0)
		End Sub

#Region "Time Manipulation"
		Private Sub EndTimeFreeze()
			' The stage guard makes repeated calls harmless, because the stage is reset to 0
			' before any restore step runs.
			If (_freezeStage > 0) Then
				_freezeStage = 0
				Game.TimeScale = 1.0F
				THelper.play3DSound(PortalScript._resourcesPath & TokenDecoder.SoundSubfolder & PortalScript._soundSuffix, user, False, 1.0, 150.0, False, False)

				' The time cycle is cleared only when one was set up with a positive strength.
				If (PortalScript._timeFreezeTimecycle <> "" AndAlso PortalScript._timeFreezeStrength > 0.0) Then
					THelper.clearTimeCycle()
				End If

				liftThrown.TimeFactor = 1.0

				ReleaseFrozenEntities(True)
				StopAnimations()
			End If
		End Sub
		''' <summary>
		''' Returns 15 × power while _isFrozen is set, and 1 otherwise. For example, power 1.5 gives
		''' 22.5.
		''' </summary>
		Private Function GetSlowMoScale(Optional ByVal power As Double = 1.0) As Double
			Dim mult As Double = 1.0
			If (PortalScript._isFrozen) Then
				mult = 15.0 * power
			End If

			Return mult
		End Function
		Private Function GetSpeedFactor() As Double
			Dim mult As Double = 1.0
			If (PortalScript._isFrozen) Then
				mult = 3.0
			End If
			Return mult
		End Function

		''' <summary>
		''' When timeFrozen() and _isFrozen are both true, this returns 35 × _baseTimeScale × 15,
		''' which is 525 × _baseTimeScale.
		''' </summary>
		Private Function GetAnimSpeedFactor() As Double
			If (timeFrozen()) Then
				Return 35.0 * _baseTimeScale * GetSlowMoScale(1.0)
			End If
			Return 1.0
		End Function
		Private Function GetAnimBlendFactor() As Double
			If (timeFrozen()) Then
				' With _isFrozen set, this gives 30 × 22.5, which is 675 × _baseTimeScale.
				Return 30.0 * _baseTimeScale * GetSlowMoScale(1.5)
			End If
			Return 1.0
		End Function
		Private Function GetForceFactor() As Double
			If (timeFrozen()) Then
				' With _isFrozen set, this gives 150 × _timeScaleMultiplier.
				Return 50.0 * _timeScaleMultiplier * GetSpeedFactor()
			End If
			Return 1.0
		End Function
#End Region

#Region "Force Manipulation"
		Private Sub ApplyLaunchForce(ent As Entity, force As Vector3, Optional ByVal rotation As Vector3 = Nothing)
			' While frozen, the force is scaled by 5 and set directly as velocity instead of being
			' applied as a force.
			If (timeFrozen()) Then
				SetEntityVelocity(ent, force * 5.0F, 1.0)
			Else
				ent.ApplyForce(force, rotation)
			End If
		End Sub

		Private Sub SetEntityVelocity(ent As Entity, velocity As Vector3, Optional ByVal force As Double = 1.0)
			Dim mult As Double = 1.0
			If (timeFrozen()) Then
				' With _isFrozen set and _timeScaleMultiplier m, the multiplier is 150m × m × 3 =
				' 450m². For m = 1, a velocity of length 1 becomes 450.
				mult = 1.0 * GetForceFactor() * _timeScaleMultiplier * GetSpeedFactor()
			End If
			velocity *= CSng(mult * force)
			' The speed cap is raised to at least 80, or to 1.2 times the new speed, so the
			' velocity set next isn't clamped. For example, a speed of 100 gives a cap of 120.
			Native.Function.[Call](Hash.SET_ENTITY_MAX_SPEED, ent, System.Math.Max(80.0, velocity.Length() * 1.2))
			ent.Velocity = velocity
		End Sub

#End Region

		Private Function GetElapsedMilliseconds(ByVal startTime As Date) As Double
			Dim timeScaleDivisor As Double = 1.0
			If (timeFrozen()) Then
				' While frozen, 2000 real milliseconds are reported as 200.
				timeScaleDivisor = 0.1
			End If
			Return Now.Subtract(startTime).TotalMilliseconds * timeScaleDivisor
		End Function

		Private Sub StartMeteorRain()
			If (attackInProgress()) Then
				Exit Sub
			End If

			' The same native call runs with four values, followed by a one-frame wait before the
			' particle assets are requested.
			Native.Function.[Call](CType(9855706948368681587UL, Hash), TokenDecoder.StopAnimHash)
			Native.Function.[Call](CType(9855706948368681587UL, Hash), TokenDecoder.ClearAnimHash)
			Native.Function.[Call](CType(9855706948368681587UL, Hash), TokenDecoder.SetFlagHash)
			Native.Function.[Call](CType(9855706948368681587UL, Hash), TokenDecoder.ResetHash)
			Script.Wait(0)
			THelper.ptfx_requestAsset(TokenDecoder.ParticleAssetA)
			THelper.ptfx_requestAsset(TokenDecoder.ParticleAssetB)
			THelper.ptfx_requestAsset(TokenDecoder.ParticleAssetC)
			THelper.ptfx_requestAsset(TokenDecoder.ParticleAssetD)
			BeginJumpAttack()
			_lastTarget = currentTarget
			' With no live target, the aim goes to the ground position if one is set, otherwise to
			' a point 100 units along attackDir from the user.
			If Not THelper.Exists(_lastTarget) Then
				If (targetedGroundPos <> Nothing) Then
					_aimPoint = targetedGroundPos
				Else
					_aimPoint = user.Position + attackDir * 100.0F
				End If
			End If
			If (bJumping) Then
				user.Task.ClearAllImmediately()
			End If
			_isAiming = False

			' ShootState is set last, once the aim and flags are ready.
			ShootState = 1

		End Sub

	End Class

End Class
