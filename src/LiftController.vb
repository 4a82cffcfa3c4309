Imports GTA
Imports GTA.Math
Imports GTA.Native

''' <summary>
''' The lifting hand of one suit wearer (PortalScript.Effects.liftThrown). It takes the entity the wearer
''' grabs into the hand (grabEntity), lets it go (Release, ReleaseHold, goGrabEnt, CancelLift) or throws it
''' (detachAndApplyVelocity), spins the lamp pole held in the hand (TargetProp, bSpinRequested, ThrowTimer), and
''' for a while after a throw or a launch lets the flying entity strike what it touches. frameTick runs
''' all of this once a frame, from Effects.UpdateFrame.
''' </summary>
Public Class LiftController

#Region "Fields"
    Private _effects As PortalScript.Effects

    ''' <summary>
    ''' The entity in the hand. The teleport car crash hands its vehicle over here with a launch time:
    ''' launchedTime is Date.MinValue while the entity is held, and set once it is launched.
    ''' </summary>
    Public liftedEntity As Entity
    Public launchedTime As Date = Date.MinValue
    ''' <summary>Seconds a launched liftedEntity keeps striking what it touches.</summary>
    Public launchStrikeSeconds As Double
    ''' <summary>Handles of what the launched liftedEntity has struck, each once.</summary>
    Public launched_hits As New List(Of Integer)

    ''' <summary>The entity thrown last (by detachAndApplyVelocity or the mind grab), when, and what it struck.</summary>
    Public thrownEntity As Entity
    Public thrown_ts As Date
    Public thrown_hits As New List(Of Integer)

    ''' <summary>Multiplies the speed of a throw; UpdateFrame sets 1.35 while time is frozen, else 1.</summary>
    Public objTossSpeed As Double = 1.0
    ''' <summary>Stretches how long a throw strikes and a lift may take; 10 while time is frozen, else 1.</summary>
    Public TimeFactor As Double = 1.0
    ''' <summary>Set by a throw; UpdateFrame clears it and slows the wearer down.</summary>
    Public bPendingSpeedClamp As Boolean
    ''' <summary>Stamped while the wearer jumps or is in the air pose; a grab then reaches the hand at once.</summary>
    Public lastActionTime As Date

    ''' <summary>The lamp pole in the hand. bSpinRequested asks for a spin; ThrowTimer counts its frames down to 0.</summary>
    Public TargetProp As Prop
    Public bSpinRequested As Boolean
    Public ThrowTimer As Integer

    ' A grabbed entity is on its way to the hand until it is attached there.
    Private _isRising As Boolean
    Private _liftStart As Date
    Private _spinHits As New List(Of Integer)

    ' The hand things are held in; the lamp pole is attached to the same bone (Effects.PoleThrow).
    Private Const HandBoneId As Integer = 57005
    ' Two full turns: 40 frames of 18 degrees.
    Private Const SpinFrames As Integer = 40
    Private Const SpinStepDegrees As Single = 18.0F
    ' A thrown entity strikes for this long (times TimeFactor); a grab reaches the hand within LiftMs.
    Private Const ThrowStrikeMs As Double = 3000
    Private Const LiftMs As Double = 1500
    ' Counted as a throw in progress for this long after the release.
    Private Const ThrowingMs As Double = 250
#End Region

    Public Sub New(ByVal pEffects As PortalScript.Effects)
        _effects = pEffects
    End Sub

    ''' <summary>
    ''' Puts the aux prop that world-placed effects hang on at pos (a new wearer's place), so the offsets
    ''' taken from it stay short.
    ''' </summary>
    Public Shared Sub PlaceAt(ByVal pos As Vector3)
        If THelper.checkPTFXPropAux() Then THelper.ptfxPropAux.Position = pos
    End Sub

#Region "State"
    Private Function isLaunched() As Boolean
        Return launchedTime <> Date.MinValue
    End Function

    Private Function isHeld() As Boolean
        Return THelper.Exists(liftedEntity) AndAlso Not isLaunched()
    End Function

    ''' <summary>True while nothing is held, so the hand is free to pick something up.</summary>
    Public Function canPickUpVehicle() As Boolean
        Return Not isHeld()
    End Function

    ''' <summary>True while a grabbed entity is still on its way to the hand.</summary>
    Public Function IsLifting() As Boolean
        Return isHeld() AndAlso _isRising
    End Function

    ''' <summary>True while the lamp pole spins, and for a moment after a throw.</summary>
    Public Function IsThrowing() As Boolean
        Return bSpinRequested OrElse ThrowTimer > 0 OrElse
            (THelper.Exists(thrownEntity) AndAlso Now.Subtract(thrown_ts).TotalMilliseconds < ThrowingMs)
    End Function

    ''' <summary>True when the last throw struck something.</summary>
    Public Function lastThrowStruck() As Boolean
        Return thrown_hits.Count > 0
    End Function
#End Region

#Region "Grab and release"
    ''' <summary>
    ''' Takes ent into the hand: it is pulled to the hand and attached there (its callers pass
    ''' bInstant False). Nothing happens while something is held, or for the wearer itself.
    ''' </summary>
    Public Sub grabEntity(ByVal ent As Entity, ByVal bInstant As Boolean)
        If Not canPickUpVehicle() OrElse Not THelper.Exists(ent) OrElse THelper.entityIs(ent, _effects.user) Then Return
        If ent.IsAttached() Then ent.Detach()
        liftedEntity = ent
        launchedTime = Date.MinValue
        _isRising = True
        _liftStart = Now
        THelper.setEntityNoCollisionEntity(ent, _effects.user, True)
    End Sub

    ''' <summary>The grab toggle: its one caller passes bGrab False, which drops what is held.</summary>
    Public Sub goGrabEnt(ByVal bGrab As Boolean)
        ReleaseHold(True)
    End Sub

    ''' <summary>Lets go of the held entity where it is, keeping its velocity, and ends a spin.</summary>
    Public Sub Release()
        If isHeld() Then
            If liftedEntity.IsAttachedTo(_effects.user) Then liftedEntity.Detach()
            THelper.setEntityNoCollisionEntity(liftedEntity, _effects.user, False)
            liftedEntity = Nothing
        End If
        _isRising = False
        bSpinRequested = False
        ThrowTimer = 0
    End Sub

    ''' <summary>Lets go of the held entity; with bDrop it falls straight down.</summary>
    Public Sub ReleaseHold(ByVal bDrop As Boolean)
        Dim ent As Entity = liftedEntity
        Dim wasHeld As Boolean = isHeld()
        Release()
        If wasHeld AndAlso bDrop Then ent.Velocity = Vector3.WorldDown * 5.0F
    End Sub

    ''' <summary>Lets go of an entity that is still on its way to the hand; one in the hand stays.</summary>
    Public Sub CancelLift()
        If IsLifting() Then ReleaseHold(False)
    End Sub

    ''' <summary>
    ''' Throws the held entity at pos: at strength 1 it flies at 50, times objTossSpeed. It then strikes
    ''' what it touches for a while (thrownEntity), and the wearer is slowed on the next frame.
    ''' </summary>
    Public Sub detachAndApplyVelocity(ByVal pos As Vector3, ByVal strength As Double)
        If Not isHeld() Then Return
        Dim ent As Entity = liftedEntity
        Release()
        Dim vel As Vector3 = Vector3.Normalize(pos - ent.Position) * CSng(50.0 * strength * objTossSpeed)
        ' The cap sits 10% above the throw speed, so it does not clip the velocity set below.
        Native.Function.Call(Hash.SET_ENTITY_MAX_SPEED, ent, vel.Length() * 1.1)
        ent.Velocity = vel
        thrownEntity = ent
        thrown_ts = Now
        thrown_hits.Clear()
        bPendingSpeedClamp = True
    End Sub

    ''' <summary>
    ''' Takes the entity under control (the lamp pole, else the held entity) out of the wearer's
    ''' protected entities, which its own attacks never hit (its one caller passes bProtect False).
    ''' </summary>
    Public Sub setMindControl_protectEnt(ByVal bProtect As Boolean)
        Dim ent As Entity = TargetProp
        If Not THelper.Exists(ent) Then ent = liftedEntity
        If Not THelper.Exists(ent) Then Return
        For i As Integer = _effects.protectedEntities.Count - 1 To 0 Step -1
            If THelper.entityIs(_effects.protectedEntities(i), ent) Then _effects.protectedEntities.RemoveAt(i)
        Next
    End Sub
#End Region

#Region "Every frame"
    ''' <summary>
    ''' Attaches the held entity to the hand: a ped at the suit's victim_handAttachOffset, anything else
    ''' over the wearer's head.
    ''' </summary>
    Private Sub attachHeld()
        _isRising = False
        If THelper.isPed(liftedEntity) Then
            THelper.attachEntToEnt(liftedEntity, _effects.user, 0, THelper.getPedBoneIndex(_effects.user, HandBoneId), _effects.suit.victim_handAttachOffset, Vector3.Zero, False, False, False, False, True)
        Else
            THelper.attachEntToEnt(liftedEntity, _effects.user, 0, 0, New Vector3(0, 0.6F, 2.2F), Vector3.Zero, False, False, False, False, True)
        End If
    End Sub

    ''' <summary>
    ''' Keeps the held entity in the hand. On its way it is pulled to the hand (a velocity of the remaining
    ''' offset five times a second; a ped is ragdolled as it comes) and attached once within 1.5 m, once
    ''' LiftMs is over, or at once while lastActionTime is under 200 ms old, since a pull lags behind a jump.
    ''' An entity that came loose is attached again.
    ''' </summary>
    Public Sub FollowTarget()
        If Not isHeld() Then Return
        If _isRising Then
            Dim handPos As Vector3 = _effects.user.GetBoneCoord(Bone.IK_R_Hand)
            If liftedEntity.Position.DistanceTo(handPos) < 1.5F OrElse Now.Subtract(_liftStart).TotalMilliseconds > LiftMs * TimeFactor OrElse
                Now.Subtract(lastActionTime).TotalMilliseconds < 200 Then
                attachHeld()
            Else
                If THelper.isPed(liftedEntity) Then THelper.setPedToRagdoll(DirectCast(liftedEntity, Ped), 1000, 1000, 0, True, True, False)
                liftedEntity.Velocity = _effects.user.Velocity + (handPos - liftedEntity.Position) * 5.0F
            End If
        ElseIf Not liftedEntity.IsAttachedTo(_effects.user) Then
            attachHeld()
        End If
    End Sub

    ''' <summary>
    ''' Runs once a frame: keeps the held entity in the hand, runs the lamp-pole spin, and lets the thrown
    ''' and the launched entity strike what they touch until their time is up.
    ''' </summary>
    Public Sub frameTick()
        FollowTarget()
        spinTick()

        If THelper.Exists(thrownEntity) Then
            If Now.Subtract(thrown_ts).TotalMilliseconds < ThrowStrikeMs * TimeFactor Then
                strikeTouched(thrownEntity, thrown_hits)
            Else
                thrownEntity = Nothing
            End If
        End If

        If isLaunched() Then
            If THelper.Exists(liftedEntity) AndAlso Now.Subtract(launchedTime).TotalMilliseconds < launchStrikeSeconds * 1000 * TimeFactor Then
                strikeTouched(liftedEntity, launched_hits)
            Else
                liftedEntity = Nothing
                launchedTime = Date.MinValue
            End If
        End If
    End Sub

    ''' <summary>
    ''' A spin asked for by bSpinRequested turns the wearer two full turns, and whatever comes within 2.5 m of the
    ''' pole is struck outward, each once.
    ''' </summary>
    Private Sub spinTick()
        If bSpinRequested Then
            bSpinRequested = False
            ThrowTimer = SpinFrames
            _spinHits.Clear()
        End If
        If ThrowTimer > 0 Then
            ThrowTimer -= 1
            If Not THelper.Exists(TargetProp) Then
                ThrowTimer = 0
                Return
            End If
            _effects.user.Heading += SpinStepDegrees
            For Each e As Entity In World.GetNearbyEntities(TargetProp.Position, 2.5F)
                Try
                    If canStrike(e, TargetProp, _spinHits) Then
                        strike(e, Vector3.Normalize(e.Position - _effects.user.Position) * 20.0F + Vector3.WorldUp * 5.0F)
                        _spinHits.Add(e.Handle)
                    End If
                Catch
                End Try
            Next
        End If
    End Sub

    ''' <summary>A moving entity (over 5 m/s) strikes each entity it touches once, passing on half its velocity.</summary>
    Private Sub strikeTouched(ByVal ent As Entity, ByVal hits As List(Of Integer))
        If ent.Velocity.Length() < 5.0F Then Return
        For Each e As Entity In World.GetNearbyEntities(ent.Position, 8.0F)
            Try
                If canStrike(e, ent, hits) AndAlso (ent.IsTouching(e) OrElse e.IsTouching(ent)) Then
                    strike(e, ent.Velocity * 0.5F)
                    hits.Add(e.Handle)
                End If
            Catch
            End Try
        Next
    End Sub

    ''' <summary>What rides in or on the striker (its driver, say) is carried along, not struck.</summary>
    Private Function canStrike(ByVal e As Entity, ByVal striker As Entity, ByVal hits As List(Of Integer)) As Boolean
        Return THelper.Exists(e) AndAlso Not THelper.entityIs(e, striker) AndAlso Not THelper.entityIs(e, _effects.user) AndAlso
            Not hits.Contains(e.Handle) AndAlso Not THelper.entityListContains(_effects.protectedEntities, e.Handle) AndAlso
            Not e.IsAttachedTo(striker) AndAlso Not (THelper.isPed(e) AndAlso THelper.entityIs(DirectCast(e, Ped).CurrentVehicle, striker))
    End Function

    ''' <summary>
    ''' A struck ped is ragdolled and takes 4 damage per m/s of the push, times the wearer's damage
    ''' coefficient (a push of 25 at coefficient 1 deals 100); a vehicle is dented on the side struck.
    ''' </summary>
    Private Sub strike(ByVal e As Entity, ByVal push As Vector3)
        If THelper.isPed(e) Then
            THelper.setPedToRagdoll(DirectCast(e, Ped), 1000, 1000, 0, True, True, False)
            THelper.damagePed(DirectCast(e, Ped), CInt(push.Length() * 4 * _effects.damageCoef), 1)
        ElseIf THelper.isVehicle(e) Then
            THelper.damageVehicleVisual(DirectCast(e, Vehicle), e.Position - Vector3.Normalize(push), 200, 200, 0, 1, 0.2)
        End If
        e.Velocity = e.Velocity + push
    End Sub
#End Region

End Class
