' Drives the character's fall and landing. UpdateFall runs the fall logic: while the character is
' airborne and high enough above ground, it pushes them downward and stamps LastCheckTime2, which
' falling() reads. Once that stops, it clears IsAttackPending, stops animations and calls
' StartSprintLanding. StartSprintLanding may then set _jumpAnimStage to 1, which also turns off
' the 500 ms throttle in PlayLandingEffects. PlayLandingEffects places a particle burst, a random
' impact decal and a sound at a landing point.
Imports GTA
Imports GTA.Math
Imports GTA.Native
Partial Public Class PortalScript
	Inherits GTA.Script

	Partial Public Class Effects
		''' <summary>
		''' Time of the last landing effect, used only to throttle slow landings.
		''' </summary>
		Dim LastLandingFxTime As DateTime
		Private Sub PlayLandingEffects(ByVal start As Vector3, Optional ByVal bRagdoll As Boolean = False)
				Dim ms As Double = Now.Subtract(LastLandingFxTime).TotalMilliseconds
				Dim flatVel As Vector3
				Dim speed As Double
				Dim dtMinTime As Double
				Dim startLevel As Double
				Dim decalTypes As List(Of THelper.TDecalTypes)

				Dim volume As Double

				speed = user.Velocity.Length

				' Only slow landings with no landing animation stage are throttled, to one per 500
				' ms; faster ones always play.
				If speed < 5 AndAlso _jumpAnimStage = 0 Then
					dtMinTime = 500
					If ms < dtMinTime Then
						Return
					End If
				End If

				LastLandingFxTime = Now
				If THelper.checkPTFXPropAux() Then
					flatVel = user.Velocity
					flatVel.Z = 0.0F
					' Horizontal speed over 20, clamped to 1..3, then halved: 30 m/s gives 1.5
					' then 0.75, so startLevel ranges 0.5 to 1.5.
					startLevel = System.Math.Max(1.0F, System.Math.Min(3.0F, flatVel.Length / 20.0F)) * 0.5
					' startLevel exceeds 1 only above 40 m/s horizontal, so slow landings need a
					' ragdoll hit or more than 5 m/s total speed.
					If startLevel > 1 OrElse bRagdoll OrElse speed > 5 Then
						THelper.ptfx_triggerOnEntity(THelper.ptfxPropAux, TokenDecoder.PtfxAssetName, TokenDecoder.PtfxEffectName, THelper.ptfxPropAuxGetOffset(start + Vector3.WorldUp * 0.1F), New Vector3(0, 0, 0), startLevel * 1.5, 1.0)

						decalTypes = New List(Of THelper.TDecalTypes)
						decalTypes.Add(THelper.TDecalTypes.bang_concrete_bang)
						decalTypes.Add(THelper.TDecalTypes.bang_concrete_bang2)
						decalTypes.Add(THelper.TDecalTypes.weapImpact_melee_concrete)
						' Adds up to 0.15 of jitter, so at 0.75 the decal is between 1.125 and
						' 1.35 across.
						startLevel += _random.NextDouble * 0.15
						THelper.addDecal(start, decalTypes(_random.Next(0, decalTypes.Count)), 1.5 * startLevel, 1.5 * startLevel, 20, 1, 0.1, 0.1, 0.1)
					End If

					volume = 0.5
					' The volume is 1 above 10 m/s total speed, otherwise 0.5.
					If user.Velocity.Length > 10 Then volume = 1
					If Not bRagdoll Then
						' Next(1, 3) excludes 3, so this picks one of two sound names.
						THelper.play3DSound(PortalScript._resourcesPath & TokenDecoder.SoundName & _random.Next(1, 3) & "_SWEETENER03" & PortalScript._soundSuffix, start, False, volume, 150, False, False)
					End If
				End If

		End Sub
		Public Function falling() As Boolean
			' This stays true for 200 ms after UpdateFall last applied a downward force.
			Return Now.Subtract(LastCheckTime2).TotalMilliseconds < 200
		End Function
		Private Sub UpdateFall()
			Dim forceOffset As Vector3
			' An active attack cancels any pending fall push for this frame.
			If attackInProgress() Then
				IsAttackPending = False
				Return
			ElseIf bJumping Then
				Return
			End If

			Dim groundHit As RaycastResult = World.Raycast(user.Position, user.Position + Vector3.WorldDown * 30, IntersectOptions.Everything, user)
			Dim shouldJump As Boolean
			shouldJump = user.IsInAir OrElse user.IsFalling OrElse System.Math.Abs(user.Velocity.Z) > 1
			Dim fallingFast As Boolean = user.Velocity.Z < -2

			Dim minHeight As Integer = 4
			If _smoothedSpeed > 30 Then minHeight = 6

			If shouldJump OrElse fallingFast Then
				' Closer than minHeight to ground counts as not falling, so small drops get no
				' push: 5 m up at smoothed speed 35 (minHeight 6) is suppressed. If the 30 m ray
				' misses, the flags stand.
				If groundHit.DitHitAnything AndAlso user.Position.Z - groundHit.HitCoords.Z < minHeight Then
					shouldJump = False
					fallingFast = False
				End If
			End If

			Dim blockJump As Boolean = False
			' Just after a launch, ground within 3 m blocks the push so the character can leave
			' it.
			If HasJustLaunched() Then
				groundHit = World.Raycast(user.Position, user.Position + Vector3.WorldDown * 3.0F, IntersectOptions.Everything, user)
				If groundHit.DitHitAnything Then
					blockJump = True
				End If
			End If

			' LandingPending keeps the push going for 100 ms after the last frame that was both
			' airborne and falling faster than 2 m/s.
			If Not blockJump AndAlso (shouldJump OrElse (LandingPending AndAlso DateTime.Now.Subtract(LastLandingTime).TotalMilliseconds < 100)) Then
				If shouldJump AndAlso fallingFast Then
					LandingPending = True
					LastLandingTime = Now
				End If

				IsAttackPending = True
				If Not user.IsRagdoll Then
					HandleGrabInput()
				End If

				' Without upright mode the push is world-down plus forward thrust, five times
				' stronger downward while time is frozen. In upright mode it follows attackDir,
				' with Z capped at -0.75, at strength 10.
				If Not (KeepUpright AndAlso Not user.IsRagdoll) Then
					Dim adir As Vector3 = Vector3.Normalize(user.GetOffsetInWorldCoords(Vector3.RelativeFront) - user.Position) * 1.15F * CSng(GetAirThrust())

					If Not timeFrozen() Then
						ApplyLaunchForce(user, Vector3.WorldDown + adir, forceOffset)
					Else
						ApplyLaunchForce(user, Vector3.WorldDown * 5 + adir, forceOffset)
					End If
					Dim mDir As Vector3 = attackDir
					mDir.Z = 0
					FaceDirection(mDir)
				Else
					Dim adir2 As Vector3 = attackDir
					adir2.Z = CSng(System.Math.Min(-0.75, adir2.Z))
					ApplyLaunchForce(user, adir2 * 10.0F, forceOffset)
				End If
				' falling() reads this timestamp.
				LastCheckTime2 = Now
			ElseIf IsAttackPending Then
				IsAttackPending = False
				StopAnims()
				If Not attackInProgress() Then StartSprintLanding(False)
				If AttackState = 0 Then ReleaseCharge(0, 1, 1, 1, 1)
			End If
		End Sub
		Private Sub StartSprintLanding(Optional ByVal bForce As Boolean = False)
			' A landing animation already in progress is not restarted.
			If _jumpAnimStage > 0 Then Return

			Dim wantSprint As Boolean = shouldSprint()
			If wantSprint Then IsSprinting = True
			If (Not bForce AndAlso attackInProgress()) OrElse Not wantSprint Then Return

			' At most one sprint landing per second.
			If Now.Subtract(LastSprintTime).TotalMilliseconds < 1000 Then Return

			sprintLevel = sprintMinLevel
			LastSprintTime = Now
			Dim groundPos As Vector3 = THelper.getGroundPos(user.Position + Vector3.WorldUp)
			If groundPos.DistanceTo(user.Position) < 15 Then
				' High falls lose their horizontal velocity. Others stop below 10 m/s horizontal,
				' or else pick a random sprint variant.
				IsHighFall = _smoothedSpeed > 29
				StopOnLanding = False
				If Not IsHighFall Then
					Dim flatVel As Vector3 = user.Velocity
					flatVel.Z = 0
					If flatVel.Length < 10 Then
						StopOnLanding = True
					ElseIf _random.NextDouble < 0.5 Then
						SprintVariant = 1
					Else
						SprintVariant = 0
					End If
				Else
					Dim vel As Vector3 = user.Velocity
					vel.X = 0
					vel.Y = 0
					user.Velocity = vel
				End If
				user.Task.ClearAllImmediately()
				_jumpAnimStage = 1
				LastSprintStopTime = Now
			End If
		End Sub
	End Class
End Class
