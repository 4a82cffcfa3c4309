' Throws the user's nearby surroundings away in a blast and opens portals. LaunchNearbyEntities
' first calls EnsureProtectedVehicle to get a hidden, damage-proofed helper vehicle attached above
' the user and listed in protectedEntities. It then detaches that vehicle and fires it off, and
' pushes and damages every valid entity lying roughly in front of the user. IsValidTarget uses
' IsProtectedEntity so the helper and other listed entities are never hit;
' CleanupProtectedEntities prunes that shared list. createPortal records the portal geometry and
' sets _stage to 1, which blocks further portals until _stage returns to 0.
Imports GTA
Imports GTA.Math
Imports GTA.Native

Partial Public Class PortalScript
	Inherits GTA.Script

	Partial Public Class Effects


		'***KILLS
		Private Sub LaunchNearbyEntities()
			playSoundFromEntity(-1, PULE, user, "")
			playSoundFromEntity(-1, VAP_EXIT_DRONE, user, VAP_SRC)
			' Only the player's camera shakes, not that of an AI wearer.
			If (bPlayer) Then
				GameplayCamera.Shake(CameraShake.MediumExplosion, 0.1F)
			End If
			If EnsureProtectedVehicle() Then
				' The helper is moved to _aimOffset on the user and held for one frame, so it
				' starts from there once detached.
				attachEntToEnt(_spawnedVehicle, user, 0, 0, _aimOffset, Vector3.Zero, False, False, False, False, True)
				Script.Wait(0)
				_spawnedVehicle.IsVisible = False
				_spawnedVehicle.Detach()
				_spawnedVehicle.FreezePosition = False
				[Function].Call(CType(&HA53ED5520C07654AUL, Hash), _spawnedVehicle, user, True)
				[Function].Call(CType(&H7F0DD2EBBB651AFFUL, Hash), _spawnedVehicle)
				Script.Wait(0)
				Dim myDroneRot = user.Rotation
				myDroneRot.Y = 180
				myDroneRot.Z = myDroneRot.Z - 15
				myDroneRot.X = 20
				_spawnedVehicle.Rotation = myDroneRot
				' The same native with the same value is applied in EnsureProtectedVehicle; it is
				' reapplied here after the detach.
				[Function].Call(CType(&HE46A3FCBDE2A1B1UL, Hash), _spawnedVehicle, 1000.0)
				Dim launchDir As Vector3 = Vector3.WorldDown
				' Without a locked target, the helper is shot straight down at 100 units per
				' second.
				If Exists(_lockedTarget) Then launchDir = Vector3.Normalize(_lockedTarget.Position - _spawnedVehicle.Position)
				_spawnedVehicle.Velocity = launchDir * 100
				_spawnedVehicle.Alpha = 10
				_spawnedVehicle.IsVisible = False
			End If
			' The search sphere has a radius of 6 and is centred 2.9 m in front of the user, so it
			' also reaches a little behind them.
			Dim nearbyEntities = World.GetNearbyEntities(user.GetOffsetInWorldCoords(Vector3.RelativeFront * 2.9), 6)
			For i As Integer = 0 To nearbyEntities.Length - 1
				Dim thisEnt As Entity = nearbyEntities(i)
				Try
					If IsValidTarget(thisEnt) Then
						Dim attachedTo = thisEnt.GetEntityAttachedTo()
						' An entity carried by a ped is skipped; a ped sitting in a vehicle is
						' replaced by that vehicle, so the vehicle takes the hit.
						If Exists(attachedTo) AndAlso attachedTo.Model.IsPed Then
							Continue For
						End If
						Dim tgtToShoot = thisEnt
						If (isPed(thisEnt) AndAlso Exists(DirectCast(thisEnt, Ped).CurrentVehicle)) Then
							tgtToShoot = DirectCast(thisEnt, Ped).CurrentVehicle
						End If
						Dim tgtPos = tgtToShoot.Position
						Dim distanceToThis = tgtPos.DistanceTo(user.Position)
						Dim facingDir As Vector3 = RotationToDirection(user.Rotation)
						Dim aheadPoint As Vector3 = user.Position + facingDir * distanceToThis
						' Keeps targets near the user's facing line. Example: at 10 m, the point
						' 10 m straight ahead must lie within 5 m of the target, which allows
						' about 29 degrees off-axis.
						If aheadPoint.DistanceTo(tgtToShoot.Position) < (distanceToThis * 0.5) Then
							If isPed(tgtToShoot) Then
								If tgtToShoot.IsAttached() Then tgtToShoot.Detach()
								setPedToRagdoll(DirectCast(tgtToShoot, Ped), 1000, 1000, 0, True, True, False)
								' Random.Next's upper bound is exclusive, so the base damage is
								' 100 to 199, scaled by the suit's take coefficient (1 with no
								' suit).
								ShootPed(DirectCast(tgtToShoot, Ped), _random.Next(100, 200) * targetDamCoef(tgtToShoot))
							ElseIf isObject(tgtToShoot) Then
								tgtToShoot.Detach()
							End If
							If isVehicle(tgtToShoot) Then
								' Each of the eight door slots breaks with a 50% chance; the Try
								' skips doors the vehicle cannot break.
								For door As Short = 0 To 7
									Try
										If _random.NextDouble() < 0.5 Then
											DirectCast(tgtToShoot, Vehicle).BreakDoor(CType(door, VehicleDoor))
										End If
									Catch
									End Try
								Next
								' The helper's position is turned into the target's local space
								' before it is passed to the native.
								Dim offsetLocation = tgtToShoot.GetOffsetFromWorldCoords(_spawnedVehicle.Position)
								[Function].Call(CType(&HA1DD317EA8FD4F29UL, Hash), tgtToShoot, offsetLocation.X, offsetLocation.Y, offsetLocation.Z, 1000.0, 1000.0, 1)
							End If
							' Velocity and force both follow _aimDirection, so every hit entity is
							' thrown the same way regardless of where it stood.
							tgtToShoot.Velocity = _aimDirection * 20
							tgtToShoot.ApplyForce(_aimDirection * 20)
						End If
					End If
				Catch
				End Try
			Next
		End Sub
		''' <summary>
		''' Creates the helper only once and reuses it afterwards. Returns False only if creation
		''' failed, so the caller skips the launch.
		''' </summary>
		Private Function EnsureProtectedVehicle() As Boolean
			If Not Exists(_spawnedVehicle) Then
				Dim dModel = New Model(VIRGO)
				dModel.Request()
				' Lets the model request progress for a frame before the vehicle is spawned.
				Script.Wait(0)
				_spawnedVehicle = World.CreateVehicle(dModel, getCreationPos(15, 15, True))
				Script.Wait(0)
			End If
			If Exists(_spawnedVehicle) Then
				_spawnedVehicle.IsVisible = False
				' Parks the helper 4 m above, 3.5 m in front of and 0.2 m left of the user between
				' uses.
				attachEntToEnt(_spawnedVehicle, user, 0, 0, Vector3.WorldUp * 4 + Vector3.RelativeFront * 3.5 + Vector3.RelativeLeft * (0.2), Vector3.Zero, False, False, False, False, True)
				[Function].Call(CType(&HE46A3FCBDE2A1B1UL, Hash), _spawnedVehicle, 1000.0)
				setEntityProofs(_spawnedVehicle, True, True, True, True, True, True, False, False)
				[Function].Call(CType(&H4C7028F78FFD3681UL, Hash), _spawnedVehicle, False)
				' Checks first, so the list never holds the helper twice.
				If Not IsProtectedEntity(_spawnedVehicle) Then protectedEntities.Add(_spawnedVehicle)
				Return True
			End If
			Return False
		End Function

		Private Function IsProtectedEntity(ent As Entity) As Boolean
			For Each thisEnt As Entity In protectedEntities
				Try
					' Entries are matched by handle; entries that are gone or that throw during
					' the check are skipped.
					If Exists(thisEnt) AndAlso thisEnt.Handle = ent.Handle Then Return True
				Catch
				End Try
			Next
			Return False
		End Function

		Private Sub CleanupProtectedEntities()
			' Walks backwards so RemoveAt does not shift entries that have not been visited yet.
			' Any entry that no longer exists, or whose check throws, is removed.
			For count = protectedEntities.Count - 1 To 0 Step -1
				Try
					If Not Exists(protectedEntities(count)) Then
						Throw New Exception("dEmngXVervd24dEmngXVervd2Fcjk7RKcSfXCi5g1dCHYSS65xAAg1dCHYSS65xA")
					End If
				Catch ex As Exception
					protectedEntities.RemoveAt(count)
				End Try
			Next
		End Sub

		Private Function IsValidTarget(target As Entity) As Boolean
			' Rejects the user, anything attached to or carrying the user, invisible non-peds and
			' protected entities.
			Return Exists(target) AndAlso (Not entityIs(target, user)) AndAlso (Not target.IsAttachedTo(user)) AndAlso
			(Not user.IsAttachedTo(target)) AndAlso (target.IsVisible OrElse isPed(target)) AndAlso
			Not IsProtectedEntity(target)
		End Function

		''' <summary>
		''' How much of a hit the target takes: the damage-take coefficient of the suit it wears (the
		''' AI value for a wearer other than the player), or 1 for anyone without a suit.
		''' </summary>
		Private Function targetDamCoef(target As Entity) As Double
			For Each wearer As Effects In PortalScript._allEffects
				If Exists(wearer.user) AndAlso entityIs(wearer.user, target) Then
					If wearer.bPlayer Then Return wearer.suit.damageTakeCoef
					Return wearer.suit.AI_damageTakeCoef
				End If
			Next
			Return 1
		End Function

		Private Function HasClearPathTo(maxDistToTarget As Double, target As Entity) As Boolean
			' Returns True only if the target is farther than maxDistToTarget, neither touches the
			' other, and a ray of that length toward the target does not hit it.
			If user.Position.DistanceTo(target.Position) > maxDistToTarget Then
				If user.IsTouching(target) OrElse target.IsTouching(user) Then Return False
				' The ray starts 0.3 m above the user's position and ignores the user.
				Dim groundTest As RaycastResult = World.Raycast(user.Position + Vector3.WorldUp * 0.3, user.Position + Vector3.Normalize(target.Position - user.Position) * maxDistToTarget, IntersectOptions.Everything, user)
				If groundTest.DitHitEntity AndAlso entityIs(groundTest.HitEntity, target) Then Return False
				Return True
			End If
			Return False
		End Function

		Public Function createPortal(pPos As Vector3, pDir As Vector3, pInstantCreate As Boolean, Optional pIniPos As Vector3 = Nothing, Optional pSizeCoef As Double = 1) As TPortal
			' Returns Nothing while a portal is in progress (_stage above 0).
			If _stage > 0 Then Return Nothing
			If checkPTFXPropAux() Then
				_instantPortal = pInstantCreate
				Dim wallAhead = World.Raycast(user.Position, user.GetOffsetInWorldCoords(Vector3.RelativeFront * 3), IntersectOptions.Map, user)
				If wallAhead.DitHitAnything Then pointUserToCoord(pPos)
				Dim iniPos = user.GetOffsetInWorldCoords(Vector3.RelativeFront * 3) + Vector3.WorldDown * 0.4

				' Vector3's Nothing is the zero vector, so passing a zero pIniPos counts as
				' passing none.
				If pIniPos <> Nothing Then
					iniPos = pIniPos
				Else
					Dim fixIniPos = getGroundPos(iniPos + Vector3.WorldUp * 2)
					' Raises a spot lying less than 1 m above the ground to 1 m above it. Example:
					' iniPos Z 10.2 over ground 9.8 becomes 10.8.
					If iniPos.Z - fixIniPos.Z < 1 Then iniPos = fixIniPos + Vector3.WorldUp
					' In instant mode, the computed spot is replaced by one 5 m along the user's
					' direction of travel.
					If _instantPortal Then iniPos = user.Position + Vector3.Normalize(user.Velocity) * 5
				End If
				_portalIniPos = iniPos
				' Points from the portal back toward the user.
				_portalFacing = Vector3.Normalize(user.Position - iniPos)
				_portalDestPos = pPos
				_portalDestDir = pDir
				_currentPortal = New TPortal(_portalIniPos, _portalDestPos, _portalDestDir, _portalFacing, Me, pSizeCoef)
				portalsList.Add(_currentPortal)
				' Once the list holds more than _maxPortals portals, the oldest one is removed.
				If portalsList.Count > _maxPortals Then portalsList(0).remove()
				_currentPortal.bInstantMode = _instantPortal
				spaceStone.StartGlow()
				_stage = 1
				Return _currentPortal
			End If
			Return Nothing
		End Function
	End Class
End Class
