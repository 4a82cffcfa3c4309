' Stand-in for the game's natives behind GTA.Native.Function.Call: each Hash that the script calls is
' answered from the world in ScriptHost.Host; any other hash does nothing and returns the default.
Imports System.Globalization
Imports GTA
Imports GTA.Math
Imports GTA.Native

Namespace ScriptHost

Public NotInheritable Class Natives

    Private Shared _args As InputArgument()
    Private Shared _text As New Text.StringBuilder

#Region "Arguments"
    Private Shared Function Arg(i As Integer) As Object
        If _args Is Nothing OrElse i >= _args.Length OrElse _args(i) Is Nothing Then Return Nothing
        Return _args(i).Value
    End Function
    Private Shared Function E(i As Integer) As Entity
        Dim v As Object = Arg(i)
        If TypeOf v Is Entity Then Return If(DirectCast(v, Entity)._exists, DirectCast(v, Entity), Nothing)
        If TypeOf v Is Player Then Return Host.PlayerPed
        If TypeOf v Is Integer Then Return Host.GetEntity(CInt(v))
        Return Nothing
    End Function
    Private Shared Function P(i As Integer) As Ped
        Return TryCast(E(i), Ped)
    End Function
    Private Shared Function I(n As Integer) As Integer
        Dim v As Object = Arg(n)
        If v Is Nothing Then Return 0
        If TypeOf v Is Boolean Then Return If(CBool(v), 1, 0)
        If TypeOf v Is Entity Then Return DirectCast(v, Entity).Handle
        If TypeOf v Is Player Then Return DirectCast(v, Player).Handle
        If TypeOf v Is UInteger OrElse TypeOf v Is ULong OrElse TypeOf v Is Long Then
            ' A hash written unsigned keeps its 32 bits.
            Dim d As Decimal = CDec(v) Mod 4294967296D
            If d < 0 Then d += 4294967296D
            Return BitConverter.ToInt32(BitConverter.GetBytes(CUInt(d)), 0)
        End If
        Return CInt(System.Convert.ToDouble(v, CultureInfo.InvariantCulture))
    End Function
    Private Shared Function S(n As Integer) As Single
        Dim v As Object = Arg(n)
        If v Is Nothing OrElse TypeOf v Is Entity OrElse TypeOf v Is Player Then Return 0
        Return System.Convert.ToSingle(v, CultureInfo.InvariantCulture)
    End Function
    Private Shared Function B(n As Integer) As Boolean
        Dim v As Object = Arg(n)
        If v Is Nothing Then Return False
        If TypeOf v Is Boolean Then Return CBool(v)
        Return System.Convert.ToDouble(v, CultureInfo.InvariantCulture) <> 0
    End Function
    Private Shared Function T(n As Integer) As String
        Dim v As Object = Arg(n)
        Return If(v Is Nothing, "", v.ToString())
    End Function
    Private Shared Function V(n As Integer) As Vector3
        Return New Vector3(S(n), S(n + 1), S(n + 2))
    End Function
    Private Shared Sub Out(n As Integer, value As Object)
        Dim o As OutputArgument = TryCast(Arg(n), OutputArgument)
        If o IsNot Nothing Then o.Value = value
    End Sub

    ' A native's answer as the caller's type: entities as handles for numbers, handles as entities.
    Public Shared Function Convert(Of TResult)(value As Object) As TResult
        If value Is Nothing Then Return Nothing
        If TypeOf value Is TResult Then Return DirectCast(value, TResult)
        If GetType(Entity).IsAssignableFrom(GetType(TResult)) Then
            Dim ent As Entity = If(TypeOf value Is Entity, DirectCast(value, Entity), Host.GetEntity(System.Convert.ToInt32(value)))
            Return If(TypeOf ent Is TResult, DirectCast(CObj(ent), TResult), Nothing)
        End If
        If TypeOf value Is Entity Then value = DirectCast(value, Entity).Handle
        Return DirectCast(System.Convert.ChangeType(value, GetType(TResult), CultureInfo.InvariantCulture), TResult)
    End Function
#End Region

    Public Shared Function Invoke(hash As Hash, args As InputArgument()) As Object
        _args = args
        Select Case hash
#Region "Named in src/"
            Case Hash.SET_ENTITY_MAX_SPEED
                If E(0) IsNot Nothing Then E(0)._maxSpeed = S(1)
            Case Hash.SET_PED_GRAVITY, Hash.SET_VEHICLE_GRAVITY
                If E(0) IsNot Nothing Then E(0).HasGravity = B(1)
            Case Hash.SET_VEHICLE_DAMAGE
                ' Dents only: the body's health is not kept.
            Case Hash.GET_PED_LAST_DAMAGE_BONE
                If P(0) Is Nothing OrElse P(0)._lastDamageBone = 0 Then Return False
                Out(1, P(0)._lastDamageBone)
                Return True
            Case Hash.CLEAR_PED_LAST_DAMAGE_BONE
                If P(0) IsNot Nothing Then P(0)._lastDamageBone = 0
            Case Hash.HAS_ENTITY_COLLIDED_WITH_ANYTHING
                Return E(0) IsNot Nothing AndAlso E(0)._collided
            Case Hash.SET_ENTITY_RECORDS_COLLISIONS
                If E(0) IsNot Nothing AndAlso Not B(1) Then E(0)._collided = False
            Case Hash.SET_PED_DESIRED_HEADING
                If P(0) IsNot Nothing Then P(0).Heading = S(1)
            Case Hash.SET_PLAYER_LOCKON
                Host.Player.LockOn = B(1)
            Case Hash.START_SCRIPT_FIRE
                Host.Say("fire at " & V(0).ToString())
                Return Host.NewHandle()
            Case Hash.START_VEHICLE_HORN
                If E(0) IsNot Nothing Then Host.Say("horn " & Host.Describe(E(0)))
#End Region
#Region "Controls: (group, control)"
            ' The group argument (0) is ignored: only the control number picks the input.
            Case Hash.IS_CONTROL_PRESSED
                Return Not Host.IsControlDisabled(I(1)) AndAlso Host.IsControlPressed(I(1))
            Case Hash.IS_CONTROL_JUST_PRESSED
                Return Not Host.IsControlDisabled(I(1)) AndAlso Host.IsControlJustPressed(I(1))
            Case Hash.IS_DISABLED_CONTROL_PRESSED
                Return Host.IsControlPressed(I(1))
            Case Hash.IS_DISABLED_CONTROL_JUST_PRESSED
                Return Host.IsControlJustPressed(I(1))
            Case Hash.GET_CONTROL_NORMAL
                ' Only 0 or 1 comes back, from the pressed state, where the game gives an analog
                ' value for sticks and triggers.
                Return If(Not Host.IsControlDisabled(I(1)) AndAlso Host.IsControlPressed(I(1)), 1.0F, 0.0F)
            Case Hash.GET_DISABLED_CONTROL_NORMAL
                Return If(Host.IsControlPressed(I(1)), 1.0F, 0.0F)
            Case Hash.DISABLE_CONTROL_ACTION
                Host._disabled.Add(I(1))
#End Region
#Region "Animations"
            Case Hash.REQUEST_ANIM_DICT
            ' Nothing is streamed: every dictionary counts as loaded at once, even one never
            ' requested, where the game answers false until loading ends.
            Case Hash.HAS_ANIM_DICT_LOADED
                Return True
            Case Hash.TASK_PLAY_ANIM
                ' (ped, dict, name, blendIn, blendOut, duration ms or -1, flags (1 = loop), start phase, ...)
                Host.PlayAnim(E(0), T(1), T(2), I(6), S(7), I(5), 1)
            Case Hash.IS_ENTITY_PLAYING_ANIM
                Return Host.FindAnim(E(0), T(1), T(2)) IsNot Nothing
            Case Hash.STOP_ANIM_TASK
                Dim a = Host.FindAnim(E(0), T(1), T(2))
                If a IsNot Nothing Then a.Playing = False
            Case Hash.GET_ENTITY_ANIM_CURRENT_TIME
                Dim a = Host.FindAnim(E(0), T(1), T(2))
                Return If(a Is Nothing, 0.0F, a.Time)
            Case Hash.SET_ENTITY_ANIM_CURRENT_TIME
                Dim a = Host.FindAnim(E(0), T(1), T(2))
                If a IsNot Nothing Then a.Time = S(3)
            Case Hash.SET_ENTITY_ANIM_SPEED
                Dim a = Host.FindAnim(E(0), T(1), T(2))
                If a IsNot Nothing Then a.Speed = S(3)
            ' Does nothing here, where the game restores the ped's default movement clipset.
            Case Hash.RESET_PED_MOVEMENT_CLIPSET
#End Region
#Region "Particle effects"
            Case Hash.REQUEST_NAMED_PTFX_ASSET
            ' Assets count as loaded at once, as animation dictionaries do above.
            Case Hash.HAS_NAMED_PTFX_ASSET_LOADED
                Return True
            Case Hash.USE_PARTICLE_FX_ASSET
                Host._ptfxAsset = T(0)
            Case Hash.START_PARTICLE_FX_NON_LOOPED_ON_ENTITY
                ' (name, entity, ox, oy, oz, rx, ry, rz, scale, ...)
                If E(1) Is Nothing Then Return False
                Host.StartParticles(Host._ptfxAsset, T(0), E(1), V(2), 0, S(8), False)
                Return True
            Case Hash.START_PARTICLE_FX_NON_LOOPED_ON_PED_BONE
                ' (name, ped, ox, oy, oz, rx, ry, rz, bone, scale, ...)
                If E(1) Is Nothing Then Return False
                Host.StartParticles(Host._ptfxAsset, T(0), E(1), V(2), I(8), S(9), False)
                Return True
            Case Hash.START_PARTICLE_FX_LOOPED_ON_ENTITY
                If E(1) Is Nothing Then Return 0
                Return Host.StartParticles(Host._ptfxAsset, T(0), E(1), V(2), 0, S(8), True)
            Case Hash.START_PARTICLE_FX_LOOPED_ON_PED_BONE
                If E(1) Is Nothing Then Return 0
                Return Host.StartParticles(Host._ptfxAsset, T(0), E(1), V(2), I(8), S(9), True)
            Case Hash.STOP_PARTICLE_FX_LOOPED, Hash.REMOVE_PARTICLE_FX
                Dim fx = Host.FindParticles(I(0))
                If fx IsNot Nothing Then fx.Active = False
            Case Hash.REMOVE_PARTICLE_FX_IN_RANGE
                For Each fx In Host.Particles
                    Dim at As Vector3 = If(fx.Entity IsNot Nothing, fx.Entity.Position, fx.Position)
                    If at.DistanceTo(V(0)) <= S(3) Then fx.Active = False
                Next
            Case Hash.SET_PARTICLE_FX_LOOPED_COLOUR
                Dim fx = Host.FindParticles(I(0))
                If fx IsNot Nothing Then fx.Color = V(1)
            Case Hash.SET_PARTICLE_FX_LOOPED_ALPHA
                Dim fx = Host.FindParticles(I(0))
                If fx IsNot Nothing Then fx.Alpha = S(1)
            Case Hash.SET_PARTICLE_FX_LOOPED_SCALE
                Dim fx = Host.FindParticles(I(0))
                If fx IsNot Nothing Then fx.Scale = S(1)
            Case Hash.SET_PARTICLE_FX_LOOPED_OFFSETS
                Dim fx = Host.FindParticles(I(0))
                If fx IsNot Nothing Then fx.Position = V(1)
#End Region
#Region "Sounds"
            Case Hash.RELEASE_SOUND_ID
            Case Hash.PLAY_SOUND_FROM_ENTITY
                ' (id, name, entity, set, ...)
                Host.PlaySound(I(0), T(1), T(3), E(2), If(E(2) Is Nothing, Vector3.Zero, E(2).Position))
            Case Hash.STOP_SOUND
                For Each snd In Host.Sounds
                    If snd.Id = I(0) Then snd.Playing = False
                Next
#End Region
#Region "Timecycle"
            Case Hash.SET_TIMECYCLE_MODIFIER
                If Host.TimeCycle <> T(0) Then Host.Say("timecycle " & T(0))
                Host.TimeCycle = T(0)
            Case Hash.SET_TIMECYCLE_MODIFIER_STRENGTH
                Host.TimeCycleStrength = S(0)
            Case Hash.CLEAR_TIMECYCLE_MODIFIER
                If Host.TimeCycle <> "" Then Host.Say("timecycle cleared")
                Host.TimeCycle = ""
#End Region
#Region "Text and drawing"
            ' Text style calls are ignored: only the text itself reaches Host.Drawn.
            Case Hash.SET_TEXT_FONT, Hash.SET_TEXT_SCALE, Hash.SET_TEXT_COLOUR, Hash.SET_TEXT_CENTRE, Hash.SET_TEXT_OUTLINE, Hash.SET_TEXT_DROPSHADOW
            Case Hash.BEGIN_TEXT_COMMAND_DISPLAY_TEXT
                _text.Clear()
            Case Hash.ADD_TEXT_COMPONENT_SUBSTRING_PLAYER_NAME
                _text.Append(T(0))
            Case Hash.END_TEXT_COMMAND_DISPLAY_TEXT
                Host.Drawn("text: " & _text.ToString())
                _text.Clear()
            Case Hash.DRAW_RECT
                Host.Drawn("rect " & Host.F(S(0)) & "," & Host.F(S(1)))
            Case Hash.GET_SCREEN_COORD_FROM_WORLD_COORD
                ' (x, y, z, out screenX, out screenY): a plain perspective from the camera that renders.
                Dim cam As Camera = World.RenderingCamera
                ' There is no field of view, unlike the game's camera projection: a point as far
                ' to the side as in front lands on the edge. For example, Dot(d, right) = 5 at
                ' depth 5 gives sx = 0.5 + 1 × 0.5 = 1. The height is scaled by a fixed 16/9, and
                ' a point within 0.1 in front gives False without writing the outputs.
                Dim d As Vector3 = V(0) - If(cam Is Nothing, GameplayCamera.Position, cam.Position)
                Dim fwd As Vector3 = If(cam Is Nothing, GameplayCamera.Direction, cam.Direction)
                Dim depth As Single = Vector3.Dot(d, fwd)
                If depth <= 0.1 Then Return False
                Dim right As Vector3 = Vector3.Normalize(Vector3.Cross(fwd, Vector3.WorldUp))
                Dim up As Vector3 = Vector3.Cross(right, fwd)
                Dim sx As Single = 0.5F + Vector3.Dot(d, right) / depth * 0.5F
                Dim sy As Single = 0.5F - Vector3.Dot(d, up) / depth * 0.5F * 16 / 9
                Out(3, sx) : Out(4, sy)
                Return sx >= 0 AndAlso sx <= 1 AndAlso sy >= 0 AndAlso sy <= 1
#End Region
#Region "Entities, peds and vehicles"
            Case Hash.SET_PED_TO_RAGDOLL
                ' (ped, time ms, ...)
                If P(0) IsNot Nothing Then P(0)._ragdollUntil = Host.GameTime + System.Math.Max(I(1), I(2))
                Return True
            Case Hash.ATTACH_ENTITY_TO_ENTITY
                ' (entity, to, bone, x, y, z, rx, ry, rz, p9, soft pinning, collision, ...)
                If E(0) IsNot Nothing AndAlso E(1) IsNot Nothing Then E(0).AttachTo(E(1), I(2), V(3), V(6)) : E(0)._attachNoCollision = Not B(11)
            Case Hash.ATTACH_ENTITY_TO_ENTITY_PHYSICALLY
                ' (entity, to, bone, to's bone, x, y, z, to's x, y, z, rx, ry, rz, ...)
                If E(0) IsNot Nothing AndAlso E(1) IsNot Nothing Then E(0).AttachTo(E(1), I(3), V(4), V(10))
            Case Hash.SET_ENTITY_COLLISION
                If E(0) IsNot Nothing Then E(0).HasCollision = B(1)
            ' Both are accepted and ignored here, where the game turns off collision between the
            ' two entities or sets the damage proofs.
            Case Hash.SET_ENTITY_NO_COLLISION_ENTITY, Hash.SET_ENTITY_PROOFS
            Case Hash.SET_ENTITY_ROTATION
                If E(0) IsNot Nothing Then E(0).Rotation = V(1)
            Case CType(&HB6FBFD079B8D0596UL, Hash)
                ' (entity, p1), written raw in src/: how whole the entity still is, its health over its
                ' max health (1 unharmed); src/ lifts a lamp pole only above 0.5.
                If E(0) Is Nothing OrElse E(0).MaxHealth <= 0 Then Return 0.0F
                Return CSng(E(0).Health / E(0).MaxHealth)
            Case Hash.GET_GROUND_Z_FOR_3D_COORD
                ' (x, y, z, out groundZ, ...)
                If S(2) < Host.GroundZ Then Return False
                Out(3, Host.GroundZ)
                Return True
            Case Hash.GET_PED_BONE_INDEX
                ' The bone id comes back unchanged as the index, where the game maps the id to the
                ' ped's skeleton index.
                Return I(1)
            Case Hash.ADD_EXPLOSION
                ' (x, y, z, type, damage scale, audible, invisible, camera shake)
                Host.Explosion(V(0), S(4))
            Case Hash.ADD_OWNED_EXPLOSION
                ' (owner, x, y, z, type, damage scale, audible, invisible, camera shake)
                Host.Explosion(V(1), S(5))
            Case Hash.ADD_DECAL
                ' A decal is drawn only: its handle is kept for REMOVE_DECAL.
                Return Host.NewHandle()
            Case Hash.SHOOT_SINGLE_BULLET_BETWEEN_COORDS
                ' (from x, y, z, to x, y, z, damage, ..., owner at 9)
                Host.Bullet(V(0), V(3), I(6), E(9))
            Case Hash.HAS_ENTITY_CLEAR_LOS_TO_ENTITY
                If E(0) Is Nothing OrElse E(1) Is Nothing Then Return False
                Return Not Host.Cast(E(0).Position, E(1).Position, 0, IntersectOptions.Map, Nothing).DitHitAnything
            Case Hash.HAS_ENTITY_BEEN_DAMAGED_BY_ENTITY
                Return E(0) IsNot Nothing AndAlso E(1) IsNot Nothing AndAlso E(0)._lastDamager Is E(1)
            Case Hash.CLEAR_ENTITY_LAST_DAMAGE_ENTITY
                If E(0) IsNot Nothing Then E(0)._lastDamager = Nothing
            Case Hash.APPLY_DAMAGE_TO_PED
                If P(0) IsNot Nothing Then P(0).Health -= I(1)
            Case Hash.CREATE_PED_INSIDE_VEHICLE
                ' (vehicle, ped type, model, seat, ...)
                Dim veh As Vehicle = TryCast(E(0), Vehicle)
                If veh Is Nothing Then Return 0
                Dim created As Ped = DirectCast(Host.CreateEntity("ped", New Model(I(2)), veh.Position, veh.Heading), Ped)
                created._vehicle = veh
                Return created
#End Region
        End Select
        Return Nothing
    End Function

End Class

End Namespace
