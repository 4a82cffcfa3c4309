' Stand-in for the script host's entities (GTA.Entity, Ped, Vehicle, Prop), models, blips and
' cameras. An entity's state lives in its object: one object per handle, kept by ScriptHost.Host.
Imports GTA.Math
Imports ScriptHost

Namespace GTA

    Public Partial Class Entity
        Public ReadOnly Property Handle As Integer
        Public ReadOnly Property Model As Model
        Friend _exists As Boolean = True
        Friend _position As Vector3
        Friend _rotation As Vector3
        Friend _health As Integer
        Friend _attachedTo As Entity
        Friend _attachOffset As Vector3
        Friend _attachRotation As Vector3
        ' Attached without collision: casts pass through it while it stays attached.
        Friend _attachNoCollision As Boolean
        Friend _maxSpeed As Single = -1
        Friend _collided As Boolean
        Friend _lastDamager As Entity

        Public Property Velocity As Vector3
        Public Property MaxHealth As Integer
        Public Property FreezePosition As Boolean
        Public Property HasGravity As Boolean = True
        Public Property HasCollision As Boolean = True
        Public Property Alpha As Integer = 255

        Friend Sub New(handle As Integer, model As Model, position As Vector3, health As Integer)
            Me.Handle = handle
            Me.Model = model
            _position = position
            _health = health
            MaxHealth = health
        End Sub

        ''' <summary>
        ''' Returns a flag kept in this object, where the game asks whether the handle still names a
        ''' live entity.
        ''' </summary>
        Public Function Exists() As Boolean
            Return _exists
        End Function

        Public Property Position As Vector3
            Get
                If _attachedTo IsNot Nothing Then Return _attachedTo.GetOffsetInWorldCoords(_attachOffset)
                Return _position
            End Get
            Set(value As Vector3)
                _position = value
            End Set
        End Property

        ' Pitch (X), roll (Y) and yaw (Z) in degrees; the yaw is the heading.
        Public Property Rotation As Vector3
            Get
                If _attachedTo IsNot Nothing Then Return _attachedTo.Rotation + _attachRotation
                Return _rotation
            End Get
            Set(value As Vector3)
                _rotation = value
            End Set
        End Property

        Public Property Heading As Single
            Get
                Return Rotation.Z
            End Get
            Set(value As Single)
                _rotation.Z = value
            End Set
        End Property

        Public Property Health As Integer
            Get
                Return _health
            End Get
            Set(value As Integer)
                Host.SetHealth(Me, value)
            End Set
        End Property

        Public ReadOnly Property IsDead As Boolean
            Get
                Return _health <= 0
            End Get
        End Property
        Public ReadOnly Property IsAlive As Boolean
            Get
                Return Not IsDead
            End Get
        End Property

        Public Property IsVisible As Boolean = True

        Public Sub ResetAlpha()
            Alpha = 255
        End Sub

        Public Sub Delete()
            Host.DeleteEntity(Me)
        End Sub

        ''' <summary>
        ''' Does nothing here, unlike the game, where it hands the entity back to the game to clean
        ''' up.
        ''' </summary>
        Public Sub MarkAsNoLongerNeeded()
        End Sub

        ' The entity's own frame: +Y front, +X right, +Z up, turned by the heading.
        Public Function GetOffsetInWorldCoords(offset As Vector3) As Vector3
            ' Turns the offset by the heading alone, so pitch and roll are ignored, unlike the
            ' game; at heading 90 an offset of (0, 1, 0) lands 1 along negative X.
            Dim h As Double = Heading * System.Math.PI / 180
            Dim right As New Vector3(CSng(System.Math.Cos(h)), CSng(System.Math.Sin(h)), 0)
            Dim front As New Vector3(CSng(-System.Math.Sin(h)), CSng(System.Math.Cos(h)), 0)
            Return Position + right * offset.X + front * offset.Y + Vector3.WorldUp * offset.Z
        End Function

        ''' <summary>
        ''' The inverse of GetOffsetInWorldCoords, likewise by heading only; the height difference
        ''' comes back unturned.
        ''' </summary>
        Public Function GetOffsetFromWorldCoords(worldCoords As Vector3) As Vector3
            Dim h As Double = Heading * System.Math.PI / 180
            Dim right As New Vector3(CSng(System.Math.Cos(h)), CSng(System.Math.Sin(h)), 0)
            Dim front As New Vector3(CSng(-System.Math.Sin(h)), CSng(System.Math.Cos(h)), 0)
            Dim d As Vector3 = worldCoords - Position
            Return New Vector3(Vector3.Dot(d, right), Vector3.Dot(d, front), d.Z)
        End Function

        ' A bone named by text (a vehicle's wheel, say) sits at the entity's position.
        Public Function GetBoneIndex(boneName As String) As Integer
            ' Any name that is not Nothing gives 0 to 999 from its string hash, so -1 for a bone
            ' the model lacks never comes back, unlike the game.
            Return If(boneName Is Nothing, -1, System.Math.Abs(boneName.GetHashCode() Mod 1000))
        End Function
        Public Function GetBoneCoord(boneName As String) As Vector3
            Return Position
        End Function

        ' A force acts for one frame of game time (every entity weighs one unit).
        Public Sub ApplyForce(direction As Vector3, Optional rotation As Vector3 = Nothing)
            ' The rotation argument is ignored, so the force gives no spin, unlike the game.
            Velocity += direction * (Host.FrameMs / 1000.0F * Host.TimeScale)
        End Sub
        Public Sub ApplyForceRelative(direction As Vector3, Optional rotation As Vector3 = Nothing)
            ' Here too the rotation is ignored; the direction is first turned by the heading, as
            ' in GetOffsetInWorldCoords.
            Velocity += (GetOffsetInWorldCoords(direction) - Position) * (Host.FrameMs / 1000.0F * Host.TimeScale)
        End Sub

        ''' <summary>
        ''' Only a ped's bone index moves the attach point, through BoneOffset; for a vehicle or
        ''' prop the index is ignored, unlike the game, which attaches to that bone.
        ''' </summary>
        Public Sub AttachTo(entity As Entity, boneIndex As Integer, Optional position As Vector3 = Nothing, Optional rotation As Vector3 = Nothing)
            Dim offset As Vector3 = position
            If TypeOf entity Is Ped Then offset += Ped.BoneOffset(boneIndex)
            _attachedTo = entity
            _attachOffset = offset
            _attachRotation = rotation
            _attachNoCollision = False
        End Sub
        Public Sub Detach()
            If _attachedTo IsNot Nothing Then
                _position = Position
                _rotation = Rotation
                _attachedTo = Nothing
            End If
        End Sub
        Public Function IsAttached() As Boolean
            Return _attachedTo IsNot Nothing
        End Function
        Public Function IsAttachedTo(entity As Entity) As Boolean
            Return _attachedTo IsNot Nothing AndAlso entity IsNot Nothing AndAlso _attachedTo.Handle = entity.Handle
        End Function
        Public Function GetEntityAttachedTo() As Entity
            Return _attachedTo
        End Function

        ' Two entities touch when their bounding spheres meet.
        Public Function IsTouching(entity As Entity) As Boolean
            Return entity IsNot Nothing AndAlso entity._exists AndAlso Position.DistanceTo(entity.Position) <= Radius + entity.Radius
        End Function

        Friend ReadOnly Property Radius As Single
            Get
                Return Model.GetDimensions().Length() / 2
            End Get
        End Property

        ' Seen when in front of the gameplay camera and within 300 of it.
        Public ReadOnly Property IsOnScreen As Boolean
            Get
                Dim d As Vector3 = Position - GameplayCamera.Position
                Return IsVisible AndAlso d.Length() < 300 AndAlso Vector3.Dot(d, GameplayCamera.Direction) > 0
            End Get
        End Property

        ' The ground has no water.
        Public ReadOnly Property IsInWater As Boolean
            Get
                Return False
            End Get
        End Property

        Public ReadOnly Property HeightAboveGround As Single
            Get
                ' The ground is one flat height (Host.GroundZ), not the game's terrain, and the
                ' height is taken from the bottom of the model's box.
                Return Position.Z - Model.GetDimensions().Z / 2 - Host.GroundZ
            End Get
        End Property
        Public ReadOnly Property IsInAir As Boolean
            Get
                Return _attachedTo Is Nothing AndAlso HeightAboveGround > 0.1
            End Get
        End Property

        Public Function AddBlip() As Blip
            Return Host.AddBlip(Me, Position)
        End Function

        Public Overrides Function Equals(obj As Object) As Boolean
            Return TypeOf obj Is Entity AndAlso DirectCast(obj, Entity).Handle = Handle
        End Function
        Public Overrides Function GetHashCode() As Integer
            Return Handle
        End Function
        Public Overrides Function ToString() As String
            Return Host.Describe(Me)
        End Function
    End Class

    Public Partial Class Ped
        Inherits Entity
        Friend _ragdollUntil As Double
        Friend _vehicle As Vehicle
        Friend _lastDamageBone As Integer
        Friend _taskTarget As Vector3?
        Friend _taskSpeed As Single

        Friend Sub New(handle As Integer, model As Model, position As Vector3)
            MyBase.New(handle, model, position, 200)
            Task = New Tasks(Me)
            Weapons = New WeaponCollection()
            CurrentPedGroup = New PedGroup()
            CurrentPedGroup.Add(Me)
        End Sub

        Public ReadOnly Property Task As Tasks
        Public ReadOnly Property Weapons As WeaponCollection
        Public Property CurrentPedGroup As PedGroup
        Public Property RelationshipGroup As Integer
        Public Property AlwaysKeepTask As Boolean
        Public Property BlockPermanentEvents As Boolean
        Public Property CanSufferCriticalHits As Boolean = True
        Public Property IsFleeing As Boolean
        Public Property IsInCombat As Boolean
        Public Property IsInMeleeCombat As Boolean
        ' No climbing, getting up or getting into vehicles is played: these stay False.
        Public ReadOnly Property IsClimbing As Boolean
        Public ReadOnly Property IsGettingUp As Boolean
        Public ReadOnly Property IsGettingIntoAVehicle As Boolean

        Public ReadOnly Property IsRagdoll As Boolean
            Get
                Return IsDead OrElse Host.GameTime < _ragdollUntil
            End Get
        End Property
        Public ReadOnly Property IsFalling As Boolean
            Get
                Return IsInAir AndAlso Velocity.Z < -1
            End Get
        End Property

        Public ReadOnly Property CurrentVehicle As Vehicle
            Get
                If _vehicle IsNot Nothing AndAlso Not _vehicle._exists Then _vehicle = Nothing
                Return _vehicle
            End Get
        End Property
        Public Function IsInVehicle(Optional vehicle As Vehicle = Nothing) As Boolean
            Return CurrentVehicle IsNot Nothing AndAlso (vehicle Is Nothing OrElse vehicle.Handle = _vehicle.Handle)
        End Function

        Public Sub Kill()
            Health = 0
        End Sub

        ''' <summary>
        ''' Does nothing here; in the game it clears the ped's blood.
        ''' </summary>
        Public Sub ClearBloodDamage()
        End Sub

        Public Function GetBoneIndex(bone As Bone) As Integer
            ' Returns the bone id itself, where the game looks up that bone's index in the ped's
            ' skeleton.
            Return CInt(bone)
        End Function
        Public Function GetBoneCoord(bone As Bone, Optional offset As Vector3 = Nothing) As Vector3
            Return GetOffsetInWorldCoords(BoneOffset(CInt(bone)) + offset)
        End Function

        ' Where each bone sits from the ped's centre (1 above its feet); other bones sit at the centre.
        Friend Shared Function BoneOffset(boneId As Integer) As Vector3
            Select Case CType(boneId, Bone)
                Case Bone.SKEL_Head, Bone.IK_Head : Return New Vector3(0, 0, 0.7F)
                Case Bone.SKEL_Neck_1 : Return New Vector3(0, 0, 0.55F)
                Case Bone.SKEL_Spine0 : Return New Vector3(0, 0, 0)
                Case Bone.SKEL_Spine1 : Return New Vector3(0, 0, 0.1F)
                Case Bone.SKEL_Spine2 : Return New Vector3(0, 0, 0.2F)
                Case Bone.SKEL_Spine3 : Return New Vector3(0, 0, 0.35F)
                Case Bone.SKEL_L_UpperArm : Return New Vector3(-0.2F, 0, 0.4F)
                Case Bone.SKEL_R_UpperArm : Return New Vector3(0.2F, 0, 0.4F)
                Case Bone.SKEL_L_Forearm : Return New Vector3(-0.3F, 0, 0.15F)
                Case Bone.SKEL_R_Forearm : Return New Vector3(0.3F, 0, 0.15F)
                Case Bone.IK_L_Hand : Return New Vector3(-0.35F, 0.1F, -0.05F)
                Case Bone.IK_R_Hand, Bone.SKEL_R_Hand : Return New Vector3(0.35F, 0.1F, -0.05F)
                Case Bone.SKEL_L_Thigh : Return New Vector3(-0.1F, 0, -0.1F)
                Case Bone.SKEL_R_Thigh : Return New Vector3(0.1F, 0, -0.1F)
                Case Bone.SKEL_L_Calf : Return New Vector3(-0.1F, 0, -0.5F)
                Case Bone.SKEL_R_Calf : Return New Vector3(0.1F, 0, -0.5F)
                Case Bone.IK_L_Foot : Return New Vector3(-0.1F, 0.05F, -0.95F)
                Case Bone.SKEL_R_Foot, Bone.IK_R_Foot : Return New Vector3(0.1F, 0.05F, -0.95F)
                Case Bone.IK_Root : Return New Vector3(0, 0, -1)
            End Select
            Return Vector3.Zero
        End Function
    End Class

    ' A ped's tasks: walking and running move it toward a point, fleeing away from an entity.
    Public Partial Class Tasks
        Private ReadOnly _ped As Ped
        Friend Sub New(ped As Ped)
            _ped = ped
        End Sub
        Public Sub ClearAll()
            Host.ClearTasks(_ped)
        End Sub
        Public Sub ClearAllImmediately()
            ' Does the same as ClearAll here; in the game the immediate form also cuts off the
            ' current animation at once.
            Host.ClearTasks(_ped)
        End Sub
        Public Sub [GoTo](position As Vector3, Optional ignorePaths As Boolean = False, Optional timeout As Integer = -1)
            ' The ignorePaths and timeout arguments are ignored, unlike the game.
            _ped._taskTarget = position : _ped._taskSpeed = 1.5F
        End Sub
        Public Sub RunTo(position As Vector3, Optional ignorePaths As Boolean = False, Optional timeout As Integer = -1)
            _ped._taskTarget = position : _ped._taskSpeed = 5.0F
        End Sub
        Public Sub TurnTo(position As Vector3, Optional duration As Integer = -1)
            ' Turns at once and ignores the duration, unlike the game, where the ped turns over
            ' time.
            _ped.Heading = (position - _ped.Position).ToHeading()
        End Sub
        Public Sub TurnTo(target As Entity, Optional duration As Integer = -1)
            If target IsNot Nothing Then TurnTo(target.Position, duration)
        End Sub
        Public Sub ReactAndFlee(ped As Ped)
            _ped.IsFleeing = True
            If ped IsNot Nothing Then
                _ped._taskTarget = _ped.Position + Vector3.Normalize(_ped.Position - ped.Position) * 100
                _ped._taskSpeed = 5.0F
            End If
        End Sub
        Public Sub CruiseWithVehicle(vehicle As Vehicle, speed As Single, Optional drivingStyle As Integer = 0)
            ' Sets the velocity once to speed along the vehicle's heading; the driving style is
            ' ignored.
            If vehicle IsNot Nothing Then vehicle.Velocity = vehicle.GetOffsetInWorldCoords(Vector3.RelativeFront * speed) - vehicle.Position
        End Sub
        Public Sub Wait(duration As Integer)
            ' Only clears the walk or run target; the duration is ignored.
            _ped._taskTarget = Nothing
        End Sub
    End Class

    Public Partial Class WeaponCollection
        Public ReadOnly Given As New List(Of WeaponHash)
        Public Sub Give(weapon As WeaponHash, ammo As Integer, equipNow As Boolean, isAmmoLoaded As Boolean)
            ' Only records the weapon; ammo, equipNow and isAmmoLoaded are ignored, unlike the
            ' game.
            If Not Given.Contains(weapon) Then Given.Add(weapon)
        End Sub
        Public Sub RemoveAll()
            Given.Clear()
        End Sub
    End Class

    Public Partial Class PedGroup
        Private ReadOnly _members As New List(Of Ped)
        Public Sub Add(ped As Ped, Optional leader As Boolean = False)
            ' The leader flag is ignored.
            If Not Contains(ped) Then _members.Add(ped)
        End Sub
        Public Function Contains(ped As Ped) As Boolean
            Return ped IsNot Nothing AndAlso _members.Exists(Function(m) m.Handle = ped.Handle)
        End Function
    End Class

    Public Partial Class Vehicle
        Inherits Entity
        Public ReadOnly BrokenDoors As New List(Of VehicleDoor)
        Public ReadOnly SmashedWindows As New List(Of VehicleWindow)
        Friend Sub New(handle As Integer, model As Model, position As Vector3)
            MyBase.New(handle, model, position, 1000)
        End Sub
        Public Property EngineRunning As Boolean
        ' Speed along the vehicle's heading; setting it keeps the vertical velocity.
        Public Property Speed As Single
            Get
                Return Vector3.Dot(Velocity, GetOffsetInWorldCoords(Vector3.RelativeFront) - Position)
            End Get
            Set(value As Single)
                Dim v As Vector3 = (GetOffsetInWorldCoords(Vector3.RelativeFront) - Position) * value
                Velocity = New Vector3(v.X, v.Y, Velocity.Z)
            End Set
        End Property
        Public Property CurrentRPM As Single
        Public Property AlarmSounding As Boolean
        Public Sub BreakDoor(door As VehicleDoor)
            If Not BrokenDoors.Contains(door) Then BrokenDoors.Add(door)
        End Sub
        Public Sub SmashWindow(window As VehicleWindow)
            If Not SmashedWindows.Contains(window) Then SmashedWindows.Add(window)
        End Sub
        Public Sub StartAlarm()
            AlarmSounding = True
            Host.Say("alarm " & Host.Describe(Me))
        End Sub
        Public Sub Explode()
            ' Only reports the explosion and sets health to 0; this method makes none of the
            ' game's blast or its damage around the vehicle.
            Host.Say("explosion " & Host.Describe(Me))
            Health = 0
        End Sub
    End Class

    Public Partial Class Prop
        Inherits Entity
        Friend Sub New(handle As Integer, model As Model, position As Vector3)
            MyBase.New(handle, model, position, 1000)
        End Sub
    End Class

    ' A model is its hash; a name is hashed. Its kind (ped, car, bike, plane...) is known from the
    ' entities made with it (ScriptHost.Host.ModelKinds).
    Public Partial Structure Model
        Public ReadOnly Property Hash As Integer
        Public Sub New(hash As Integer)
            Me.Hash = hash
        End Sub
        Public Sub New(name As String)
            Me.Hash = Host.HashName(name)
        End Sub
        Public Shared Widening Operator CType(hash As Integer) As Model
            Return New Model(hash)
        End Operator
        Public Shared Widening Operator CType(name As String) As Model
            Return New Model(name)
        End Operator
        Public Shared Operator =(a As Model, b As Model) As Boolean
            Return a.Hash = b.Hash
        End Operator
        Public Shared Operator <>(a As Model, b As Model) As Boolean
            Return a.Hash <> b.Hash
        End Operator
        ' Models are names only: every model is there at once.
        Public Function Request() As Boolean
            Return True
        End Function
        Public Function Request(timeout As Integer) As Boolean
            ' The timeout is ignored: nothing is waited for and False never comes back, unlike the
            ' game for a model that does not load in time.
            Return True
        End Function
        Public ReadOnly Property Kind As String
            Get
                Return Host.ModelKind(Hash)
            End Get
        End Property
        Public ReadOnly Property IsPed As Boolean
            Get
                Return Kind = "ped"
            End Get
        End Property
        Public ReadOnly Property IsCar As Boolean
            Get
                Return Kind = "car"
            End Get
        End Property
        Public ReadOnly Property IsBike As Boolean
            Get
                Return Kind = "bike"
            End Get
        End Property
        Public ReadOnly Property IsBicycle As Boolean
            Get
                Return Kind = "bicycle"
            End Get
        End Property
        Public ReadOnly Property IsQuadbike As Boolean
            Get
                Return Kind = "quadbike"
            End Get
        End Property
        Public ReadOnly Property IsPlane As Boolean
            Get
                Return Kind = "plane"
            End Get
        End Property
        Public ReadOnly Property IsTrain As Boolean
            Get
                Return Kind = "train"
            End Get
        End Property
        ' Width (X), length (Y) and height (Z) by kind.
        Public Function GetDimensions() As Vector3
            ' Fixed sizes per kind rather than each model's own bounds as in the game; an unknown
            ' kind, cars included, gets 2 by 4.5 by 1.5.
            Select Case Kind
                Case "ped" : Return New Vector3(0.6F, 0.4F, 2.0F)
                Case "prop" : Return New Vector3(1, 1, 1)
                Case "bike", "bicycle", "quadbike" : Return New Vector3(0.8F, 2.0F, 1.2F)
                Case "plane" : Return New Vector3(15, 15, 4)
                Case "train" : Return New Vector3(3, 20, 4)
            End Select
            Return New Vector3(2.0F, 4.5F, 1.5F)
        End Function
        Public Overrides Function ToString() As String
            Return Host.ModelName(Hash)
        End Function
    End Structure

    Public Partial Class Blip
        Public ReadOnly Property Handle As Integer
        Public ReadOnly Property Entity As Entity
        Public Property Position As Vector3
        Public Property Color As BlipColor
        Public Property Name As String
        Public Property Exists As Boolean = True
        Friend Sub New(handle As Integer, entity As Entity, position As Vector3)
            Me.Handle = handle
            Me.Entity = entity
            Me.Position = position
        End Sub
        Public Sub Remove()
            Host.RemoveBlip(Me)
        End Sub
    End Class

    ' A scripted camera (none is made by the stand-in itself).
    Public Partial Class Camera
        Public Property Position As Vector3
        Public Property Rotation As Vector3
    End Class

    ''' <summary>
    ''' Only the listed bones exist, and all but the last three are numbered here from 1, so most
    ''' values are not the game's bone ids.
    ''' </summary>
    Public Enum Bone
        SKEL_Head = 1
        SKEL_Neck_1
        SKEL_Spine0
        SKEL_Spine1
        SKEL_Spine2
        SKEL_Spine3
        SKEL_L_UpperArm
        SKEL_R_UpperArm
        SKEL_L_Forearm
        SKEL_R_Forearm
        SKEL_L_Thigh
        SKEL_R_Thigh
        SKEL_L_Calf
        SKEL_R_Calf
        SKEL_R_Foot
        IK_Root
        IK_L_Foot
        IK_R_Foot
        IK_L_Hand
        ' src/ writes 36029 raw for the bone its hand offset goes on, and names that bone IK_R_Hand.
        IK_R_Hand = 36029
        ' src/ writes 57005 raw for the hand that holds what is grabbed (a ped, a lamp pole).
        SKEL_R_Hand = 57005
        ' src/ writes 12844 raw beside the hand for a ped's other effect point.
        IK_Head = 12844
    End Enum
    Public Enum VehicleDoor
        FrontLeftDoor
        FrontRightDoor
        BackLeftDoor
        BackRightDoor
        Hood
        Trunk
    End Enum
    Public Enum VehicleWindow
        FrontRightWindow
        FrontLeftWindow
        BackRightWindow
        BackLeftWindow
    End Enum
    Public Enum VehicleSeat
        Driver = -1
    End Enum
    Public Enum WeaponHash As UInteger
        ''' <summary>
        ''' A fixed small value, not the game's hash for this weapon.
        ''' </summary>
        AdvancedRifle = 2
    End Enum
    Public Enum BlipColor
        Red = 1
        Blue = 3
        Yellow = 5
    End Enum

End Namespace
