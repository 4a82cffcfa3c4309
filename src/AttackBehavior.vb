' Part of PortalScript that lets the player delete black holes and portals they are aiming at,
' hides entities by parking them out of sight, and spawns AI suit wearers. The two Process
' routines share an aim test and show an on-screen prompt; pressing the delete key while the
' prompt is up removes that effect. An AttackBehavior is built first, which creates its ped.
' startUp must run afterwards, once _vip or _primaryTarget is set for allies or enemies, to add
' the blip and pick a starting point.
Option Strict Off
Option Explicit On

#Region "Imports"

Imports System.Collections.Generic
Imports System.Windows.Forms
Imports System.Drawing
Imports GTA
Imports GTA.Math
Imports GTA.Native
Imports GTA.Math.Vector3
Imports System.Media
Imports NAudio
Imports System.Timers
Imports System.Runtime.CompilerServices

#End Region

Partial Public Class PortalScript
	Inherits GTA.Script

	Private Sub ProcessBlackHoles()
		Dim textColor As Color
		Dim camPos As Vector3 = THelper.getPlayerCamPos()
		Dim aimDir As Vector3 = GetAimDirection2()
		' Walking the list backwards lets RemoveAt(i) drop an item without shifting entries still
		' to be visited.
		For i As Integer = _playerEffects.blackHoles.Count - 1 To 0 Step -1
			Dim hole As Effects.TBlackHole = _playerEffects.blackHoles(i)
			' The aim ray is sampled at the hole's own distance from the camera, and the hole
			' counts as aimed at if it lies within max(1, size/2) of that point; a size of 4 gives
			' a radius of 2, and a size of 1 or less gives 1.
			If hole.pos.DistanceTo(camPos + aimDir * camPos.DistanceTo(hole.pos)) < System.Math.Max(1.0, hole.getSize() * 0.5) Then
				ControlSettings.DrawRect(0.93, 0.91, 0.18, 0.03, Color.Black)
				ControlSettings.DrawText(TokenDecoder.BlackHolePrefix & GetDeleteKeyLabel() & TokenDecoder.BlackHoleSuffix, 0.847, 0.9, textColor, False, True, 0.25, 0, True)
				If _deleteKey.justPressed() Then
					hole.remove()
					_playerEffects.blackHoles.RemoveAt(i)
				End If
			End If
		Next
	End Sub

	Private Sub ProcessPortals()
		Dim textColor As Color
		Dim camPos As Vector3 = THelper.getPlayerCamPos()
		Dim aimDir As Vector3 = GetAimDirection2()
		For i As Integer = _playerEffects.portalsList.Count - 1 To 0 Step -1
			Dim portal As Effects.TPortal = _playerEffects.portalsList(i)
			' A portal is aimed at if either its start or its destination lies within 1 unit of
			' the aim ray, using the same sampling as for black holes.
			If portal.destPos.DistanceTo(camPos + aimDir * camPos.DistanceTo(portal.destPos)) < 1.0F OrElse portal.iniPos.DistanceTo(camPos + aimDir * camPos.DistanceTo(portal.iniPos)) < 1.0F Then
				ControlSettings.DrawRect(0.93, 0.94, 0.18, 0.03, Color.Black)
				ControlSettings.DrawText(TokenDecoder.PortalPrefix & GetDeleteKeyLabel() & TokenDecoder.PortalSuffix, 0.847, 0.93, textColor, False, True, 0.25, 0, True)
				If _deleteKey.justPressed() Then
					portal.remove()
				End If
			End If
		Next
	End Sub

	Private Function HasWorldEffects() As Boolean
		' OrElse short-circuits, so _allEffects is read only when _playerEffects is Nothing.
		Return _playerEffects IsNot Nothing OrElse _allEffects.Count > 0
	End Function

	''' <summary>
	''' An entity's handle is added to the list at most once, peds are killed and their tasks
	''' cleared, and the entity is then hidden, frozen and moved to (0, 0, -100); any exception
	''' silently ends the sequence, keeping the steps already done.
	''' </summary>
	Private Shared Sub HideEntity(ByVal entity As Entity, ByRef entities As List(Of Entity))
		Try
			If Not THelper.entityListContains(entities, entity.Handle) Then
				entities.Add(entity)
			End If
			If THelper.isPed(entity) Then
				CType(entity, Ped).Kill()
				CType(entity, Ped).Task.ClearAllImmediately()
			End If
			entity.IsVisible = False
			entity.FreezePosition = True
			entity.Position = Vector3.WorldDown * 100.0F
		Catch ex As Exception
		End Try
	End Sub

	Partial Public Class AttackBehavior

		Public [thanosEnt] As Effects
		Dim _ped As Ped
		Public _isOk As Boolean
		Private _specialAttack As SpecialAttackType
		Public [type] As Allegiance
		Private _lastGroundTask As DateTime
		Private _lastBusyTime As DateTime
		Private _lastCheck As DateTime
		Private _primaryTarget As Entity
		Private _tempTarget As Entity
		Private _vip As Entity
		Private _inRange As Boolean
		Private _blip As Blip
		Private _nextUpdate As DateTime
		Private _isVipPlayer As Boolean
		Private _isPrimaryTargetPlayer As Boolean
		Private _isReady As Boolean
		Private _isHidden As Boolean
		Private _entryPhase As Byte
		Private _entryPhaseTime As DateTime
		Private _revivePending As Boolean
		Private _reviveCount As Integer
		Private _portalStep As Byte
		Private _portalStepTime As DateTime
		Private _targetPos As Vector3
		Private _portal As Effects.TPortal
		Private _lastHealth As Double
		Private _lastRevive As DateTime
		Private _wasMoving As Boolean
		Private _castCount As Integer
		Private _totalCasts As Integer
		Private _attackInterval As Integer
		Private _currentAttack As SpecialAttackType
		Private _excludedAttacks As List(Of SpecialAttackType)
		Private _pendingAttack As SpecialAttackType
		Private _chargeWindow As Integer
		Private _chargeStart As DateTime
		Private _jumpStep As Byte
		Private _jumpStepTime As DateTime
		Private _lastMove As DateTime
		Private _lastAttack As DateTime

		''' <summary>
		''' Spawns the wearer: a ped of the suit's model near the player, with the AI health of the
		''' suit and its own Effects. _isOk stays False when no ped could be made.
		''' </summary>
		Public Sub New(ByVal actor As ActorStats)
			_ped = World.CreatePed(actor.suit.GetModel(0), Game.Player.Character.Position.Around(20))
			_isOk = THelper.Exists(_ped)
			' On failure the constructor returns before thanosEnt and _excludedAttacks are
			' created, so both stay Nothing.
			If Not _isOk Then Return
			_ped.MaxHealth = actor.AI_maxHealth
			_ped.Health = actor.AI_maxHealth
			thanosEnt = New Effects(_ped, actor)
			thanosEnt.damageCoef = actor.AI_damageCauseCoef
			_excludedAttacks = New List(Of SpecialAttackType)
			' No attack is pending until UpdateAttack picks one, and it picks one only while ready.
			_pendingAttack = SpecialAttackType.none
			_isReady = True
		End Sub

		Public Sub [startUp]()
			Dim direction As Vector3
			Dim startingPos As Vector3
			THelper.disablePedAmbAnims(_ped)
			_blip = (_ped.AddBlip())
			' Killers only get a blip and keep their spawn point near the player.
			If (Me.[type] = Allegiance.killer) Then
				_blip.Name = TokenDecoder.KillerBlipName
				_blip.Color = BlipColor.Yellow
			Else
				Dim displacement As Double = 5

				_ped.Position = World.GetNextPositionOnStreet(_ped.Position)
				If (Me.[type] = Allegiance.Ally) Then
					_blip.Name = TokenDecoder.AllyBlipName
					_blip.Color = BlipColor.Blue

					' Allies are placed ahead of the VIP, using the camera direction when the VIP
					' is the player.
					If THelper.entityIs(_vip, Game.Player.Character) Then
						direction = GameplayCamera.Direction
					Else
						direction = THelper.RotationToDirection(Me._vip.Rotation)
					End If
					' Zeroing Z keeps the offset horizontal but shortens it when the camera is
					' pitched; looking 60° down, a unit direction of (0, 0.5, -0.87) becomes (0,
					' 0.5, 0), so the ally lands 2.5 units ahead rather than 5.
					direction.Z = 0
					startingPos = Me._vip.Position
					displacement = 5
				ElseIf (Me.[type] = Allegiance.enemy) Then
					_blip.Name = TokenDecoder.EnemyBlipName
					_blip.Color = BlipColor.Red

					' Enemies need _primaryTarget set before startUp; they are placed 100 units
					' ahead of it.
					direction = THelper.RotationToDirection(_primaryTarget.Rotation)
					direction.Z = 0
					startingPos = _primaryTarget.Position
					displacement = 100
				End If
				' For any other allegiance, direction and startingPos stay zero vectors, giving
				' (0, 0, 0.2).
				startingPos += direction * CSng(displacement) + Vector3.WorldUp * 0.2F
				Dim finalPos As Vector3 = THelper.getNextPositionOnStreet(startingPos, THelper.streetType.any, 0, 0)
				' The point is snapped to a street only when one lies within 50 units; otherwise
				' the raw offset point is kept.
				If (finalPos.DistanceTo(startingPos) < 50) Then
					startingPos = finalPos + Vector3.WorldUp * 1
				End If

				If (Me.[type] = Allegiance.enemy) Then
					' Example: a target at the origin facing +Y with no street nearby gives (0,
					' 100, 0.2), which is raised to (0, 100, 100.2) here and handed on at (0, 100,
					' 100.7).
					startingPos += Vector3.WorldUp * 100
				End If

				Me.QueueMoveTarget(startingPos + Vector3.WorldUp * 0.5F)

				If (Me.[type] = Allegiance.enemy) Then
					' Only enemies start in phase 1 with an entry phase timestamp.
					Me._entryPhase = 1
					Me._entryPhaseTime = Now
				End If
			End If

		End Sub

	End Class

End Class
