Imports GTA
Imports GTA.Math
Imports GTA.Native
Partial Public Class PortalScript
	Inherits GTA.Script

	Partial Public Class Effects
		Dim LastPtfxTime As DateTime
		Private Sub PlayLandingEffects(ByVal start As Vector3, Optional ByVal bScream As Boolean = False)
			Dim currentSlice As DateTime = Now

				Dim ms As Double = currentSlice.Subtract(LastPtfxTime).TotalMilliseconds
				Dim v0 As Vector3
				Dim speed As Double
				Dim dtMinTime As Double
				Dim startLevel As Double
				Dim decalTypes As List(Of THelper.TDecalTypes)

				Dim radius As Double

				speed = user.Velocity.Length

				' Slow landings outside a lift are throttled to one effect per 500 ms. Faster ones
				' fire on every call.
				If speed < 5 AndAlso LiftStage = 0 Then
					dtMinTime = 500
					If ms < dtMinTime Then
						Return
					End If
				End If

				' The timestamp is reset even when the prop check below fails.
				LastPtfxTime = Now
				If THelper.checkPTFXPropAux() Then
					v0 = user.Velocity
					v0.Z = 0.0F
					' Horizontal speed / 20 is clamped to 1..3 and then halved, so startLevel runs
					' 0.5..1.5. For example, 30 m/s gives 1.5, which becomes 0.75.
					startLevel = System.Math.Max(1.0F, System.Math.Min(3.0F, v0.Length / 20.0F)) * 0.5
					' startLevel exceeds 1 only above 40 m/s horizontal, so slow landings need a
					' scream or more than 5 m/s total speed.
					If startLevel > 1 OrElse bScream OrElse speed > 5 Then
						THelper.ptfx_triggerOnEntity(THelper.ptfxPropAux, TokenDecoder.PtfxAssetName, TokenDecoder.PtfxEffectName, THelper.ptfxPropAuxGetOffset(start + Vector3.WorldUp * 0.1F), New Vector3(0, 0, 0), startLevel * 1.5, 1.0)

						decalTypes = New List(Of THelper.TDecalTypes)
						decalTypes.Add(THelper.TDecalTypes.bang_concrete_bang)
						decalTypes.Add(THelper.TDecalTypes.bang_concrete_bang2)
						decalTypes.Add(THelper.TDecalTypes.weapImpact_melee_concrete)
						' The jitter is added after the particle effect, so only the decal size
						' varies.
						startLevel += _random.NextDouble * 0.15
						THelper.addDecal(start, decalTypes(_random.Next(0, decalTypes.Count)), 1.5 * startLevel, 1.5 * startLevel, 20, 1, 0.1, 0.1, 0.1)
					End If

					radius = 0.5
					If user.Velocity.Length > 10 Then radius = 1
					If Not bScream Then
						' Next(1, 3) yields 1 or 2.
						THelper.play3DSound(PortalScript._resourcesPath & TokenDecoder.SoundName & _random.Next(1, 3) & "_SWEETENER03" & PortalScript._soundSuffix, start, False, radius, 150, False, False)
					End If
				End If

		End Sub
		Public Function falling() As Boolean
			' This stays true for 200 ms after UpdateAttack3 last applied a downward force.
			Return Now.Subtract(LastCheckTime2).TotalMilliseconds < 200
		End Function
		Private Sub UpdateAttack3()
			Dim launchForce As Vector3
			If attackInProgress() Then
				IsAttackPending = False
				Return
			ElseIf bJumping Then
				Return
			End If

			Dim res1 As RaycastResult = World.Raycast(user.Position, user.Position + Vector3.WorldDown * 30, IntersectOptions.Everything, user)
			Dim shouldJump As Boolean
			shouldJump = user.IsInAir OrElse user.IsFalling OrElse System.Math.Abs(user.Velocity.Z) > 1
			Dim jumpedTooDifferentPlantZ As Boolean = user.Velocity.Z < -2

			Dim heightTooMuch As Integer = 4
			' Ground closer than 4 m (6 m after a fall over 30) cancels the jump. If nothing is
			' hit within 30 m, the jump stays on.
			If FallDistance > 30 Then heightTooMuch = 6

			If shouldJump OrElse jumpedTooDifferentPlantZ Then
				If res1.DitHitAnything AndAlso user.Position.Z - res1.HitCoords.Z < heightTooMuch Then
					shouldJump = False
					jumpedTooDifferentPlantZ = False
				End If
			End If

			Dim blockJump As Boolean = False
			If HasJustLaunched() Then
				' Right after a launch, ground within 3 m blocks the downward push.
				res1 = World.Raycast(user.Position, user.Position + Vector3.WorldDown * 3.0F, IntersectOptions.Everything, user)
				If res1.DitHitAnything Then
					blockJump = True
				End If
			End If

			' LandingPending keeps this branch active for 100 ms after it was last set.
			If Not blockJump AndAlso (shouldJump OrElse (LandingPending AndAlso DateTime.Now.Subtract(LastLandingTime).TotalMilliseconds < 100)) Then
				If shouldJump AndAlso jumpedTooDifferentPlantZ Then
					LandingPending = True
					LastLandingTime = Now
				End If

				IsAttackPending = True
				If Not user.IsRagdoll Then
					HandleGrabInput()
				End If

				If Not (KeepUpright AndAlso Not user.IsRagdoll) Then
					Dim adir As Vector3 = Vector3.Normalize(user.GetOffsetInWorldCoords(Vector3.RelativeFront) - user.Position) * 1.15F * CSng(GetChargeDuration())

					If Not timeFrozen() Then
						ApplyLaunchForce(user, Vector3.WorldDown + adir, launchForce)
					Else
						ApplyLaunchForce(user, Vector3.WorldDown * 5 + adir, launchForce)
					End If
					Dim mDir As Vector3 = attackDir
					mDir.Z = 0
					FaceDirection(mDir)
				Else
					Dim adir2 As Vector3 = attackDir
					' Z is capped at -0.75, so this push always points downward.
					adir2.Z = CSng(System.Math.Min(-0.75, adir2.Z))
					ApplyLaunchForce(user, adir2 * 10.0F, launchForce)
				End If
				LastCheckTime2 = Now
			ElseIf IsAttackPending Then
				IsAttackPending = False
				StopAnims()
				If Not attackInProgress() Then StartSprint(False)
				If AttackState = 0 Then ReleaseCharge(0, 1, 1, 1, 1)
			End If
		End Sub
		Private Sub StartSprint(Optional ByVal bForce As Boolean = False)
			If LiftStage > 0 Then Return

			Dim wantSprint As Boolean = shouldSprint()
			' IsSprinting is set even when the cooldown below returns early.
			If wantSprint Then IsSprinting = True
			If (Not bForce AndAlso attackInProgress()) OrElse Not wantSprint Then Return

			' A sprint starts at most once per second.
			If Now.Subtract(LastSprintTime).TotalMilliseconds < 1000 Then Return

			sprintLevel = sprintMinLevel
			LastSprintTime = Now
			Dim groundPos As Vector3 = THelper.getGroundPos(user.Position + Vector3.WorldUp)
			If groundPos.DistanceTo(user.Position) < 15 Then
				IsHighFall = FallDistance > 29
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
					' A high fall keeps only vertical velocity.
					Dim vel As Vector3 = user.Velocity
					vel.X = 0
					vel.Y = 0
					user.Velocity = vel
				End If
				user.Task.ClearAllImmediately()
				LiftStage = 1
				LastSprintStopTime = Now
			End If
		End Sub
	End Class
End Class
