' Runs a staged grab-and-throw driven by grabEntWithMind_step. Each call to RunGrabStep moves
' through steps 1 to 7, starting and freezing the user's animations, while PullGrabbedEntity keeps
' drawing grabEntWithMindTarget toward a point above the user's hand. At step 6 the entity is
' thrown and recorded in liftThrown. 500 ms later, ReleaseGrabbedEntity sets the step back to 0,
' stops the sound and animations, and restores the entity. PullGrabbedEntity reads
' grabEntWithMindTarget with no existence check, so steps 2 to 6 need it set.
Imports GTA
Imports GTA.Math
Imports GTA.Native

Partial Public Class PortalScript
	Inherits Script

	Partial Public Class Effects


		''' <summary>
		''' Called once per update and does nothing at step 0. Each step waits on an animation state
		''' of the user before moving on, so one call advances at most one step.
		''' </summary>
		Private Sub RunGrabStep()
			If grabEntWithMind_step > 0 Then
				UpdateGrabPose()
				'grab ent
				If grabEntWithMind_step = 1 Then
					' Step 1 runs once. It turns the user toward the grabbed entity and flags the
					' struggle animation to stop once the entity reaches the hold point. It then
					' replaces any running grab sound.
					AimAtGrabTarget()

					_animStopPending = True
					If _grabSound IsNot Nothing Then
						' The old sound is stopped before a new one is stored, so _grabSound only
						' ever holds one handle. Later steps and ReleaseGrabbedEntity stop it
						' through that field.
						_grabSound.stopPlay(True)
						_grabSound = Nothing
					End If
					_grabSound = THelper.play3DSound(PortalScript._resourcesPath & TokenDecoder.GrabStartSound & PortalScript._soundSuffix, user, True, 1.0, 150.0, False, False)
					grabEntWithMind_step = 2
				ElseIf grabEntWithMind_step = 2 Then
					' Step 2 only pulls the entity. Nothing in this method moves past step 2.
					mindStone.StartGlow()


					PullGrabbedEntity()
				ElseIf grabEntWithMind_step = 3 Then
					PullGrabbedEntity()
					FaceCurrentTarget()

					' Step 3 restarts the hold animation on each pass until it is found playing.
					' That pass moves to step 4, drops the grab sound and plays the throw sound
					' once. The throw sound's handle is not kept.
					If (Not THelper.anim_isPlayingPedAnim(user, TokenDecoder.HoldCheckDict, TokenDecoder.HoldCheckAnim, 1.0)) Then
						THelper.anim_playPedAnim(user, TokenDecoder.HoldPlayDict, TokenDecoder.HoldPlayAnim, 8.0, THelper.animFlags.unk2_air, False, 1.0, 0.0, True)
					Else
						grabEntWithMind_step = 4
						If _grabSound IsNot Nothing Then
							_grabSound.stopPlay(True)
							_grabSound = Nothing
						End If
						THelper.play3DSound(PortalScript._resourcesPath & TokenDecoder.ThrowSound & PortalScript._soundSuffix, user, False, 1.0, 150.0, False, False)
					End If
				ElseIf grabEntWithMind_step = 4 Then
					PullGrabbedEntity()
					FaceCurrentTarget()

					THelper.anim_setAnimSpeed(user, TokenDecoder.LiftSpeedDict, TokenDecoder.LiftSpeedAnim, 1.0)

					' Step 4 stays until the lift animation no longer passes its check.
					If Not THelper.anim_isPlayingPedAnim(user, TokenDecoder.LiftCheckDict, TokenDecoder.LiftCheckAnim, 0.111) Then
						grabEntWithMind_step = 5
					End If
				ElseIf grabEntWithMind_step = 5 Then
					PullGrabbedEntity()
					FaceCurrentTarget()
					' Step 5 starts the wind-up animation first, then the upper-body throw pose,
					' at most one of them per pass. Step 6 begins once both are playing.
					If Not THelper.anim_isPlayingPedAnim(user, TokenDecoder.WindUpCheckDict, TokenDecoder.WindUpCheckAnim, 1.0) Then
						THelper.anim_playPedAnim(user, TokenDecoder.WindUpPlayDict, TokenDecoder.WindUpPlayAnim, 5.0, THelper.animFlags.unk2_air, False, 1.0, 0.36, True)
					ElseIf Not THelper.anim_isPlayingPedAnim(user, TokenDecoder.ThrowPoseCheckDict, TokenDecoder.ThrowPoseCheckAnim, 1.0) Then
						THelper.anim_playPedAnim(user, TokenDecoder.ThrowPosePlayDict, TokenDecoder.ThrowPosePlayAnim, 6.0, THelper.animFlags.upperBodyOnly Or THelper.animFlags.allowRotation, False, 1.0, 0.2542, True)
					Else
						grabEntWithMind_step = 6
					End If
				ElseIf grabEntWithMind_step = 6 Then
					PullGrabbedEntity()
					FaceCurrentTarget()
					' The wind-up is pinned at time 0.56 with a near-zero speed, so the pose holds
					' still.
					If Not THelper.anim_isPlayingPedAnim(user, TokenDecoder.WindUpHoldCheckDict, TokenDecoder.WindUpHoldCheckAnim, 0.56) Then
						THelper.anim_setAnimSpeed(user, TokenDecoder.WindUpHoldSpeedDict, TokenDecoder.WindUpHoldSpeedAnim, 0.01)
						THelper.anim_setAnimTime(user, TokenDecoder.WindUpHoldTimeDict, TokenDecoder.WindUpHoldTimeAnim, 0.56)
					End If
					' When the throw-pose check fails, that pose is frozen at 0.2679 and the
					' entity is thrown on this same pass.
					If Not THelper.anim_isPlayingPedAnim(user, TokenDecoder.ThrowPoseHoldCheckDict, TokenDecoder.ThrowPoseHoldCheckAnim, 0.2679) Then
						grabEntWithMind_step = 7

						'set anim speed
						THelper.anim_setAnimSpeed(user, TokenDecoder.ThrowPoseSpeedDict, TokenDecoder.ThrowPoseSpeedAnim, 0.01)
						THelper.anim_setAnimTime(user, TokenDecoder.ThrowPoseTimeDict, TokenDecoder.ThrowPoseTimeAnim, 0.2679)

						Dim throwDir As Vector3 = attackDir
						' The entity is thrown toward currentTarget only when that target exists
						' and is not the held entity itself. Otherwise it is thrown along
						' attackDir.
						If THelper.Exists(currentTarget) AndAlso Not THelper.entityIs(currentTarget, grabEntWithMindTarget) Then
							'use current target
							throwDir = Vector3.Normalize(currentTarget.Position - grabEntWithMindTarget.Position)
						End If

						' For example, with _baseDamageCoef 1.0 the speed is 100 × 1 × 2 = 200,
						' and the next line caps the entity's speed at 220.
						Dim throwVel As Vector3 = throwDir * 100.0F * CSng(_baseDamageCoef) * 2.0F
						Native.Function.Call(Hash.SET_ENTITY_MAX_SPEED, grabEntWithMindTarget, throwVel.Length() * 1.1)
						' This undoes the Alpha of 150 that PullGrabbedEntity gives non-ped
						' entities.
						grabEntWithMindTarget.ResetAlpha()
						grabEntWithMindTarget.Velocity = throwVel

						liftThrown.thrownEntity = grabEntWithMindTarget
						liftThrown.thrown_ts = Now
						liftThrown.thrown_hits.Clear()
						' This starts the 500 ms that step 7 waits before the release.
						_stageStartTime3 = Now
					End If

				ElseIf grabEntWithMind_step = 7 Then
					'set anim speed
					THelper.anim_setAnimSpeed(user, TokenDecoder.ThrownWindUpSpeedDict, TokenDecoder.ThrownWindUpSpeedAnim, 0.01)
					' Step 7 re-pins both frozen animations on every pass until the release.
					THelper.anim_setAnimTime(user, TokenDecoder.ThrownWindUpTimeDict, TokenDecoder.ThrownWindUpTimeAnim, 0.56)
					THelper.anim_setAnimSpeed(user, TokenDecoder.ThrownPoseSpeedDict, TokenDecoder.ThrownPoseSpeedAnim, 0.01)
					THelper.anim_setAnimTime(user, TokenDecoder.ThrownPoseTimeDict, TokenDecoder.ThrownPoseTimeAnim, 0.2679)


					'check time since thrown
					If (Now - _stageStartTime3).TotalMilliseconds > 500 Then
						ReleaseGrabbedEntity()
					End If
				End If
			End If
		End Sub

		''' <summary>
		''' The user turns toward currentTarget when it exists, otherwise along attackDir.
		''' </summary>
		Private Sub FaceCurrentTarget()
			'orient on enemy
			Dim newDir As Vector3 = attackDir
			If THelper.Exists(currentTarget) Then
				newDir = Vector3.Normalize(currentTarget.Position - user.Position)
			End If
			FaceDirection(newDir)
		End Sub
		''' <summary>
		''' Same as FaceCurrentTarget, but the user turns toward the held entity.
		''' </summary>
		Private Sub AimAtGrabTarget()
			Dim newDir As Vector3 = attackDir
			If THelper.Exists(grabEntWithMindTarget) Then
				newDir = Vector3.Normalize(grabEntWithMindTarget.Position - user.Position)
			End If
			FaceDirection(newDir)
		End Sub
		''' <summary>
		''' The hold point is the hand's X and Y at 3.5 m above the user's position. For a user at Z
		''' 10 it sits at Z 13.5.
		''' </summary>
		Private Sub PullGrabbedEntity()
			Dim handPos As Vector3 = getHandPos()
			handPos.Z = user.Position.Z + 2.0F
			Dim holdPos As Vector3 = handPos + Vector3.WorldUp * 1.5F
			Dim pullDir As Vector3 = Vector3.Normalize(holdPos - grabEntWithMindTarget.Position)
			mindStone.StartGlow()

			'fix player if in ragdoll
			If THelper.isPed(grabEntWithMindTarget) Then
				' A ped target is ragdolled again on every pass, so it stays limp while held.
				THelper.setPedToRagdoll(DirectCast(grabEntWithMindTarget, Ped), 1000, 1000, 0, True, True, False)
			End If

			'move to peace position
			If grabEntWithMindTarget.Position.DistanceTo(holdPos) < 2.0F OrElse grabEntWithMindTarget.IsTouching(user) OrElse user.IsTouching(grabEntWithMindTarget) Then
				' Within 2 m, or while the entity and user touch, the velocity equals the
				' remaining offset, so the entity settles at the hold point. The struggle
				' animation stops once, on the first such pass.
				grabEntWithMindTarget.Velocity = holdPos - grabEntWithMindTarget.Position
				If _animStopPending Then
					_animStopPending = False
					THelper.anim_stopPedAnim(user, TokenDecoder.GrabStruggleDict, TokenDecoder.GrabStruggleAnim, 2.0)
				End If
				If Not THelper.isPed(grabEntWithMindTarget) Then
					grabEntWithMindTarget.Alpha = 150
				End If
			Else
				' Further away, speed is five times the distance. At 6 m the entity is pulled at
				' 30.
				grabEntWithMindTarget.Velocity = pullDir * (grabEntWithMindTarget.Position.DistanceTo(holdPos) * 5.0F)
			End If
			' Collision between the entity and the user is turned off on every pass.
			' ReleaseGrabbedEntity turns it back on.
			THelper.setEntityNoCollisionEntity(grabEntWithMindTarget, user, True)
		End Sub

		''' <summary>
		''' Does nothing at step 0, so a second call has no effect. The step is cleared first.
		''' </summary>
		Private Sub ReleaseGrabbedEntity()
			If grabEntWithMind_step > 0 Then
				Dim lastGrabStep As Byte = grabEntWithMind_step
				grabEntWithMind_step = 0

				If _grabSound IsNot Nothing Then
					_grabSound.stopPlay(True)
					_grabSound = Nothing
				End If
				'stop anims

				THelper.anim_stopPedAnim(user, TokenDecoder.ReleaseDict1, TokenDecoder.ReleaseAnim1, 2.0)
				THelper.anim_stopPedAnim(user, TokenDecoder.ReleaseDict2, TokenDecoder.ReleaseAnim2, 2.0)
				THelper.anim_stopPedAnim(user, TokenDecoder.ReleaseDict3, TokenDecoder.ReleaseAnim3, 2.0)

				'reset ent
				If THelper.Exists(grabEntWithMindTarget) Then
					grabEntWithMindTarget.ResetAlpha()
					THelper.setEntityNoCollisionEntity(grabEntWithMindTarget, user, False)
					' An entity released before the throw is pushed at 3 toward the user's left. A
					' thrown entity keeps its flight velocity.
					If Not lastGrabStep >= 7 Then
						grabEntWithMindTarget.Velocity = Vector3.Normalize(user.GetOffsetInWorldCoords(Vector3.RelativeLeft) - user.Position) * 3.0F
					End If
				End If
				' The reference is cleared even when the entity no longer exists.
				grabEntWithMindTarget = Nothing
			End If

		End Sub

		''' <summary>
		''' A new grab is allowed only while no grab is running and liftThrown permits a pickup.
		''' </summary>
		Public Function canGrabEnt() As Boolean
			Return (liftThrown.canPickUpVehicle() AndAlso grabEntWithMind_step = 0)
		End Function
	End Class
End Class
