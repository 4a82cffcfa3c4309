' Turns a victim ped or vehicle into stone pieces and later removes it. The two attach helpers
' each pick a random prop model, create the prop, wait one frame, attach it to the victim with a
' random tilt, start a particle effect on it and record it in _attachedProps. While the effect is
' active and has not exploded, tick keeps a ped frozen in its pose or ragdolled and hides the
' victim. After a time limit, tick either calls explode for a ped or, for a vehicle, releases the
' victim and hands its velocity to the props. explode runs once: it deletes the props, then kills
' the player or hides any other victim.
#Region "Imports"

Imports System.Drawing
Imports System.Windows.Forms
Imports GTA
Imports GTA.Math
Imports GTA.Native

#End Region

Partial Public Class PortalScript
    Inherits Script

    Partial Public Class Effects
        Partial Public Class TStonePed

            ''' <summary>
            ''' Holds the clip set, clip name and start time that tick passes to anim_playPedAnim;
            ''' tick then sets the clip's speed to zero so the ped holds that pose.
            ''' </summary>
            Private Class AnimInfo
                Public animSet As String
                Public anim As String
                Public animTime As Double

                Public Sub New(pAnimSet As String, pAnim As String, pAnimTime As Double)
                    animSet = pAnimSet
                    anim = pAnim
                    animTime = pAnimTime
                End Sub
            End Class

            ''' <summary>
            ''' Pairs a model with a fromWater flag.
            ''' </summary>
            Private Class SpawnModelInfo
                Public fromWater As Boolean

                Public mModel As Model
            End Class

            ''' <summary>
            ''' The victim must be a Ped; otherwise the DirectCast throws before any prop is created
            ''' and the empty Catch leaves nothing attached. An empty _stonePedPropModels list makes
            ''' Random.Next(0, 0) return 0, so the indexing throws and is swallowed the same way.
            ''' </summary>
            Private Sub AttachPropToBone(bone As Bone, Optional offset As Vector3 = Nothing)
                Try
                    Dim propModel As Model = PortalScript._stonePedPropModels(PortalScript._random.Next(0, PortalScript._stonePedPropModels.Count))
                    Dim ped As Ped = DirectCast(victim, Ped)
                    propModel.Request()
                    Dim prop As Prop = World.CreateProp(propModel, THelper.getCreationPos(15.0, 15.0, True), False, False)
                    ' Yields one frame after creating the prop and before THelper.Exists checks
                    ' it.
                    Script.Wait(0)
                    Dim maxRotation As Byte
                    If THelper.Exists(prop) Then
                        maxRotation = 35
                        ' Random.Next has an exclusive upper bound, so with maxRotation 35 each
                        ' axis gets a tilt from 0 to 34 degrees.
                        prop.AttachTo(ped, ped.GetBoneIndex(bone), offset, New Vector3(PortalScript._random.Next(0, maxRotation), PortalScript._random.Next(0, maxRotation), PortalScript._random.Next(0, maxRotation)))
                        If THelper.checkPTFXPropAux() Then
                            THelper.ptfx_triggerOnEntity(THelper.ptfxPropAux, TokenDecoder.BonePropFxAsset, TokenDecoder.BonePropFxName, THelper.ptfxPropAuxGetOffset(prop.Position), New Vector3(0, 0, 0), 1.0, 1.0)
                        End If
                        ' Only props that passed the existence check are tracked; both tick and
                        ' explode walk this list.
                        _attachedProps.Add(prop)
                    End If
                Catch ex As Exception
                End Try
            End Sub

            ''' <summary>
            ''' Vehicle counterpart of AttachPropToBone: the victim must be a Vehicle, and a model
            ''' passed in replaces the random pick from _stoneVehiclePropModels.
            ''' </summary>
            Private Sub SpawnAttachedProp(boneName As String, Optional offset As Vector3 = Nothing, Optional model As Model = Nothing)
                Try
                    Dim propModel As Model = PortalScript._stoneVehiclePropModels(PortalScript._random.Next(0, PortalScript._stoneVehiclePropModels.Count))
                    Dim prop As Prop
                    Dim veh As Vehicle = DirectCast(victim, Vehicle)
                    Dim maxRotation As Byte
                    If model <> Nothing Then propModel = model
                    propModel.Request()
                    prop = World.CreateProp(propModel, THelper.getCreationPos(15.0, 15.0, True), False, False)
                    Script.Wait(0)
                    If THelper.Exists(prop) Then
                        maxRotation = 35
                        ' An empty boneName attaches at bone index 0 instead of looking a bone up
                        ' by name.
                        If boneName = "" Then
                            THelper.attachEntToEnt(prop, veh, 0, 0, offset, New Vector3(PortalScript._random.Next(0, maxRotation), PortalScript._random.Next(0, maxRotation), PortalScript._random.Next(0, maxRotation)), True, True, True, True, True)
                        Else
                            THelper.attachEntToEnt(prop, veh, 0, veh.GetBoneIndex(boneName), offset, New Vector3(PortalScript._random.Next(0, maxRotation), PortalScript._random.Next(0, maxRotation), PortalScript._random.Next(0, maxRotation)), True, True, True, True, True)
                        End If
                        If THelper.checkPTFXPropAux() Then
                            THelper.ptfx_triggerOnEntity(THelper.ptfxPropAux, TokenDecoder.VehiclePropFxAsset, TokenDecoder.VehiclePropFxName, THelper.ptfxPropAuxGetOffset(prop.Position), New Vector3(0, 0, 0), 3.0, 1.0)
                        End If
                        ' Unlike the ped props, these props get collision turned on.
                        THelper.setCollision(prop, True, True)
                        _attachedProps.Add(prop)
                    End If
                Catch ex As Exception
                End Try
            End Sub

            Public Sub tick()
                Dim elapsed As Double
                Dim velocity As Vector3
                ' Does nothing once explode has set bExploded, so the props are not touched after
                ' they are deleted.
                If bIsStone AndAlso Not bExploded Then
                    If THelper.Exists(victim) Then
                        If _isPed Then
                            ' With no pose to hold, weapons are stripped from any ped but the
                            ' player, and the ragdoll is requested again on every tick.
                            If _animInfo Is Nothing Then
                                If Not THelper.entityIs(victim, Game.Player.Character) Then DirectCast(victim, Ped).Weapons.RemoveAll()
                                THelper.setPedToRagdoll(DirectCast(victim, Ped), 1000, 1000, 0, True, True, False)
                            Else
                                ' A posed ped that has fallen into ragdoll returns before
                                ' _lastUpdate is refreshed. So if it was last posed at time t and
                                ' is still loose after t plus 1000 ms, the next tick explodes it.
                                If DirectCast(victim, Ped).IsRagdoll AndAlso Not victim.IsAttached() Then
                                    If Now.Subtract(_lastUpdate).TotalMilliseconds > 1000 Then explode()
                                    Return
                                End If
                                _lastUpdate = Now
                                If Not THelper.anim_isPlayingPedAnim(victim, _animInfo.animSet, _animInfo.anim, 1.0) Then
                                    THelper.disablePedAmbAnims(DirectCast(victim, Ped))
                                    THelper.anim_playPedAnim(DirectCast(victim, Ped), _animInfo.animSet, _animInfo.anim, 8.0, THelper.animFlags.unk2_air, False, 1.0, _animInfo.animTime, True)
                                Else
                                    ' Once the clip is playing, its speed is set to zero so the
                                    ' body stays frozen like a statue.
                                    THelper.anim_setAnimSpeed(victim, _animInfo.animSet, _animInfo.anim, 0.0)
                                End If
                            End If
                        End If
                        ' The victim is hidden and only the attached props show.
                        If victim.IsVisible Then victim.IsVisible = False
                        elapsed = Now.Subtract(_lastStoneTime).TotalMilliseconds
                        If _isPed Then
                            If elapsed > 1000 Then
                                ' One second after _lastStoneTime, the player always explodes. Any
                                ' other ped explodes only while its health is above
                                ' _healthThreshold, so a weaker ped keeps its stone form.
                                If THelper.entityIs(victim, Game.Player.Character) OrElse victim.Health > _healthThreshold Then
                                    explode()
                                    Return
                                End If
                            End If
                        ElseIf _isVehicle Then
                            ' After 200 ms the vehicle's velocity is captured first, and only then
                            ' is victim cleared and each prop given that velocity, so the pieces
                            ' carry on moving the way the vehicle was moving.
                            If elapsed > 200 Then
                                velocity = victim.Velocity
                                victim = Nothing
                                For Each prop As Prop In _attachedProps
                                    Try
                                        prop.Velocity = velocity
                                    Catch ex As Exception
                                    End Try
                                Next
                            End If
                        End If
                    End If
                    ' Runs on every active tick, even after a vehicle victim is cleared: each prop
                    ' is made visible and pushed down with a force of 0.2.
                    For Each prop As Prop In _attachedProps
                        Try
                            If Not prop.IsVisible Then prop.IsVisible = True
                            prop.ApplyForce(Vector3.WorldDown * 0.2F)
                        Catch ex As Exception
                        End Try
                    Next
                End If
            End Sub

            ''' <summary>
            ''' The end of every mode: the stone pieces are deleted and the victim goes, hidden
            ''' through the attacker's tracked list, or, for the player, shown again and killed.
            ''' Runs once; bExploded tells the list to drop this entry.
            ''' </summary>
            Public Sub explode()
                ' The flag makes a second call do nothing, so the props are deleted and the victim
                ' handled only once.
                If Not bExploded Then
                    bExploded = True
                    For Each prop As Prop In _attachedProps
                        Try
                            prop.Delete()
                        Catch ex As Exception
                        End Try
                    Next
                    ' Clearing the list means the deleted props are not visited again.
                    _attachedProps.Clear()
                    If THelper.Exists(victim) Then
                        If THelper.entityIs(victim, Game.Player.Character) Then
                            ' tick hid the victim, so the player is shown again before being
                            ' killed.
                            victim.IsVisible = True
                            DirectCast(victim, Ped).Kill()
                        Else
                            PortalScript.HideEntity(victim, _script._hiddenEntities)
                        End If
                    End If
                End If
            End Sub
        End Class

        Partial Private Class PedAgent
            Public Ped As GTA.Ped
            Private _stateStartTime As DateTime
            ''' <summary>
            ''' The time in milliseconds that the ped stays in its current state, counted from
            ''' _stateStartTime.
            ''' </summary>
            Private _stateTimeoutMs As Integer
            Public bDone As Boolean
            Private _host As Effects
            ''' <summary>
            ''' The agent's current state number; the constructor starts it at 1.
            ''' </summary>
            Private _state As Byte
            Private _lastFxTime As DateTime
            Private _fallHeight As Double
            Private _animName As String
            Private _animDict As String
            Private _animStartTime As Double
            Private _animPhase As Double

            ''' <summary>
            ''' Starts pPed at state 1 (held in the arrest idle). Each ped is held for its own 1 to 3
            ''' seconds, so the snap takes them one after another before the bystanders flee. No
            ''' name exists for the death clip of state 2, so it is left unset and the ped goes on to
            ''' the ragdoll when state 2 gives up on it.
            ''' </summary>
            Public Sub New(pPed As GTA.Ped, pHost As Effects)
                Ped = pPed
                _host = pHost
                _state = 1
                _stateStartTime = Now
                ' Random.Next(1000, 3000) gives a hold of 1000 to 2999 ms, so peds leave state 1
                ' at different moments.
                _stateTimeoutMs = PortalScript._random.Next(1000, 3000)
                _animPhase = 1
            End Sub
        End Class
    End Class
End Class
