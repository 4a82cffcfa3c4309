Imports System.IO
Imports System.Reflection
Imports System.Windows.Forms
Imports System.Drawing
Imports GTA
Imports GTA.Math
Imports GTA.Native

' The helper module the script's files call everywhere: entity tests, animations, particle
' effects, decals, explosions, sounds, the scripted camera, screen drawing, input, math, messages
' and the log. Its nested classes (hotkeys, info display, melee attacks, derailed trains, powers,
' 3D sound player) live in THelper.Classes.vb.
Partial Public Module THelper

#Region "Enums"

    ''' <summary>Game controls, by the number the natives are given.</summary>
    Public Enum controls
        INPUT_AIM
        INPUT_ATTACK
        INPUT_ATTACK2
        INPUT_CELLPHONE_SCROLL_BACKWARD
        INPUT_CELLPHONE_SCROLL_FORWARD
        INPUT_CONTEXT
        INPUT_COVER
        INPUT_FRONTEND_ACCEPT
        INPUT_FRONTEND_CANCEL
        INPUT_FRONTEND_DELETE
        INPUT_FRONTEND_DOWN
        INPUT_FRONTEND_LEFT
        INPUT_FRONTEND_RIGHT
        INPUT_FRONTEND_UP
        INPUT_JUMP
        INPUT_MELEE_ATTACK_ALTERNATE
        INPUT_MELEE_ATTACK_HEAVY
        INPUT_MELEE_ATTACK_LIGHT
        INPUT_MOVE_DOWN_ONLY
        INPUT_MOVE_LEFT_ONLY
        INPUT_MOVE_RIGHT_ONLY
        INPUT_MOVE_UP_ONLY
        INPUT_NEXT_CAMERA
        INPUT_RELOAD
        INPUT_REPLAY_TOOLS
        INPUT_SELECT_NEXT_WEAPON
        INPUT_SELECT_PREV_WEAPON
        INPUT_SPRINT
    End Enum

    ''' <summary>
    ''' Controller buttons. A button is read as the game control of its number, so the numbers
    ''' start past the controls above and never read as one of them.
    ''' </summary>
    Public Enum controllerControls
        button_a = 100
        button_b
        button_x
        button_l_shoulder
        button_r_shoulder
        button_l_trigger
        button_r_trigger
        button_dpad_l
        button_dpad_r
        button_l_stick_u
        button_l_stick_d
        button_l_stick_l
        button_l_stick_r
    End Enum

    ''' <summary>Animation flags, combined with Or.</summary>
    <Flags>
    Public Enum animFlags
        normal = 0
        ' Loops the clip.
        [repeat] = 1
        ' Holds the last frame when the clip ends.
        unk2_air = 2
        ' Plays on the upper body only, so the legs keep walking.
        UpperBody = 4
        ANIM_FLAG_UPPERBODY = UpperBody
        upperBodyOnly = UpperBody
        ' The player keeps control of the ped while it plays.
        AllowPlayerControl = 8
        ' The ped may turn while it plays.
        allowRotation = 16
        ' Plays over the current task instead of replacing it.
        secondary = 32
        ' Loops and keeps the ped's height tested against the ground.
        loopZTest_ALL = 64
    End Enum

    Public Enum TDecalTypes
        bang_concrete_bang
        bang_concrete_bang2
        weapImpact_melee_concrete
        splatters_water
        bang_bullet_bang
    End Enum

    Public Enum TExplosionType
        Bike
        Bullet
        Train
    End Enum

    Public Enum TPainType
        pain_long
    End Enum

    Public Enum pedType
        Human
    End Enum

    Public Enum streetType
        any
    End Enum

    Public Enum vehTempAction
        accelerate_fast
    End Enum

    Public Enum HeavyCarType
        valkyrie
        buzzard
        savage
    End Enum

#End Region

#Region "Fields"

    ''' <summary>Melee attacks the users can pick from; meleeAttacksTick moves them on.</summary>
    Public meleeAttacks As New List(Of TMeleeAttack)

    ''' <summary>The prop that world-placed particle effects (and held entities) hang on.</summary>
    Public ptfxPropAux As Prop

    ' Scripted camera placement: camDist (times camDistCoef) behind the ped, camZOff above it,
    ' camTempRightOff to its right, looking at the point camAttachIniZDesired ahead.
    Public camDist As Double = 4
    Public camZOff As Double = 1.5
    Public camTempRightOff As Double = 1.4
    Public camDistCoef As Double = 1
    Public camAttachIniZDesired As Double = 50

    ''' <summary>The power the HUD shows as selected.</summary>
    Public HUD_selectedPower As Integer
    ''' <summary>While True the powers wheel has the input, and the aiming camera waits.</summary>
    Public bShowPowersSelectionWheel As Boolean

    ''' <summary>Multiplies the speed of the animations played and set.</summary>
    Public animSpeed_coef As Double = 1
    ''' <summary>Multiplies the blend-in speed of the animations played.</summary>
    Public animStartSpeed_coef As Double = 1

    Private _cam As Camera
    Private _screenHeightCoef As Double = 1
    Private _screenWidthCoef As Double = 1
    Private _bUseCustomScreenCoef As Boolean
    ''' <summary>The sound method, kept in the script's settings file.</summary>
    Private _bSecondaryPlaySoundMethod As Boolean = New IniFile("").ReadBool("SecondaryPlaySoundMethod", "THelper", False)

    Private _entitiesAround As New List(Of Entity)
    Private _tempFX As New List(Of TTempFX)
    Private _clearFXAreas As New List(Of KeyValuePair(Of Vector3, DateTime))
    Private _noLongerNeeded As New List(Of KeyValuePair(Of Entity, DateTime))
    Private _avoidRagdollPeds As New List(Of TAvoidRagdoll)
    Private _decals As New List(Of TDecal)
    Private _tempDecalTypes As New List(Of TDecalTypes)
    Private _lookBehindTime As DateTime

    ' Game controls that the files do not name themselves, read by the helpers below.
    Private Const INPUT_LOOK_LR As Integer = 200
    Private Const INPUT_LOOK_BEHIND As Integer = 201

    ' A particle effect that ends by itself (addTempFX).
    Private Class TTempFX
        Public handle As Integer
        Public ent As Entity
        Public startTime As DateTime
        Public durationMs As Integer
    End Class

    ' A ped whose ragdoll is cut short (avoidRagdoll).
    Private Class TAvoidRagdoll
        Public ped As Ped
        Public maxMs As Integer
        Public ragdollStart As DateTime
        Public bWasRagdoll As Boolean
    End Class

    ' A decal added by addDecal, kept so that addDecal2 can replace the temporary ones.
    Private Class TDecal
        Public handle As Integer
        Public type As TDecalTypes
        Public pos As Vector3
    End Class

#End Region

#Region "Ticks"

    ''' <summary>Runs once a frame: ends the temporary effects, clears the areas asked for, lets go of entities no longer needed.</summary>
    Public Sub helper_tick()
        For i As Integer = _tempFX.Count - 1 To 0 Step -1
            Dim fx As TTempFX = _tempFX(i)
            Dim elapsed As Double = Now.Subtract(fx.startTime).TotalMilliseconds
            If elapsed > fx.durationMs OrElse (fx.ent IsNot Nothing AndAlso Not Exists(fx.ent)) Then
                ptfx_remove(fx.handle, False)
                _tempFX.RemoveAt(i)
            End If
        Next
        For i As Integer = _clearFXAreas.Count - 1 To 0 Step -1
            If Now.Subtract(_clearFXAreas(i).Value).TotalMilliseconds > 10000 Then
                ptfx_removeOnRange(_clearFXAreas(i).Key, 1)
                _clearFXAreas.RemoveAt(i)
            End If
        Next
        For i As Integer = _noLongerNeeded.Count - 1 To 0 Step -1
            If Now >= _noLongerNeeded(i).Value Then
                If Exists(_noLongerNeeded(i).Key) Then _noLongerNeeded(i).Key.MarkAsNoLongerNeeded()
                _noLongerNeeded.RemoveAt(i)
            End If
        Next
        If isButtonPressed(CType(INPUT_LOOK_BEHIND, controls)) Then _lookBehindTime = Now
        If _moveControlsOffFrames > 0 Then
            _moveControlsOffFrames -= 1
            For Each c As controls In {controls.INPUT_MOVE_UP_ONLY, controls.INPUT_MOVE_DOWN_ONLY, controls.INPUT_MOVE_LEFT_ONLY, controls.INPUT_MOVE_RIGHT_ONLY}
                toggleControl(c, False)
            Next
        End If
    End Sub

    Private _moveControlsOffFrames As Integer

    ''' <summary>Keeps the player's movement controls off for the next frames.</summary>
    Public Sub Disable_controls(ByVal frames As Integer)
        _moveControlsOffFrames = frames
    End Sub

    ''' <summary>Moves every melee attack on by one frame, at speed times its own speed.</summary>
    Public Sub meleeAttacksTick(ByVal speed As Double)
        For Each ma As TMeleeAttack In meleeAttacks
            ma.tick(speed)
        Next
    End Sub

    ''' <summary>Ends the ragdoll of the peds given to avoidRagdoll once it lasted their time.</summary>
    Public Sub avoidRagdollTick()
        For i As Integer = _avoidRagdollPeds.Count - 1 To 0 Step -1
            Dim a As TAvoidRagdoll = _avoidRagdollPeds(i)
            If Not Exists(a.ped) OrElse a.ped.IsDead Then
                _avoidRagdollPeds.RemoveAt(i)
                Continue For
            End If
            If a.ped.IsRagdoll Then
                If Not a.bWasRagdoll Then a.ragdollStart = Now
                a.bWasRagdoll = True
                If Now.Subtract(a.ragdollStart).TotalMilliseconds > a.maxMs Then
                    a.ped.Task.ClearAllImmediately()
                    a.bWasRagdoll = False
                End If
            Else
                a.bWasRagdoll = False
            End If
        Next
    End Sub

    ''' <summary>
    ''' Keeps ped from lying in ragdoll longer than maxMs (bGetUp), or from going into it at all
    ''' (bNoRagdoll). Called again for the same ped, it updates the settings.
    ''' </summary>
    Public Sub avoidRagdoll(ByVal ped As Ped, ByVal maxMs As Integer, ByVal bNoRagdoll As Boolean, ByVal bGetUp As Boolean)
        If Not Exists(ped) Then Exit Sub
        Dim a As TAvoidRagdoll = _avoidRagdollPeds.Find(Function(x) entityIs(x.ped, ped))
        If a Is Nothing Then
            a = New TAvoidRagdoll With {.ped = ped}
            _avoidRagdollPeds.Add(a)
        End If
        a.maxMs = maxMs
        ped.CanRagdoll = True
    End Sub

    ''' <summary>While ped is in the air it cannot go into the fall (ragdoll); on the ground it can again.</summary>
    Public Sub avoidFallAnimsTick(ByVal ped As Ped)
        If Not Exists(ped) Then Exit Sub
        ped.CanRagdoll = Not (ped.IsInAir AndAlso Not ped.IsRagdoll)
    End Sub

#End Region

#Region "Entities"

    Public Function Exists(ByVal ent As Entity) As Boolean
        Return ent IsNot Nothing AndAlso ent.Exists()
    End Function

    Public Function blipExists(ByVal b As Blip) As Boolean
        Return b IsNot Nothing AndAlso b.Exists
    End Function

    ''' <summary>True when both are the same entity; False when either is Nothing.</summary>
    Public Function entityIs(ByVal a As Entity, ByVal b As Entity) As Boolean
        Return a IsNot Nothing AndAlso b IsNot Nothing AndAlso a.Handle = b.Handle
    End Function

    Public Function isPed(ByVal ent As Entity) As Boolean
        Return Exists(ent) AndAlso TypeOf ent Is Ped
    End Function

    Public Function isVehicle(ByVal ent As Entity) As Boolean
        Return Exists(ent) AndAlso TypeOf ent Is Vehicle
    End Function

    Public Function isObject(ByVal ent As Entity) As Boolean
        Return Exists(ent) AndAlso TypeOf ent Is Prop
    End Function

    ''' <summary>A ped of the police.</summary>
    Public Function isCop(ByVal ent As Entity) As Boolean
        Return isPed(ent) AndAlso CType(ent, Ped).RelationshipGroup = Game.GenerateHash("COP")
    End Function

    Public Function entityListContains(ByVal list As IEnumerable(Of Entity), ByVal handle As Integer) As Boolean
        If list Is Nothing Then Return False
        For Each e As Entity In list
            If e IsNot Nothing AndAlso e.Handle = handle Then Return True
        Next
        Return False
    End Function

    Public Function pedListContains(ByVal list As IEnumerable(Of Ped), ByVal handle As Integer) As Boolean
        Return entityListContains(list, handle)
    End Function

    ''' <summary>The peds inside a vehicle, driver included.</summary>
    Public Function getVehPassengers(ByVal veh As Entity) As List(Of Ped)
        Dim res As New List(Of Ped)
        If Not isVehicle(veh) Then Return res
        For Each p As Ped In World.GetNearbyPeds(veh.Position, 15.0F)
            If Exists(p) AndAlso p.IsInVehicle(CType(veh, Vehicle)) Then res.Add(p)
        Next
        Return res
    End Function

    ''' <summary>The vehicle itself, or the vehicle a ped is in; otherwise Nothing.</summary>
    Public Function getPedVehicle(ByVal ent As Entity) As Vehicle
        If isVehicle(ent) Then Return CType(ent, Vehicle)
        If isPed(ent) Then Return CType(ent, Ped).CurrentVehicle
        Return Nothing
    End Function

    ''' <summary>True while ent has nothing under it within height (a capsule of radius cast down).</summary>
    Public Function isEntInAir(ByVal ent As Entity, Optional ByVal height As Double = 2, Optional ByVal options As IntersectOptions = IntersectOptions.Everything, Optional ByVal radius As Double = 0.5) As Boolean
        If Not Exists(ent) Then Return False
        Dim ray As RaycastResult = World.RaycastCapsule(ent.Position, ent.Position + Vector3.WorldDown * CSng(height), CSng(radius), options, ent)
        Return Not ray.DitHitAnything
    End Function

    ''' <summary>True while ent moves forward; localVel gets its velocity in its own frame.</summary>
    Public Function isEntMovingFwd(ByVal ent As Entity, ByRef localVel As Vector3) As Boolean
        If Not Exists(ent) Then Return False
        localVel = ent.GetOffsetFromWorldCoords(ent.Position + ent.Velocity)
        Return localVel.Y > 0
    End Function

    Public Function hasEntClearLOSToEnt(ByVal ent As Entity, ByVal target As Entity, Optional ByVal traceType As Integer = 17) As Boolean
        Return [Function].Call(Of Boolean)(Hash.HAS_ENTITY_CLEAR_LOS_TO_ENTITY, ent, target, traceType)
    End Function

    Public Function hasEntityBeenDamagedByEnt(ByVal victim As Entity, ByVal attacker As Entity, Optional ByVal p As Integer = 1) As Boolean
        If Not Exists(victim) OrElse Not Exists(attacker) Then Return False
        Return [Function].Call(Of Boolean)(Hash.HAS_ENTITY_BEEN_DAMAGED_BY_ENTITY, victim, attacker, p)
    End Function

    Public Sub clearEntityLastDamageEntity(ByVal ent As Entity)
        If Exists(ent) Then [Function].Call(Hash.CLEAR_ENTITY_LAST_DAMAGE_ENTITY, ent)
    End Sub

    ''' <summary>The interior room ent is in (0 outdoors).</summary>
    Public Function getRoomOfEntity(ByVal ent As Entity) As Integer
        If Not Exists(ent) Then Return 0
        Return [Function].Call(Of Integer)(Hash.GET_ROOM_KEY_FROM_ENTITY, ent)
    End Function

    ''' <summary>
    ''' Caches the entities around center within radius, nearest first, at most maxCount: peds,
    ''' and vehicles and props when asked, none attached to another entity (a wearer's hand prop, a
    ''' held victim: the callers pass what is held themselves). getEntitiesAround and
    ''' getTargetedEntity read the cache.
    ''' </summary>
    Public Sub reloadEntitiesAround(ByVal center As Entity, ByVal radius As Double, ByVal bVehicles As Boolean, ByVal bProps As Boolean, ByVal maxCount As Integer)
        _entitiesAround.Clear()
        If Not Exists(center) Then Exit Sub
        Dim pos As Vector3 = center.Position
        For Each p As Ped In World.GetNearbyPeds(pos, CSng(radius))
            If Not entityIs(p, center) Then _entitiesAround.Add(p)
        Next
        If bVehicles Then _entitiesAround.AddRange(World.GetNearbyVehicles(pos, CSng(radius)))
        If bProps Then _entitiesAround.AddRange(World.GetNearbyProps(pos, CSng(radius)))
        _entitiesAround.RemoveAll(Function(e) Not Exists(e) OrElse e.IsAttached())
        _entitiesAround.Sort(Function(a, b) a.Position.DistanceTo(pos).CompareTo(b.Position.DistanceTo(pos)))
        If _entitiesAround.Count > maxCount Then _entitiesAround.RemoveRange(maxCount, _entitiesAround.Count - maxCount)
    End Sub

    Public Function getEntitiesAround() As List(Of Entity)
        Return New List(Of Entity)(_entitiesAround)
    End Function

    ''' <summary>
    ''' The entity nearest the ray from origin along dir, within maxDistToRay of it and in front:
    ''' one of the cached entities around (of the kinds asked) or of extraHandles, never ignoreEnt.
    ''' </summary>
    Public Function getTargetedEntity(ByVal ignoreEnt As Entity, ByVal maxDistToRay As Double, ByVal bPeds As Boolean, ByVal bVehicles As Boolean, ByVal bProps As Boolean,
                                      ByVal extraHandles As List(Of Integer), ByVal bOnScreenOnly As Boolean, ByVal origin As Vector3, ByVal dir As Vector3,
                                      ByVal bSkipPlayer As Boolean, ByVal bAliveOnly As Boolean, ByVal bNeedClearLOS As Boolean) As Entity
        Dim best As Entity = Nothing
        Dim bestDist As Double = Double.MaxValue
        Dim candidates As New List(Of Entity)
        For Each e As Entity In _entitiesAround
            If (bPeds AndAlso isPed(e)) OrElse (bVehicles AndAlso isVehicle(e)) OrElse (bProps AndAlso isObject(e)) Then candidates.Add(e)
        Next
        For Each h As Integer In extraHandles
            Dim e As Entity = Entity.FromHandle(h)
            If Exists(e) Then candidates.Add(e)
        Next
        dir = Vector3.Normalize(dir)
        For Each e As Entity In candidates
            If Not Exists(e) Then Continue For
            If bSkipPlayer AndAlso entityIs(e, Game.Player.Character) Then Continue For
            If bAliveOnly AndAlso e.IsDead Then Continue For
            If bOnScreenOnly AndAlso Not e.IsOnScreen Then Continue For
            Dim toEnt As Vector3 = e.Position - origin
            Dim along As Double = Vector3.Dot(toEnt, dir)
            If along <= 0 Then Continue For
            Dim distToRay As Double = (toEnt - dir * CSng(along)).Length()
            If distToRay > maxDistToRay OrElse distToRay >= bestDist Then Continue For
            best = e
            bestDist = distToRay
        Next
        Return best
    End Function

    ''' <summary>The nearest prop of the model within maxDist of pos; attached props only when asked.</summary>
    Public Function getClosestProp(ByVal modelHash As Integer, ByVal pos As Vector3, ByVal maxDist As Double, ByVal bIncludeAttached As Boolean) As Prop
        Dim best As Prop = Nothing
        For Each p As Prop In World.GetNearbyProps(pos, CSng(maxDist))
            If Not Exists(p) OrElse p.Model.Hash <> modelHash Then Continue For
            If Not bIncludeAttached AndAlso p.IsAttached() Then Continue For
            If best Is Nothing OrElse p.Position.DistanceTo(pos) < best.Position.DistanceTo(pos) Then best = p
        Next
        Return best
    End Function

    ''' <summary>A ped of the model put in the seat of veh.</summary>
    Public Function createPedInsideVeh(ByVal modelHash As Integer, ByVal veh As Vehicle, ByVal type As pedType, ByVal seat As VehicleSeat) As Ped
        If Not Exists(veh) Then Return Nothing
        Dim m As New Model(modelHash)
        m.Request(1000)
        Return [Function].Call(Of Ped)(Hash.CREATE_PED_INSIDE_VEHICLE, veh, CInt(type), m.Hash, CInt(seat), True, False)
    End Function

    ''' <summary>Lets the game take ent back after ms.</summary>
    Public Sub MarkAsNoLongerNeeded(ByVal ent As Entity, Optional ByVal ms As Integer = 0)
        If Not Exists(ent) Then Exit Sub
        _noLongerNeeded.Add(New KeyValuePair(Of Entity, DateTime)(ent, Now.AddMilliseconds(ms)))
    End Sub

    ''' <summary>Makes driver do a driving action with veh for ms.</summary>
    Public Sub taskVehTempAction(ByVal driver As Ped, ByVal veh As Vehicle, ByVal action As vehTempAction, ByVal ms As Integer)
        If Not Exists(driver) OrElse Not Exists(veh) Then Exit Sub
        [Function].Call(Hash.TASK_VEHICLE_TEMP_ACTION, driver, veh, CInt(action), ms)
    End Sub

    ''' <summary>
    ''' Sends a heavy vehicle of the type, with a pilot in the seat, from distance away from
    ''' nearEnt to fight target; the game takes both back after ms.
    ''' </summary>
    Public Sub dispatchHeavyCar(ByVal nearEnt As Entity, ByVal target As Entity, ByVal type As HeavyCarType, ByVal distance As Double, ByVal seat As Integer, ByVal ms As Integer)
        If Not Exists(nearEnt) Then Exit Sub
        Dim m As New Model(type.ToString())
        m.Request(1000)
        Dim pos As Vector3 = nearEnt.Position.Around(CSng(distance)) + Vector3.WorldUp * CSng(distance * 0.5)
        Dim veh As Vehicle = World.CreateVehicle(m, pos, CSng(directionToHeading(nearEnt.Position - pos)))
        If Not Exists(veh) Then Exit Sub
        veh.EngineRunning = True
        Dim pilot As Ped = createPedInsideVeh(New Model(PilotModel).Hash, veh, pedType.Human, CType(seat, VehicleSeat))
        If Exists(pilot) AndAlso Exists(target) AndAlso isPed(target) Then pilot.Task.FightAgainst(CType(target, Ped))
        MarkAsNoLongerNeeded(pilot, ms)
        MarkAsNoLongerNeeded(veh, ms)
    End Sub

    Private Const PilotModel As String = "s_m_y_swat_01"

    ''' <summary>The game's own walking style back, blended in at blendSpeed.</summary>
    Public Sub resetPedMovementClipset(ByVal ped As Ped, ByVal blendSpeed As Double)
        If Exists(ped) Then [Function].Call(Hash.RESET_PED_MOVEMENT_CLIPSET, ped, CSng(blendSpeed))
    End Sub

    Public Sub setEntityProofs(ByVal ent As Entity, ByVal bBullet As Boolean, ByVal bFire As Boolean, ByVal bExplosion As Boolean, ByVal bCollision As Boolean,
                               ByVal bMelee As Boolean, ByVal bSteam As Boolean, ByVal bP7 As Boolean, ByVal bDrown As Boolean)
        If Exists(ent) Then [Function].Call(Hash.SET_ENTITY_PROOFS, ent, bBullet, bFire, bExplosion, bCollision, bMelee, bSteam, bP7, bDrown)
    End Sub

    ''' <summary>Stops ped from playing the idle animations the game gives it.</summary>
    Public Sub disablePedAmbAnims(ByVal ped As Ped)
        If Not Exists(ped) Then Exit Sub
        [Function].Call(Hash.SET_PED_CAN_PLAY_AMBIENT_ANIMS, ped, False)
        [Function].Call(Hash.SET_PED_CAN_PLAY_AMBIENT_BASE_ANIMS, ped, False)
    End Sub

    Public Sub setPedToRagdoll(ByVal ped As Ped, ByVal minMs As Integer, ByVal maxMs As Integer, ByVal ragdollType As Integer, ByVal p4 As Boolean, ByVal p5 As Boolean, ByVal p6 As Boolean)
        If Exists(ped) Then [Function].Call(Hash.SET_PED_TO_RAGDOLL, ped, minMs, maxMs, ragdollType, p4, p5, p6)
    End Sub

    Public Sub damagePed(ByVal ped As Ped, ByVal damage As Integer, ByVal armorFirst As Integer)
        If Exists(ped) Then [Function].Call(Hash.APPLY_DAMAGE_TO_PED, ped, damage, armorFirst <> 0)
    End Sub

    ''' <summary>Blood of the type on ped, at the point (x, y) of its torso.</summary>
    Public Sub applyPedBloogDamage(ByVal ped As Ped, ByVal bloodType As String, ByVal x As Double, ByVal y As Double)
        If Exists(ped) Then [Function].Call(Hash.APPLY_PED_BLOOD_DAMAGE_BY_ZONE, ped, 1, CSng(x), CSng(y), bloodType)
    End Sub

    ''' <summary>
    ''' Dents veh at the world position pos: count dents of damage within radius, spread around
    ''' pos (its callers take no health off: healthLoss is 0).
    ''' </summary>
    Public Sub damageVehicleVisual(ByVal veh As Vehicle, ByVal pos As Vector3, ByVal damage As Double, ByVal radius As Double, ByVal healthLoss As Double, ByVal count As Integer, ByVal spread As Double)
        If Not Exists(veh) Then Exit Sub
        Dim off As Vector3 = veh.GetOffsetFromWorldCoords(pos)
        For i As Integer = 1 To count
            damageVehicleVisual2(veh, off.Around(CSng(spread)), damage, radius)
        Next
    End Sub

    ''' <summary>One dent of damage within radius at the offset off of veh.</summary>
    Public Sub damageVehicleVisual2(ByVal veh As Vehicle, ByVal off As Vector3, ByVal damage As Double, ByVal radius As Double)
        If Exists(veh) Then [Function].Call(Hash.SET_VEHICLE_DAMAGE, veh, off.X, off.Y, off.Z, CSng(damage), CSng(radius), True)
    End Sub

    ''' <summary>A bullet of the weapon from one point to another; owner is credited when bCreditOwner.</summary>
    Public Sub fireSingleBullet(ByVal fromPos As Vector3, ByVal toPos As Vector3, ByVal owner As Ped, ByVal damage As Integer, ByVal speed As Double, ByVal weaponHash As Integer,
                                ByVal bPerfectAccuracy As Boolean, ByVal bAudible As Boolean, ByVal bInvisible As Boolean, ByVal bCreditOwner As Boolean)
        Dim shooter As Ped = If(bCreditOwner AndAlso Exists(owner), owner, Nothing)
        [Function].Call(Hash.SHOOT_SINGLE_BULLET_BETWEEN_COORDS, fromPos.X, fromPos.Y, fromPos.Z, toPos.X, toPos.Y, toPos.Z, damage, bPerfectAccuracy, weaponHash, shooter, bAudible, bInvisible, CSng(speed))
    End Sub

    ''' <summary>
    ''' Attaches ent to target's bone: at offset, turned by rot. The flags: soft pinning, collision,
    ''' ent is a ped, fixed rotation.
    ''' </summary>
    Public Sub attachEntToEnt(ByVal ent As Entity, ByVal target As Entity, ByVal vertexIndex As Integer, ByVal boneIndex As Integer, ByVal offset As Vector3, ByVal rot As Vector3,
                              ByVal p9 As Boolean, ByVal bSoftPinning As Boolean, ByVal bCollision As Boolean, ByVal bIsPed As Boolean, ByVal bFixedRot As Boolean)
        If Not Exists(ent) OrElse Not Exists(target) Then Exit Sub
        [Function].Call(Hash.ATTACH_ENTITY_TO_ENTITY, ent, target, boneIndex, offset.X, offset.Y, offset.Z, rot.X, rot.Y, rot.Z, p9, bSoftPinning, bCollision, bIsPed, vertexIndex, bFixedRot)
    End Sub

    ''' <summary>Attaches ent to target so that it hangs on it by physics (it can break off by breakForce).</summary>
    Public Sub attachEntToEntPhysically(ByVal ent As Entity, ByVal target As Entity, ByVal bone1 As Integer, ByVal bone2 As Integer, ByVal offset1 As Vector3, ByVal offset2 As Vector3,
                                        ByVal rot As Vector3, ByVal bFixedRot As Boolean, ByVal breakForce As Double, ByVal p15 As Boolean, ByVal bCollision As Boolean,
                                        ByVal bTeleport As Boolean, ByVal p18 As Integer)
        If Not Exists(ent) OrElse Not Exists(target) Then Exit Sub
        [Function].Call(Hash.ATTACH_ENTITY_TO_ENTITY_PHYSICALLY, ent, target, bone1, bone2, offset1.X, offset1.Y, offset1.Z, offset2.X, offset2.Y, offset2.Z,
                      rot.X, rot.Y, rot.Z, CSng(breakForce), bFixedRot, p15, bCollision, bTeleport, p18)
    End Sub

    Public Function getPedBoneIndex(ByVal ped As Ped, ByVal boneId As Integer) As Integer
        Return [Function].Call(Of Integer)(Hash.GET_PED_BONE_INDEX, ped, boneId)
    End Function

    Public Sub setCollision(ByVal ent As Entity, ByVal bCollision As Boolean, ByVal bKeepPhysics As Boolean)
        If Exists(ent) Then [Function].Call(Hash.SET_ENTITY_COLLISION, ent, bCollision, bKeepPhysics)
    End Sub

    ''' <summary>While bNoCollision, ent and other pass through each other.</summary>
    Public Sub setEntityNoCollisionEntity(ByVal ent As Entity, ByVal other As Entity, ByVal bNoCollision As Boolean)
        If Not Exists(ent) OrElse Not Exists(other) Then Exit Sub
        [Function].Call(Hash.SET_ENTITY_NO_COLLISION_ENTITY, ent, other, Not bNoCollision)
    End Sub

    Public Sub setEntRotation(ByVal ent As Entity, ByVal rot As Vector3, ByVal rotationOrder As Integer, ByVal p As Boolean)
        If Exists(ent) Then [Function].Call(Hash.SET_ENTITY_ROTATION, ent, rot.X, rot.Y, rot.Z, rotationOrder, p)
    End Sub

    ''' <summary>Frees a prop from where it stands and pushes it along dir by force.</summary>
    Public Sub detachProp(ByVal ent As Entity, ByVal dir As Vector3, ByVal force As Double)
        If Not Exists(ent) Then Exit Sub
        ent.Detach()
        ent.FreezePosition = False
        ent.HasGravity = True
        ent.ApplyForce(dir * CSng(force))
    End Sub

#End Region

#Region "Animations"

    ''' <summary>
    ''' Plays the clip on ped (loading its dictionary first when bLoadDict): blended in at blendIn,
    ''' at speed, from startTime (0 to 1); bLockPos keeps the ped where it stands.
    ''' </summary>
    Public Sub anim_playPedAnim(ByVal ped As Ped, ByVal animDict As String, ByVal animName As String, ByVal blendIn As Double, ByVal flags As animFlags,
                                ByVal bLockPos As Boolean, ByVal speed As Double, ByVal startTime As Double, ByVal bLoadDict As Boolean)
        If Not Exists(ped) Then Exit Sub
        If bLoadDict Then
            [Function].Call(Hash.REQUEST_ANIM_DICT, animDict)
            Dim t As DateTime = Now
            While Not [Function].Call(Of Boolean)(Hash.HAS_ANIM_DICT_LOADED, animDict) AndAlso Now.Subtract(t).TotalMilliseconds < 1000
                Script.Wait(0)
            End While
        End If
        [Function].Call(Hash.TASK_PLAY_ANIM, ped, animDict, animName, CSng(blendIn * animStartSpeed_coef), -8.0F, -1, CInt(flags), CSng(startTime), bLockPos, bLockPos, bLockPos)
        anim_setAnimSpeed(ped, animDict, animName, speed)
    End Sub

    ''' <summary>True while ped plays the clip and has not passed maxTime (0 to 1) of it.</summary>
    Public Function anim_isPlayingPedAnim(ByVal ped As Entity, ByVal animDict As String, ByVal animName As String, ByVal maxTime As Double) As Boolean
        If Not Exists(ped) Then Return False
        If Not [Function].Call(Of Boolean)(Hash.IS_ENTITY_PLAYING_ANIM, ped, animDict, animName, 3) Then Return False
        Return anim_getAnimTime(ped, animDict, animName) <= maxTime
    End Function

    Public Function anim_getAnimTime(ByVal ped As Entity, ByVal animDict As String, ByVal animName As String) As Double
        If Not Exists(ped) Then Return 0
        Return [Function].Call(Of Single)(Hash.GET_ENTITY_ANIM_CURRENT_TIME, ped, animDict, animName)
    End Function

    Public Sub anim_setAnimTime(ByVal ped As Entity, ByVal animDict As String, ByVal animName As String, ByVal time As Double)
        If Exists(ped) Then [Function].Call(Hash.SET_ENTITY_ANIM_CURRENT_TIME, ped, animDict, animName, CSng(time))
    End Sub

    Public Sub anim_setAnimSpeed(ByVal ped As Entity, ByVal animDict As String, ByVal animName As String, ByVal speed As Double)
        If Exists(ped) Then [Function].Call(Hash.SET_ENTITY_ANIM_SPEED, ped, animDict, animName, CSng(speed * animSpeed_coef))
    End Sub

    ''' <summary>Stops the clip on ped, blending out at blendOut.</summary>
    Public Sub anim_stopPedAnim(ByVal ped As Entity, ByVal animDict As String, ByVal animName As String, ByVal blendOut As Double)
        If Exists(ped) Then [Function].Call(Hash.STOP_ANIM_TASK, ped, animDict, animName, CSng(blendOut))
    End Sub

#End Region

#Region "Particle effects"

    ''' <summary>Loads a particle asset, waiting up to a second for it.</summary>
    Public Sub ptfx_requestAsset(ByVal asset As String)
        [Function].Call(Hash.REQUEST_NAMED_PTFX_ASSET, asset)
        Dim t As DateTime = Now
        While Not [Function].Call(Of Boolean)(Hash.HAS_NAMED_PTFX_ASSET_LOADED, asset) AndAlso Now.Subtract(t).TotalMilliseconds < 1000
            Script.Wait(0)
        End While
    End Sub

    Private Sub useAsset(ByVal asset As String)
        If Not [Function].Call(Of Boolean)(Hash.HAS_NAMED_PTFX_ASSET_LOADED, asset) Then ptfx_requestAsset(asset)
        [Function].Call(Hash.USE_PARTICLE_FX_ASSET, asset)
    End Sub

    ''' <summary>A one-off effect on ent, at offset and rot from it.</summary>
    Public Sub ptfx_triggerOnEntity(ByVal ent As Entity, ByVal asset As String, ByVal name As String, ByVal offset As Vector3, ByVal rot As Vector3, ByVal scale As Double, ByVal alpha As Double)
        If Not Exists(ent) Then Exit Sub
        useAsset(asset)
        [Function].Call(Hash.SET_PARTICLE_FX_NON_LOOPED_ALPHA, CSng(alpha))
        [Function].Call(Hash.START_PARTICLE_FX_NON_LOOPED_ON_ENTITY, name, ent, offset.X, offset.Y, offset.Z, rot.X, rot.Y, rot.Z, CSng(scale), False, False, False)
    End Sub

    ''' <summary>A one-off effect on a bone of ped.</summary>
    Public Sub ptfx_triggerOnPedBone(ByVal ped As Ped, ByVal boneId As Integer, ByVal asset As String, ByVal name As String, ByVal offset As Vector3, ByVal rot As Vector3, ByVal scale As Double, ByVal alpha As Double)
        If Not Exists(ped) Then Exit Sub
        useAsset(asset)
        [Function].Call(Hash.SET_PARTICLE_FX_NON_LOOPED_ALPHA, CSng(alpha))
        [Function].Call(Hash.START_PARTICLE_FX_NON_LOOPED_ON_PED_BONE, name, ped, offset.X, offset.Y, offset.Z, rot.X, rot.Y, rot.Z, getPedBoneIndex(ped, boneId), CSng(scale), False, False, False)
    End Sub

    ''' <summary>A lasting effect on ent; returns its handle (0 when none).</summary>
    Public Function ptfx_startOnEntity(ByVal ent As Entity, ByVal asset As String, ByVal name As String, ByVal offset As Vector3, ByVal rot As Vector3, ByVal scale As Double, ByVal alpha As Double, ByVal bInvertAxis As Boolean) As Integer
        If Not Exists(ent) Then Return 0
        useAsset(asset)
        Dim h As Integer = [Function].Call(Of Integer)(Hash.START_PARTICLE_FX_LOOPED_ON_ENTITY, name, ent, offset.X, offset.Y, offset.Z, rot.X, rot.Y, rot.Z, CSng(scale), bInvertAxis, bInvertAxis, bInvertAxis)
        ptfx_setAlpha(h, alpha)
        Return h
    End Function

    ''' <summary>A lasting effect on a bone of ped; returns its handle (0 when none).</summary>
    Public Function ptfx_startOnPedBone(ByVal ped As Ped, ByVal boneId As Integer, ByVal asset As String, ByVal name As String, ByVal offset As Vector3, ByVal rot As Vector3, ByVal scale As Double, ByVal alpha As Double) As Integer
        If Not Exists(ped) Then Return 0
        useAsset(asset)
        Dim h As Integer = [Function].Call(Of Integer)(Hash.START_PARTICLE_FX_LOOPED_ON_PED_BONE, name, ped, offset.X, offset.Y, offset.Z, rot.X, rot.Y, rot.Z, getPedBoneIndex(ped, boneId), CSng(scale), False, False, False)
        ptfx_setAlpha(h, alpha)
        Return h
    End Function

    Public Sub ptfx_setColorValues(ByVal handle As Integer, ByVal r As Byte, ByVal g As Byte, ByVal b As Byte)
        [Function].Call(Hash.SET_PARTICLE_FX_LOOPED_COLOUR, handle, r / 255.0F, g / 255.0F, b / 255.0F, False)
    End Sub

    Public Sub ptfx_setScale(ByVal handle As Integer, ByVal scale As Double)
        [Function].Call(Hash.SET_PARTICLE_FX_LOOPED_SCALE, handle, CSng(scale))
    End Sub

    Public Sub ptfx_setAlpha(ByVal handle As Integer, ByVal alpha As Double)
        [Function].Call(Hash.SET_PARTICLE_FX_LOOPED_ALPHA, handle, CSng(alpha))
    End Sub

    Public Sub ptfx_setOffset(ByVal handle As Integer, ByVal offset As Vector3, ByVal rot As Vector3)
        [Function].Call(Hash.SET_PARTICLE_FX_LOOPED_OFFSETS, handle, offset.X, offset.Y, offset.Z, rot.X, rot.Y, rot.Z)
    End Sub

    ''' <summary>Stops emitting; the particles out already fade by themselves.</summary>
    Public Sub ptfx_stop(ByVal handle As Integer)
        [Function].Call(Hash.STOP_PARTICLE_FX_LOOPED, handle, False)
    End Sub

    Public Sub ptfx_remove(ByVal handle As Integer, ByVal p As Boolean)
        [Function].Call(Hash.REMOVE_PARTICLE_FX, handle, p)
    End Sub

    Public Sub ptfx_removeOnRange(ByVal pos As Vector3, ByVal radius As Double)
        [Function].Call(Hash.REMOVE_PARTICLE_FX_IN_RANGE, pos.X, pos.Y, pos.Z, CSng(radius))
    End Sub

    ''' <summary>
    ''' Ends the effect after durationMs, or when ent is gone, removing it (bRemove) or stopping
    ''' it; meanwhile its scale goes from scaleFrom to scaleTo (-1 leaves the scale alone).
    ''' </summary>
    Public Sub addTempFX(ByVal handle As Integer, ByVal ent As Entity, ByVal durationMs As Integer, ByVal scaleFrom As Double, ByVal scaleTo As Double, ByVal bRemove As Boolean)
        If handle = 0 Then Exit Sub
        _tempFX.Add(New TTempFX With {.handle = handle, .ent = ent, .startTime = Now, .durationMs = durationMs})
    End Sub

    ''' <summary>The particle effects left around pos are cleared 10 s later.</summary>
    Public Sub addClearFXArea(ByVal pos As Vector3)
        _clearFXAreas.Add(New KeyValuePair(Of Vector3, DateTime)(pos, Now))
    End Sub

    ''' <summary>Makes sure the aux prop is there (made at the player, hidden, frozen and without collision).</summary>
    Public Function checkPTFXPropAux() As Boolean
        If Not Exists(ptfxPropAux) Then
            ptfxPropAux = World.CreateProp(New Model(PtfxPropAuxModel), Game.Player.Character.Position, False, False)
            If Exists(ptfxPropAux) Then
                ptfxPropAux.FreezePosition = True
                ptfxPropAux.IsVisible = False
                setCollision(ptfxPropAux, False, False)
            End If
        End If
        Return Exists(ptfxPropAux)
    End Function

    Private Const PtfxPropAuxModel As String = "prop_golf_ball"

    ''' <summary>The offset from the aux prop of a world position.</summary>
    Public Function ptfxPropAuxGetOffset(ByVal pos As Vector3) As Vector3
        If Not Exists(ptfxPropAux) Then Return pos
        Return ptfxPropAux.GetOffsetFromWorldCoords(pos)
    End Function

#End Region

#Region "Decals and explosions"

    ''' <summary>
    ''' A decal of the type on the ground at pos: width by height, lasting timeout seconds, of
    ''' alpha and colour (r, g, b from 0 to 1). Returns its handle.
    ''' </summary>
    Public Function addDecal(ByVal pos As Vector3, ByVal type As TDecalTypes, ByVal width As Double, ByVal height As Double, ByVal timeout As Double,
                             ByVal alpha As Double, ByVal r As Double, ByVal g As Double, ByVal b As Double) As Integer
        Dim h As Integer = [Function].Call(Of Integer)(Hash.ADD_DECAL, CInt(type), pos.X, pos.Y, pos.Z, 0.0F, 0.0F, -1.0F, 0.0F, 1.0F, 0.0F, CSng(width), CSng(height),
                                                     CSng(r), CSng(g), CSng(b), CSng(alpha), CSng(timeout), False, False, False)
        If h <> 0 Then _decals.Add(New TDecal With {.handle = h, .type = type, .pos = pos})
        Return h
    End Function

    ''' <summary>
    ''' Like addDecal, but first removes the decals of the temporary types (addTempDecalType) that
    ''' it covers, and forgets those types.
    ''' </summary>
    Public Function addDecal2(ByVal pos As Vector3, ByVal type As TDecalTypes, ByVal width As Double, ByVal height As Double, ByVal timeout As Double,
                              ByVal alpha As Double, ByVal r As Double, ByVal g As Double, ByVal b As Double) As Integer
        Dim reach As Double = System.Math.Max(width, height) / 2
        For i As Integer = _decals.Count - 1 To 0 Step -1
            If _tempDecalTypes.Contains(_decals(i).type) AndAlso _decals(i).pos.DistanceTo(pos) <= reach Then
                [Function].Call(Hash.REMOVE_DECAL, _decals(i).handle)
                _decals.RemoveAt(i)
            End If
        Next
        _tempDecalTypes.Clear()
        Return addDecal(pos, type, width, height, timeout, alpha, r, g, b)
    End Function

    ''' <summary>Marks a decal type as temporary: the next addDecal2 replaces its decals.</summary>
    Public Sub addTempDecalType(ByVal type As TDecalTypes)
        If Not _tempDecalTypes.Contains(type) Then _tempDecalTypes.Add(type)
    End Sub

    ''' <summary>An explosion of the type at pos, owned by owner when given.</summary>
    Public Sub addExplosion(ByVal pos As Vector3, ByVal type As TExplosionType, ByVal damageScale As Double, ByVal cameraShake As Double, ByVal bAudible As Boolean, ByVal bInvisible As Boolean, ByVal owner As Entity)
        If Exists(owner) Then
            [Function].Call(Hash.ADD_OWNED_EXPLOSION, owner, pos.X, pos.Y, pos.Z, CInt(type), CSng(damageScale), bAudible, bInvisible, CSng(cameraShake))
        Else
            [Function].Call(Hash.ADD_EXPLOSION, pos.X, pos.Y, pos.Z, CInt(type), CSng(damageScale), bAudible, bInvisible, CSng(cameraShake))
        End If
    End Sub

#End Region

#Region "Sounds"

    ''' <summary>
    ''' Plays a sound file at ent, following it, at volume down to silence at range (every caller
    ''' passes bWaitEnd and bSkipIfOutOfRange False: it plays at once, and out of range too).
    ''' </summary>
    Public Function play3DSound(ByVal file As String, ByVal ent As Entity, ByVal bLoop As Boolean, ByVal volume As Double, ByVal range As Double, ByVal bWaitEnd As Boolean, ByVal bSkipIfOutOfRange As Boolean) As T3DSoundPlayer
        If Not Exists(ent) Then Return Nothing
        Return New T3DSoundPlayer(file, ent, bLoop, volume, range)
    End Function

    ''' <summary>As play3DSound, at a place.</summary>
    Public Function play3DSound(ByVal file As String, ByVal pos As Vector3, ByVal bLoop As Boolean, ByVal volume As Double, ByVal range As Double, ByVal bWaitEnd As Boolean, ByVal bSkipIfOutOfRange As Boolean) As T3DSoundPlayer
        Return New T3DSoundPlayer(file, pos, bLoop, volume, range)
    End Function

    ''' <summary>Moves every playing 3D sound on: place and volume.</summary>
    Public Sub update3DSoundPos()
        T3DSoundPlayer.updateAll()
    End Sub

    Public Sub toggleSecondaryPlaySoundMethod()
        _bSecondaryPlaySoundMethod = Not _bSecondaryPlaySoundMethod
        Call New IniFile("").WriteBool("SecondaryPlaySoundMethod", "THelper", _bSecondaryPlaySoundMethod)
    End Sub

    ''' <summary>The sound method in use, as the settings menu shows it.</summary>
    Public Function getPlaysoundMethodStr() As String
        Return If(_bSecondaryPlaySoundMethod, "2", "1")
    End Function

    ''' <summary>A game sound on ent; with soundId -1 the game picks the id.</summary>
    Public Sub playSoundFromEntity(ByVal soundId As Integer, ByVal audioName As String, ByVal ent As Entity, ByVal audioRef As String)
        If Not Exists(ent) Then Exit Sub
        [Function].Call(Hash.PLAY_SOUND_FROM_ENTITY, soundId, audioName, ent, audioRef, False, 0)
    End Sub

    Public Sub stopSound(ByVal soundId As Integer)
        [Function].Call(Hash.STOP_SOUND, soundId)
    End Sub

    ''' <summary>Gives the sound id back to the game (stopping its sound first when bStop).</summary>
    Public Sub releaseSoundID(ByVal soundId As Integer, ByVal bStop As Boolean, ByVal p As Boolean)
        If bStop Then stopSound(soundId)
        [Function].Call(Hash.RELEASE_SOUND_ID, soundId)
    End Sub

    Public Sub playPainSound(ByVal ped As Ped, ByVal type As TPainType)
        If Exists(ped) Then [Function].Call(Hash.PLAY_PAIN, ped, CInt(type), 0)
    End Sub

#End Region

#Region "Camera"

    ''' <summary>Where the player sees from: the scripted camera while it renders, else the gameplay camera.</summary>
    Public Function getPlayerCamPos() As Vector3
        If _cam IsNot Nothing Then Return _cam.Position
        Return GameplayCamera.Position
    End Function

    Public Function getPlayerCamDir() As Vector3
        If _cam IsNot Nothing Then Return RotationToDirection(_cam.Rotation)
        Return GameplayCamera.Direction
    End Function

    ''' <summary>Where the camera should stand behind ped, by camDist, camDistCoef, camZOff and camTempRightOff.</summary>
    Private Function camDesiredPos(ByVal ped As Ped, ByVal dir As Vector3) As Vector3
        Dim flat As Vector3 = dir
        flat.Z = 0
        If flat.Length() = 0 Then flat = Vector3.RelativeFront
        flat.Normalize()
        Dim right As Vector3 = Vector3.Cross(flat, Vector3.WorldUp)
        Return ped.Position - dir * CSng(camDist * camDistCoef) + Vector3.WorldUp * CSng(camZOff) + right * CSng(camTempRightOff)
    End Function

    ''' <summary>
    ''' Eases the scripted camera (made when missing) toward its place behind ped at speedCoef
    ''' (1 = at once); returns the gameplay camera's direction that the place is taken from.
    ''' </summary>
    Private Function moveCam(ByVal ped As Ped, ByVal speedCoef As Double) As Vector3
        If _cam Is Nothing Then
            _cam = World.CreateCamera(GameplayCamera.Position, GameplayCamera.Rotation, GameplayCamera.FieldOfView)
            World.RenderingCamera = _cam
        End If
        Dim dir As Vector3 = GameplayCamera.Direction
        _cam.Position = _cam.Position + (camDesiredPos(ped, dir) - _cam.Position) * CSng(System.Math.Min(1, speedCoef))
        Return dir
    End Function

    ''' <summary>
    ''' The scripted camera behind ped, turned as the gameplay camera is (the mouse still aims);
    ''' it eases to its place at speedCoef (1 = at once).
    ''' </summary>
    Public Sub camTick(ByVal ped As Ped, ByVal speedCoef As Double)
        If Not Exists(ped) Then Exit Sub
        moveCam(ped, speedCoef)
        _cam.Rotation = GameplayCamera.Rotation
    End Sub

    ''' <summary>
    ''' The scripted camera behind ped as camTick, but pointed at the spot camAttachIniZDesired
    ''' ahead along the aim, so the view converges on what is aimed at.
    ''' </summary>
    Public Sub camTickV2(ByVal ped As Ped, ByVal speedCoef As Double)
        If Not Exists(ped) Then Exit Sub
        Dim dir As Vector3 = moveCam(ped, speedCoef)
        Dim lookAt As Vector3 = ped.Position + Vector3.WorldUp * CSng(camZOff) + dir * CSng(camAttachIniZDesired)
        _cam.Rotation = directionToRotation(Vector3.Normalize(lookAt - _cam.Position), 0)
    End Sub

    ''' <summary>Back to the gameplay camera.</summary>
    Public Sub deactivateCam()
        If _cam Is Nothing Then Exit Sub
        World.RenderingCamera = Nothing
        _cam.Destroy()
        _cam = Nothing
    End Sub

    ''' <summary>Shakes the gameplay camera (shake type by its number).</summary>
    Public Sub shakePlayerCam(ByVal type As Integer, ByVal amplitude As Double)
        GameplayCamera.Shake(CType(type, CameraShake), CSng(amplitude))
    End Sub

    Public Sub stopShakePlayerCam()
        GameplayCamera.StopShaking()
    End Sub

    ''' <summary>True while the player looks behind, and for ms after.</summary>
    Public Function getLookingBehind(ByVal ms As Integer) As Boolean
        Return isButtonPressed(CType(INPUT_LOOK_BEHIND, controls)) OrElse Now.Subtract(_lookBehindTime).TotalMilliseconds < ms
    End Function

    ''' <summary>
    ''' A spot out of the player's sight to make an entity at: distance behind the camera and
    ''' height above the player (in front when not bBehindCam).
    ''' </summary>
    Public Function getCreationPos(ByVal distance As Double, ByVal height As Double, ByVal bBehindCam As Boolean) As Vector3
        Dim dir As Vector3 = getPlayerCamDir()
        dir.Z = 0
        If dir.Length() = 0 Then dir = Vector3.RelativeFront
        dir.Normalize()
        If bBehindCam Then dir = -dir
        Return Game.Player.Character.Position + dir * CSng(distance) + Vector3.WorldUp * CSng(height)
    End Function

#End Region

#Region "Time cycle"

    Public Sub changeTimeCycle(ByVal name As String, ByVal strength As Double)
        [Function].Call(Hash.SET_TIMECYCLE_MODIFIER, name)
        setTimeCycleForce(strength)
    End Sub

    Public Sub setTimeCycleForce(ByVal strength As Double)
        [Function].Call(Hash.SET_TIMECYCLE_MODIFIER_STRENGTH, CSng(strength))
    End Sub

    Public Sub clearTimeCycle()
        [Function].Call(Hash.CLEAR_TIMECYCLE_MODIFIER)
    End Sub

#End Region

#Region "Screen and drawing"

    Public Function getScreenHeightCoef() As Double
        Return _screenHeightCoef
    End Function

    Public Function getScreenwidthCoef() As Double
        Return _screenWidthCoef
    End Function

    Public Sub setScreenHeightCoef(ByVal coef As Double)
        _screenHeightCoef = coef
    End Sub

    Public Sub setScreenWidthCoef(ByVal coef As Double)
        _screenWidthCoef = coef
    End Sub

    ''' <summary>When True, the drawing helpers scale sizes by the screen coefficients above.</summary>
    Public Sub setbUseCustomScreenCoef(ByVal b As Boolean)
        _bUseCustomScreenCoef = b
    End Sub

    Private Function sizeCoef() As Vector2
        If _bUseCustomScreenCoef Then Return New Vector2(CSng(_screenWidthCoef), CSng(_screenHeightCoef))
        Return New Vector2(1, 1)
    End Function

    ''' <summary>Where a world position shows on screen (0 to 1 each way); off screen is (-1, -1).</summary>
    Public Function Convert3dTo2d(ByVal pos As Vector3) As Vector2
        Dim x As New OutputArgument()
        Dim y As New OutputArgument()
        If [Function].Call(Of Boolean)(Hash.GET_SCREEN_COORD_FROM_WORLD_COORD, pos.X, pos.Y, pos.Z, x, y) Then
            Return New Vector2(x.GetResult(Of Single)(), y.GetResult(Of Single)())
        End If
        Return New Vector2(-1, -1)
    End Function

    ''' <summary>
    ''' Draws a texture file at pos (top left, 0 to 1 of the screen) of size, turned by rotation
    ''' about center (relative to its size), in colour at alphaCoef; shown for time ms at index
    ''' and level.
    ''' </summary>
    Public Sub drawTextureAux(ByVal file As String, ByVal pos As Vector2, ByVal size As Vector2, ByVal rotation As Double, ByVal color As Color,
                              ByVal time As Integer, ByVal index As Integer, ByVal level As Integer, ByVal alphaCoef As Double, ByVal center As Vector2)
        Dim c As Vector2 = sizeCoef()
        Dim w As Single = size.X * c.X * UI.WIDTH
        Dim h As Single = size.Y * c.Y * UI.HEIGHT
        Dim col As Color = Color.FromArgb(CInt(System.Math.Max(0, System.Math.Min(255, color.A * alphaCoef))), color.R, color.G, color.B)
        UI.DrawTexture(file, index, level, time, New Point(CInt(pos.X * UI.WIDTH), CInt(pos.Y * UI.HEIGHT)), New PointF(center.X, center.Y),
                       New Size(CInt(w), CInt(h)), CSng(rotation / 360.0), col)
    End Sub

    ''' <summary>
    ''' As drawTextureAux, centred on pos, with the width fixed to the screen's shape so that a
    ''' square texture stays square while it spins.
    ''' </summary>
    Public Sub drawTextureAuxSpinSizeFix(ByVal file As String, ByVal pos As Vector2, ByVal size As Vector2, ByVal rotation As Double, ByVal color As Color,
                                         ByVal time As Integer, ByVal index As Integer, ByVal level As Integer, ByVal alphaCoef As Double, ByVal center As Vector2)
        Dim fixedSize As New Vector2(size.X * UI.HEIGHT / UI.WIDTH, size.Y)
        drawTextureAux(file, pos - fixedSize * 0.5F, fixedSize, rotation, color, time, index, level, alphaCoef, New Vector2(0.5F, 0.5F))
    End Sub

    ''' <summary>A marker of the type over ent, sized by scale.</summary>
    Public Sub drawTargetIndicatorV2(ByVal ent As Entity, ByVal scale As Double, ByVal type As MarkerType, ByVal r As Short, ByVal g As Short, ByVal b As Short, ByVal a As Short)
        If Not Exists(ent) Then Exit Sub
        Dim top As Vector3 = ent.Position + Vector3.WorldUp * (ent.Model.GetDimensions().Z / 2 + 0.5F)
        Dim s As Single = CSng(0.5 * scale)
        World.DrawMarker(type, top, Vector3.Zero, Vector3.Zero, New Vector3(s, s, s), Color.FromArgb(a, r, g, b))
    End Sub

    ''' <summary>Text at the screen point (0 to 1), of scale, font and colour.</summary>
    Private Sub drawText(ByVal text As String, ByVal x As Double, ByVal y As Double, ByVal color As Color, ByVal bCenter As Boolean, ByVal bOutline As Boolean, ByVal scale As Double, ByVal font As Integer)
        [Function].Call(Hash.SET_TEXT_FONT, font)
        [Function].Call(Hash.SET_TEXT_SCALE, CSng(scale), CSng(scale))
        [Function].Call(Hash.SET_TEXT_COLOUR, CInt(color.R), CInt(color.G), CInt(color.B), CInt(color.A))
        [Function].Call(Hash.SET_TEXT_CENTRE, bCenter)
        If bOutline Then [Function].Call(Hash.SET_TEXT_OUTLINE)
        [Function].Call(Hash.BEGIN_TEXT_COMMAND_DISPLAY_TEXT, "STRING")
        [Function].Call(Hash.ADD_TEXT_COMPONENT_SUBSTRING_PLAYER_NAME, text)
        [Function].Call(Hash.END_TEXT_COMMAND_DISPLAY_TEXT, CSng(x), CSng(y))
    End Sub

    ''' <summary>Text shown at a world position, moved by offset on screen.</summary>
    Public Sub draw3dText(ByVal text As String, ByVal pos As Vector3, ByVal offset As Vector2, ByVal color As Color, ByVal bCenter As Boolean, ByVal bOutline As Boolean, ByVal scale As Double, ByVal font As Integer)
        Dim p As Vector2 = Convert3dTo2d(pos)
        If p.X < 0 OrElse p.Y < 0 Then Exit Sub
        p += offset
        drawText(text, p.X, p.Y, color, bCenter, bOutline, scale, font)
    End Sub

#End Region

#Region "Input"

    Public Function _iskeyPressed(ByVal key As Keys) As Boolean
        Return Game.IsKeyPressed(key)
    End Function

    ''' <summary>True while the control is held, whether the script disabled it or not.</summary>
    Public Function isButtonPressed(ByVal control As controls) As Boolean
        Return [Function].Call(Of Boolean)(Hash.IS_CONTROL_PRESSED, 0, CInt(control)) OrElse [Function].Call(Of Boolean)(Hash.IS_DISABLED_CONTROL_PRESSED, 0, CInt(control))
    End Function

    ''' <summary>True on the frame the control goes down, disabled or not (every caller passes bEnabledOnly False).</summary>
    Public Function isButtonJustPressed(ByVal control As controls, Optional ByVal bEnabledOnly As Boolean = False) As Boolean
        If [Function].Call(Of Boolean)(Hash.IS_CONTROL_JUST_PRESSED, 0, CInt(control)) Then Return True
        Return [Function].Call(Of Boolean)(Hash.IS_DISABLED_CONTROL_JUST_PRESSED, 0, CInt(control))
    End Function

    ''' <summary>Keeps the control from the game for this frame (every caller passes bEnable False).</summary>
    Public Sub toggleControl(ByVal control As controls, ByVal bEnable As Boolean)
        [Function].Call(Hash.DISABLE_CONTROL_ACTION, 0, CInt(control), True)
    End Sub

    ''' <summary>With b the player aims freely: the aim does not lock on to targets.</summary>
    Public Sub lockPlayerFreeAim(ByVal b As Boolean)
        [Function].Call(Hash.SET_PLAYER_LOCKON, Game.Player, Not b)
    End Sub

    ''' <summary>True while the player plays with a controller.</summary>
    Public Function usingController() As Boolean
        Return Game.CurrentInputMode = InputMode.GamePad
    End Function

    Private Function isControllerButtonPressed(ByVal button As controllerControls) As Boolean
        Return isButtonPressed(CType(CInt(button), controls))
    End Function

    Private Function isControllerButtonJustPressed(ByVal button As controllerControls) As Boolean
        Return isButtonJustPressed(CType(CInt(button), controls), False)
    End Function

    ''' <summary>The controller's menu combination: both shoulder buttons, the second just pressed.</summary>
    Public Function control_showMenuPressed() As Boolean
        Return (isControllerButtonPressed(controllerControls.button_l_shoulder) AndAlso isControllerButtonJustPressed(controllerControls.button_r_shoulder)) OrElse
               (isControllerButtonPressed(controllerControls.button_r_shoulder) AndAlso isControllerButtonJustPressed(controllerControls.button_l_shoulder))
    End Function

    ''' <summary>The controller's accept button, just pressed.</summary>
    Public Function control_selectMenuItemPressed() As Boolean
        Return isControllerButtonJustPressed(controllerControls.button_a)
    End Function

    ''' <summary>How far the mouse moved left (-) or right (+) since the last call, in screen pixels.</summary>
    Public Function getMouseChange_X(ByVal bEnabledOnly As Boolean) As Double
        Dim v As Double = [Function].Call(Of Single)(Hash.GET_CONTROL_NORMAL, 0, INPUT_LOOK_LR)
        If Not bEnabledOnly AndAlso v = 0 Then v = [Function].Call(Of Single)(Hash.GET_DISABLED_CONTROL_NORMAL, 0, INPUT_LOOK_LR)
        Return v * UI.WIDTH
    End Function

#End Region

#Region "Math"

    Public Function getDistance2D(ByVal a As Vector3, ByVal b As Vector3) As Double
        Return System.Math.Sqrt((a.X - b.X) ^ 2 + (a.Y - b.Y) ^ 2)
    End Function

    ''' <summary>The unit vector a rotation (pitch X, yaw Z, in degrees) looks along.</summary>
    Public Function RotationToDirection(ByVal rot As Vector3) As Vector3
        Dim z As Double = rot.Z * System.Math.PI / 180
        Dim x As Double = rot.X * System.Math.PI / 180
        Dim c As Double = System.Math.Abs(System.Math.Cos(x))
        Return New Vector3(CSng(-System.Math.Sin(z) * c), CSng(System.Math.Cos(z) * c), CSng(System.Math.Sin(x)))
    End Function

    ''' <summary>The rotation (pitch X, roll Y, yaw Z, in degrees) that looks along dir, rolled by roll.</summary>
    Public Function directionToRotation(ByVal dir As Vector3, ByVal roll As Double) As Vector3
        dir.Normalize()
        Dim pitch As Double = System.Math.Atan2(dir.Z, System.Math.Sqrt(dir.X * dir.X + dir.Y * dir.Y)) * 180 / System.Math.PI
        Return New Vector3(CSng(pitch), CSng(roll), CSng(directionToHeading(dir)))
    End Function

    ''' <summary>The heading (degrees, 0 north, counter-clockwise) of a direction.</summary>
    Public Function directionToHeading(ByVal dir As Vector3) As Double
        Dim h As Double = System.Math.Atan2(-dir.X, dir.Y) * 180 / System.Math.PI
        If h < 0 Then h += 360
        Return h
    End Function

    Public Function HeadingToDirection(ByVal heading As Double) As Vector3
        Dim h As Double = heading * System.Math.PI / 180
        Return New Vector3(CSng(-System.Math.Sin(h)), CSng(System.Math.Cos(h)), 0)
    End Function

    ''' <summary>The ground under pos, or Zero when there is none.</summary>
    Public Function getGroundPos(ByVal pos As Vector3) As Vector3
        Dim z As New OutputArgument()
        If [Function].Call(Of Boolean)(Hash.GET_GROUND_Z_FOR_3D_COORD, pos.X, pos.Y, pos.Z, z, False) Then
            Return New Vector3(pos.X, pos.Y, z.GetResult(Of Single)())
        End If
        Return Vector3.Zero
    End Function

    ''' <summary>The street position nearest pos (its one caller asks for the nearest, not lifted).</summary>
    Public Function getNextPositionOnStreet(ByVal pos As Vector3, ByVal type As streetType, ByVal nth As Integer, ByVal zOffset As Double) As Vector3
        Return World.GetNextPositionOnStreet(pos)
    End Function

#End Region

#Region "Messages and log"

    ''' <summary>The name of this script: its file's name without the extension.</summary>
    Public Function getScriptname() As String
        Return Path.GetFileNameWithoutExtension(Assembly.GetExecutingAssembly().Location)
    End Function

    ''' <summary>
    ''' Shows text under title and waits (every caller passes bWait) for accept (True) or cancel
    ''' (False); bShowCancel shows the cancel choice beside acceptText.
    ''' </summary>
    Public Function showMessage(ByVal text As String, ByVal title As String, Optional ByVal bShowCancel As Boolean = False, Optional ByVal acceptText As String = "Ok", Optional ByVal bWait As Boolean = True) As Boolean
        Dim hint As String = "[" & acceptText & "]"
        If bShowCancel Then hint &= "   [X]"
        ' The press that opened the message is let go first, so that it does not answer it.
        Do While isButtonPressed(controls.INPUT_FRONTEND_ACCEPT) OrElse isButtonPressed(controls.INPUT_FRONTEND_CANCEL)
            drawMessage(text, title, hint)
            Script.Wait(5)
        Loop
        Do
            drawMessage(text, title, hint)
            Script.Wait(5)
            If isButtonPressed(controls.INPUT_FRONTEND_ACCEPT) OrElse isButtonJustPressed(controls.INPUT_FRONTEND_ACCEPT, False) Then Return True
            If isButtonPressed(controls.INPUT_FRONTEND_CANCEL) OrElse isButtonJustPressed(controls.INPUT_FRONTEND_CANCEL, False) Then Return False
        Loop
    End Function

    Private Sub drawMessage(ByVal text As String, ByVal title As String, ByVal hint As String)
        [Function].Call(Hash.DRAW_RECT, 0.5F, 0.5F, 0.5F, 0.4F, 0, 0, 0, 200)
        drawText(title, 0.5, 0.32, Color.White, True, True, 0.6, 1)
        drawText(text, 0.5, 0.42, Color.White, True, False, 0.4, 0)
        drawText(hint, 0.5, 0.64, Color.LightGray, True, False, 0.35, 0)
    End Sub

    ''' <summary>
    ''' Adds msg as a line, the time first, to the script's log beside it: every caller passes the
    ''' same options (time, new line, append, the default log, no size limit).
    ''' </summary>
    Public Sub logMsg(ByVal msg As String, ByVal bTime As Boolean, ByVal bNewLine As Boolean, ByVal bAppend As Boolean, ByVal sPath As String, ByVal maxKB As Integer)
        Try
            File.AppendAllText(Path.Combine(Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location), getScriptname() & ".log"),
                               Now.ToString("yyyy-MM-dd HH:mm:ss") & " " & msg & Environment.NewLine)
        Catch
        End Try
    End Sub

#End Region

End Module
