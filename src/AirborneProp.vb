' Tracks one prop thrown through the air, with its particle trail, sound and map blip. The
' constructor stores the target and a normalized flight direction and marks the trail as pending.
' startFX later lights the trail and clears that flag. remove uses the flag to decide whether
' effects need stopping, then drops the blip and unregisters the prop from the shared Effects
' handle set. A small nested class pairs an entity with its current pull value.
Imports GTA
Imports GTA.Math
Imports GTA.Native

Partial Public Class PortalScript
    Inherits Script

Partial Public Class Effects

	Partial Public Class TBlackHole
#Region "Nested Types"
		Private Class EntityForce
			Public ent As Entity
			Public gForce As Double

			''' <summary>Starts at 1, the pull of an entity met for the first time.</summary>
			Public Sub New(pEnt As Entity)
				ent = pEnt
				gForce = 1
			End Sub
		End Class
#End Region
	End Class

	Partial Friend Class AirborneProp
		Public obj As Prop
		Private PhaseStartTime As DateTime
		Private HasDetonated As Boolean
		Private MoveDirection As Vector3
		Private MainEffectHandle As Integer
		Private SecondaryEffectHandle As Integer
		Private FrontEffectHandle As Integer
		Private RearEffectHandle As Integer
		Private TargetPoint As Vector3
		Private SoundHandle As Integer
		Private Marker As Blip
		Private EffectScale As Double
		Public maxSpeed As Double
		Private SteerTarget As Entity
		Private Sound As THelper.T3DSoundPlayer
		Private AbortOnFailure As Boolean
		Public thanosEnt As Effects
		Private FxPending As Boolean
		Private CurrentSpeed As Double
		Private StartTime As DateTime
		Private TargetHeight As Double
		Private SpinStep As Double
		Private TargetDirZ As Double
		Private DetonateStarted As Boolean

		''' <summary>
		''' Throws pObj at pTargetPos, steering after pTarget while it exists; the caller sets
		''' thanosEnt. It flies straight (no hover pull) at up to 250, the speed its spawn allows, and
		''' lights its trail 300 ms after this.
		''' </summary>
		Public Sub New(pObj As Prop, pTargetPos As Vector3, pTarget As Entity)
			' MoveDirection points from the prop's spawn position to pTargetPos, and with the
			' defaults below EffectScale 2 yields trail scale 1 in startFX.
			obj = pObj
			TargetPoint = pTargetPos
			SteerTarget = pTarget
			MoveDirection = Vector3.Normalize(pTargetPos - pObj.Position)
			TargetDirZ = -666
			maxSpeed = 250
			EffectScale = 2
			FxPending = True
			PhaseStartTime = Now
			LastDryTime = Now
		End Sub

#Region "Methods"
		''' <summary>
		''' Unlike remove, which calls ptfx_stop, this calls ptfx_remove. The extra handles are
		''' touched only for props whose model hash is in the preloaded set, the same test remove
		''' uses.
		''' </summary>
		Public Sub removeFX()
			THelper.ptfx_remove(MainEffectHandle, False)
			If Effects._preloadedModelHashes.Contains(obj.Model.Hash) Then _
				THelper.ptfx_remove(SecondaryEffectHandle, False)
			If Effects._preloadedModelHashes.Contains(obj.Model.Hash) Then
				THelper.ptfx_remove(FrontEffectHandle, False)
				THelper.ptfx_remove(RearEffectHandle, False)
			End If
		End Sub


		Public Sub remove()
			' Any exception is swallowed, so remove never throws, but the steps after a failing
			' one are skipped.
			Try
                'Remove sound..
                StopSound()

                ' Before startFX runs, the effect handles were never assigned, so stopping them is
                ' skipped.
                If Not FxPending Then
                    'Stop existing FX..
                    THelper.ptfx_stop(MainEffectHandle)
                    If Effects._preloadedModelHashes.Contains(obj.Model.Hash) Then _
                        THelper.ptfx_stop(SecondaryEffectHandle)
                    If Effects._preloadedModelHashes.Contains(obj.Model.Hash) Then
                        THelper.ptfx_stop(FrontEffectHandle)
                        THelper.ptfx_stop(RearEffectHandle)
                    End If
                End If

                'Remove blip if exists
				If (THelper.blipExists(Marker)) Then _
					Marker.Remove()

				'Entity Exists?..
				If THelper.Exists(obj) Then
					' Dropping the handle from the shared Effects._effectHandles set stops other
					' code from treating this prop as tracked. The Contains check avoids removing
					' an absent handle.
					If (Effects._effectHandles.Contains(obj.Handle)) Then _
						Effects._effectHandles.Remove(obj.Handle)
					THelper.MarkAsNoLongerNeeded(obj, 15000)
				End If
			Catch : End Try
		End Sub


		Public Sub startFX()
			FxPending = False
			' The model-hash test picks the trail. Other props get one effect 3.5 units behind
			' them; preloaded models get a different effect 2 units above. Both use half of
			' EffectScale, and only MainEffectHandle is assigned here.
			If Effects._preloadedModelHashes.Contains(obj.Model.Hash) = False Then _
				MainEffectHandle = THelper.ptfx_startOnEntity(obj, TokenDecoder.PYGELCfcoBVs3j0bauAcPcmuX4fLRGvbmP8LDR5fLRGvbmP8LDRAZpRa1OJcMwaA, TokenDecoder.e8ahVc8dlXZM4e8ahVc8dlXZM4We40cOsRx6705Rak5TziRdhtvARak5TziRdhtA, Vector3.RelativeBack * 3.5F, New Vector3(0.0, 0.0, 0.0), EffectScale * 0.5F, 1.0, False)
            If Effects._preloadedModelHashes.Contains(obj.Model.Hash) Then _
				MainEffectHandle = THelper.ptfx_startOnEntity(obj, TokenDecoder.nSFSQnZdRHUa5qNt7xNjeLrlU4qNt7xNjeLrlU54FPU79NSYTo6A8BvZONCSw1PA, TokenDecoder.ki, Vector3.RelativeTop * 2.0F, New Vector3(0.0, 0.0, 0.0), EffectScale * 0.5F, 1.0, False)
		End Sub
#End Region
	End Class

End Class
End Class
