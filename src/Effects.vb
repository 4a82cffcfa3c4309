' Declares the state of the Effects class nested in PortalScript. Public fields can be read and
' written directly by code outside Effects, while fields declared with Dim at class level are
' Private to Effects. Shared lists are held in common by every Effects instance, and string
' constants each carry their own name. No field has an initializer: every list and object
' reference starts as Nothing, every Double as 0.0, every Vector3 as the zero vector and every
' Date as Date.MinValue, so code must assign each one before relying on it.
Imports GTA
Imports GTA.Math
Imports GTA.Native
Imports THelper
Imports THPE

Partial Public Class PortalScript
    Inherits Script

    Partial Public Class Effects
        ''' <summary>
        ''' Starts as Nothing like every Ped field here, since none is given an initial value;
        ''' members that use user must run only after it has been assigned.
        ''' </summary>
        Public user As Ped
        Public suit As ActorStats
        Public bOk As Boolean
        Public currentTarget As Entity
        ''' <summary>
        ''' This and the next three timers start at Date.MinValue, so an elapsed-time check against
        ''' Now made before any assignment sees a span of thousands of years rather than zero, and
        ''' any threshold test passes at once.
        ''' </summary>
        Public timerSprinting As Date
        Public timerWalking As Date
        Public timerJumping As Date
        Public timerNotJumping As Date
        Public bPlayer As Boolean
        Public bAlly As Boolean
        ''' <summary>
        ''' Vector3 is a structure, so assigning attackDir or attackPos copies the three components,
        ''' and later changes to the source vector do not reach these fields.
        ''' </summary>
        Public attackDir As Vector3
        Public attackPos As Vector3
        Public bTeleported As Boolean
        Dim _gemName As String
        Dim _fxName As String
        Dim _burstCounter As Integer
        ''' <summary>
        ''' Declared without New, so the list is Nothing until a List(Of Ped) is created; calling
        ''' Add or Contains on it before then raises a NullReferenceException.
        ''' </summary>
        Dim _ignoredPeds As List(Of Ped)
        Dim _chargeStartTime As Date
        Public bChargingAttack As Boolean
        Dim _baseDamageCoef As Double
        Dim _specialChargeStartTime As Date
        Public bChargingSpecialAttack As Boolean
        Dim _specialChargePending As Boolean
        Dim _specialForceCoef As Double
        Dim _chargeReady As Boolean
        Public specialAttack As SpecialAttackType
        ''' <summary>
        ''' A Short caps the stored duration at 32767 ms, about 32.8 seconds. Assigning a larger
        ''' number, such as 40000, raises an OverflowException under Visual Basic's default checked
        ''' conversions.
        ''' </summary>
        Dim _chargeDurationMs As Short
        Public timerSpecialAttackDown As Date
        Dim _poleTarget As Prop
        ''' <summary>
        ''' Byte stage counters like this one hold 0 to 255, and each starts at 0. Stepping past 255
        ''' (255 + 1) raises an OverflowException rather than wrapping, so a stage sequence must
        ''' stay within that range.
        ''' </summary>
        Dim _poleGrabStage As Byte
        Dim _heldPole As Prop
        Dim _attachOffset As Vector3
        Dim _weaponHash As Integer
        Dim _spawnedVehicle As Vehicle
        Dim _isLifting As Boolean
        Dim _dronePhase As Byte
        Dim _phaseStartTime As Date
        Dim _aimDirection As Vector3
        Dim _aimOffset As Vector3
        Dim _headingTurn As Double
        Dim _lockedTarget As Entity
        Dim _animName As String
        Dim _animDictionary As String
        Dim _animBlendSpeed As Double
        Dim _animPhaseStart As Double
        Dim _animPhaseEnd As Double
        ''' <summary>
        ''' Public and uncoerced, so any caller may set damageCoef to zero or a negative value. It
        ''' reads 0.0 until something assigns it.
        ''' </summary>
        Public damageCoef As Double
        ''' <summary>
        ''' This list and portalsList are Public references, so outside code can replace or mutate
        ''' them directly; both are Nothing until created.
        ''' </summary>
        Public protectedEntities As List(Of Entity)
        Public portalsList As List(Of TPortal)
        Dim _stage As Byte
        Dim _portalStageTime As Date
        Dim _portalIniPos As Vector3
        Dim _portalFacing As Vector3
        Dim _portalDestPos As Vector3
        Dim _portalDestDir As Vector3
        Dim _portalTrailFx As List(Of Integer)
        Dim _currentPortal As TPortal
        Dim _instantPortal As Boolean
        Dim FleeStage As Byte
        Dim FocusPed As Ped
        Dim _focusStartTime As Date
        Dim LastCheckTime As Date
        Dim _camera As Camera
        Dim _sparedPeds As List(Of Ped)
        Dim _snapVictims As List(Of Ped)
        Dim Agents As List(Of PedAgent)
        Dim TimeCycleStrength As Double
        Dim _timeCycleActive As Boolean
        Public massKill_keepTasks As Boolean
        Dim _hiddenEntities As List(Of Entity)
        Dim FleeCooldown As Double
        Dim _fleeRadius As Double
        Dim TargetState As Byte
        Dim _stageStartTime As Date
        Dim CheckedTarget As Entity
        Dim TargetPhase As Byte
        Dim _liftVehicle As Vehicle
        Dim _driver As Ped
        Dim _portal As TPortal
        Dim _meleeAttack As TMeleeAttack
        Dim LastTarget As Entity
        Dim _targetChanged As Boolean
        Dim _targetJustAcquired As Boolean
        ''' <summary>
        ''' Typed as Object, so it can hold a value of any type. Value types stored here are boxed,
        ''' and reading members from it relies on late binding or an explicit cast.
        ''' </summary>
        Dim _liftStatus As Object
        Dim _heldEntity As Entity
        Dim _liftStageTime As Date
        Dim _slamMode As Boolean
        Dim _throwTarget As Entity
        Dim _stoneAttackStage As Byte
        Dim _stoneAttackTime As Date
        Dim _targetStone As TStonePed
        Dim _stoneVictim As Entity
        Dim _stoneStartTime As Date
        Dim _affectedHandles As List(Of Integer)
        Dim _stoneChargeSound As T3DSoundPlayer
        Dim _stoneTargets As List(Of TStonePed)
        Dim _soulStage As Byte
        Dim _soulStartTime As Date
        Dim _lastSoulDamageTime As Date
        Dim _lastSoulPartTime As Date
        Dim _soulVictim As Entity
        Dim _lastSoundTime As Date
        Dim _soulSound As T3DSoundPlayer
        Dim _handEffects As List(Of HandPowerEffect)
        Dim _nearbyPeds As List(Of Ped)
        Dim _lastScanTime As Date
        Dim _slowMoActive As Boolean
        Dim _blackHoleStage As Byte
        Dim _attackStateTime As Date
        Dim _blackHoleTarget As Entity
        Dim _blackHoleStartTime As Date
        Dim _blackHoleSound As T3DSoundPlayer
        Dim _activeBlackHole As TBlackHole
        Public blackHoles As List(Of TBlackHole)
        Dim _freezeStage As Byte
        Dim _stateChangedAt As Date
        Dim _stateCheckedAt As Date
        Dim _pulledEntities As List(Of Entity)
        Dim _lastPullTime As Date
        Dim _lastTickTime As Date
        Dim _baseTimeScale As Double
        Dim _timeScaleMultiplier As Double
#Region "EARTH_PLATFORM"
        Public targetedGroundPos As Vector3
        Public targetedGroundDir As Vector3
        Public targetedGround_isWall As Boolean
        Dim _preloadedModels As List(Of GTA.Model)

#End Region

#Region "AIR_JUMP"
        ''' <summary>
        ''' Shared, so this one list belongs to the class rather than to any instance, and every
        ''' Effects object reads and writes the same contents. It is Nothing until some code creates
        ''' it.
        ''' </summary>
        Private Shared _preloadedModelHashes As List(Of Integer)
#End Region
#Region "ICE_PLATFORM"

        ''' <summary>
        ''' Shared like the hash list above: models added here by one Effects instance are visible
        ''' to all others.
        ''' </summary>
        Private Shared _extraModels As List(Of Model)

        ''' <summary>
        ''' A single Shared list of integer handles, common to every Effects instance and Nothing
        ''' until assigned.
        ''' </summary>
        Private Shared _effectHandles As List(Of Integer)
#End Region

#Region "EXPLOSION_PLATFORM"
        ''' <summary>
        ''' ShootState is a Byte stage (0 to 255), and _shootStateTime starts at Date.MinValue.
        ''' </summary>
        Dim ShootState As Byte
        Dim _shootStateTime As Date
#End Region

#Region "ANY_MECHANICAL_SOUND"
        Dim _mechanicalSound As T3DSoundPlayer

        Dim _isAiming As Boolean
        Dim _specialModeActive As Boolean
#End Region

#Region "FINAL_TELEPORTATION"
        Dim _teleportPending As Boolean
#End Region

#Region "BLACK_HOLE"
        Dim _blackHoleCheckTime As Date
        Dim _lastTarget As Entity
#End Region
        Dim _aimPoint As Vector3
        Dim _smashStage As Byte
        Dim _smashFx As AirborneProp
        ''' <summary>
        ''' Set in ms by a meteor prop's detonation (AirborneProp) for its two larger kinds.
        ''' </summary>
        Public ExplosionDelay As Double

        ''' <summary>
        ''' Shared, so active AirborneProp objects listed here are held in common across all Effects
        ''' instances, not per user.
        ''' </summary>
        Private Shared _activeEffects As List(Of AirborneProp)

        Dim _animStage As Byte
        Dim _lastSmashTime As Date
        Dim _particleHandles As List(Of Integer)
        Dim _previousTarget As Entity
        Dim _chargeLevel3 As Double
        Dim _shockWaveStrength As Double
        Dim _beamStage As Byte
        Dim _chargeLevelTime As Date
        Dim _beamSound As T3DSoundPlayer
        Dim _explosionPending As Boolean
        Dim _lastRaycastTime As Date
        Dim _handBeamFx As List(Of Integer)
        Dim _handProp As Prop
        Public handOffset As Vector3
        Public handOffsetCoef As Double
        Dim _attackRequested As Boolean
        Dim _shockWaveStage As Byte
        Dim _shockWavePos As Vector3
        Dim _shockWaveFxPos As Vector3
        Dim _shockWaveSize As Double
        Dim _shockWaveStartTime As Date
        Dim _shockRingScale As Double
        Dim _shockWaveGreen As Boolean
        Dim _shockRingFx As Integer
        Dim _shockWaveFx As Integer
        Dim _shockWaveScale As Double
        Dim _shockWaveAlpha As Double
        ''' <summary>
        ''' As a Short, the duration tops out at 32767; an assignment beyond that range raises an
        ''' OverflowException.
        ''' </summary>
        Dim _shockWaveDuration As Short
        Dim _animDict As String
        Dim _animName2 As String
        Dim _sprintSpeed As Double
        Dim _isAnimPlaying As Boolean
        Dim _sprintActive As Boolean
        Dim _sprintStartTime As Date
        Dim _sprintJustStarted As Boolean
        Public sprintTempSpeed As Double
        Public grabEntWithMindTarget As Entity
        Public grabEntWithMind_step As Byte
        Dim _stageStartTime3 As Date
        Dim _grabSound As T3DSoundPlayer
        Dim _animStopPending As Boolean
        Dim _isFalling As Boolean
        Dim _smoothedSpeed As Double
        Dim _rightFootLifted As Boolean
        Dim _leftFootLifted As Boolean
        Dim _boneCheckTime As Date
        Dim _lastFallTime As Date
        Dim IsAttackPending As Boolean
        Dim LastLandingTime As Date
        Dim LandingPending As Boolean
        Dim KeepUpright As Boolean
        Dim LastCheckTime2 As Date
        Dim _jumpAnimStage As Byte
        Dim LastSprintStopTime As Date
        Dim LastSprintTime As Date
        Dim IsHighFall As Boolean
        Dim StopOnLanding As Boolean
        Dim SprintVariant As Byte
        Public timerMoveFwd As Date
        Public timerMoveBwd As Date
        Public timerMoveLeft As Date
        Public timerMoveRight As Date
        Dim _moveInputActive As Boolean
        Dim _jumpRequested As Boolean
        Dim _maxJumpSpeed As Double
        Dim _smoothedZ As Double
        Public sprintDir As Vector3
        ''' <summary>
        ''' sprintLevel and sprintMinLevel are Public, but _sprintMaxLevel is Private. All three
        ''' read 0.0 until assigned, so minimum and maximum are equal at first.
        ''' </summary>
        Public sprintLevel As Double
        Dim _sprintAcceleration As Double
        Public sprintMinLevel As Double
        Dim _sprintMaxLevel As Double
        Dim _savedSprintDir As Vector3
        Dim IsSprinting As Boolean
        Dim _sprintAnimDict As String
        Dim _sprintAnimName As String
        Dim _sprintAnimSpeed As Double
        Dim _sprintAnimTime As Double
        ''' <summary>
        ''' An enum field starts at the underlying value 0, whether or not animFlags names a member
        ''' for zero.
        ''' </summary>
        Dim _sprintAnimFlags As animFlags
        Dim _sprintStartDict As String
        Dim _sprintStartAnim As String
        ''' <summary>
        ''' Nonzero lets the player walk by the suit's own walk clip and speed (shouldWalk).
        ''' </summary>
        Dim WalkMode As Byte
        Dim _stopRequested As Boolean
        Dim _stopStage As Byte
        Dim _stopStageTime As Date
        Dim _lastSprintHeading As Double
        Dim _lastFleeTime As Date

        Dim _sprintAnimSpeedScale As Double

        Dim _lastEffectStart As Date
        Dim _lastEffectEnd As Date
        Dim _sprintLean As Double

        Dim _effectActive As Boolean
        Dim _walkLevel As Double
        Dim _effectFinished As Boolean
        ''' <summary>
        ''' The six single stone fields below are separate references from the stones list. Nothing
        ''' here links them to its items, so each must be assigned on its own, and replacing one
        ''' does not change the list.
        ''' </summary>
        Public stones As List(Of TGlovePowerFX)
        Public mindStone As TGlovePowerFX
        Public soulStone As TGlovePowerFX
        Public realityStone As TGlovePowerFX
        Public spaceStone As TGlovePowerFX
        Public powerStone As TGlovePowerFX
        Public timeStone As TGlovePowerFX

        ''' <summary>
        ''' System.Drawing.Color is a structure whose default is Color.Empty, which has zero alpha,
        ''' until a colour is assigned.
        ''' </summary>
        Dim _glowColor As System.Drawing.Color
        Public bWasChargingJump As Boolean
        Dim _jumpChargeSound As T3DSoundPlayer
        Public bIgnoreNextJumpCall As Boolean
        Public bJumping As Boolean

        ''' <summary>
        ''' Also a Short, so the stage is limited to the range -32768 to 32767.
        ''' </summary>
        Dim JumpStage As Short
        Dim _jumpStartTime As Date
        Public jumpBaseVel As Vector3
        Dim _jumpHeight As Double
        Dim TargetPosition As Vector3
        Dim TargetEntity As Entity
        Dim ApexPoint As Vector3
        Dim AimPoint As Vector3
        Dim OriginPoint As Vector3
        Dim ThrowPower As Double
        Dim MaxDistance As Double
        Dim ForceScale As Double
        Dim ChargeLevel As Double
        Dim WasAnimBlocked As Boolean
        Dim ReleaseTime As Date
        Dim IsHolding As Boolean
        Dim CanRelease As Boolean
        ''' <summary>
        ''' Another Short, limited to -32768 to 32767; converting a larger Integer into it raises an
        ''' OverflowException.
        ''' </summary>
        Dim HoldTimeLimit As Short
        Dim _forceMinCharge As Boolean
        Dim IsLongThrow As Boolean
        Dim CameraShakeDone As Boolean
        Dim ThresholdMs As Double
        Dim AttackState As Byte
        Dim _peakVerticalSpeed As Double
        Dim _lastJumpTime As Date
        Dim _impactTime As Date
        Dim _groundTarget As Vector3
        Dim _animationTime As Double
        Dim _chargeLevel2 As Double
        Public liftThrown As LiftController
        Dim _airThrust As Double
        Dim _lastTurnRightTime As Date
        Dim _lastTurnLeftTime As Date
        Dim _grabProp As Prop
        ''' <summary>
        ''' Shared, so one list of TEnergyExplosion objects serves the whole class and every
        ''' instance sees the same entries.
        ''' </summary>
        Private Shared _explosions As List(Of TEnergyExplosion)

#Region "Names"
        ''' <summary>
        ''' Sounds, models and clips that the files name bare, with no TokenDecoder member and no
        ''' declaration: like TokenDecoder's placeholders, each holds its own name.
        ''' </summary>
        Private Const PULE As String = "PULE"
        ''' <summary>
        ''' As with PULE, each constant's value is exactly its own name. Code that uses a constant
        ''' passes that literal text, and renaming a constant without changing its value leaves the
        ''' text unchanged.
        ''' </summary>
        Private Const VAP_EXIT_DRONE As String = "VAP_EXIT_DRONE"
        Private Const VAP_SRC As String = "VAP_SRC"
        Private Const VIRGO As String = "VIRGO"
        Private Const gtaTrafficCone As String = "gtaTrafficCone"
        Private Const gtaWeaponProps As String = "gtaWeaponProps"
        Private Const gtaWeaponCrate As String = "gtaWeaponCrate"
        ''' <summary>The sprint loop clip the constructor gives the user (the walk clip is in the same dict).</summary>
        Private Const SprintAnimDict As String = "SprintAnimDict"
        ''' <summary>
        ''' Paired with SprintAnimDict, which names the dictionary in which this clip is looked up;
        ''' both values are their own names.
        ''' </summary>
        Private Const SprintAnimName As String = "SprintAnimName"
#End Region

    End Class
End Class
