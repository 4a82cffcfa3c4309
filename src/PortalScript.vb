' Declares the settings, input, menu and effect state of a script that the GTA scripting host
' runs, and gives that state its starting values. The shared constructor runs once for the type,
' before any instance exists. It sets defaults that every instance shares, such as portal and
' black-hole limits, effect scales and empty model lists. The instance constructor then hooks the
' host's Tick and KeyDown events and records its creation time, so that setup can happen later,
' from a tick. Any field not assigned in either constructor keeps its .NET default (Nothing, zero
' or False) until other code sets it.
Imports GTA
Imports GTA.Math

Partial Public Class PortalScript
    Inherits Script

    ''' <summary>
    ''' Shared fields are set once by Shared Sub New, and every instance of this class in the
    ''' process sees the same values.
    ''' </summary>
    Private Shared _settingsPath As String
    Private _playerName As String
    Private _trainModelName As String
    Private _statusText As String
    Private Shared _resourcesPath As String
    Private Shared _isEnabled As Boolean
    Private Shared _random As Random
    Public MainMenu As ControlSettings
    Public SettingsMenu As ControlSettings
    Private _keysIni As IniFile
    Private _lastRefresh As DateTime
    Private _menuKey As Keys
    Private _menuKeyModifier As Keys
    Private _settingsIni As IniFile
    ''' <summary>
    ''' Set to 1 in Sub New; as a Short it holds at most 32767.
    ''' </summary>
    Private _frameStep As Short
    Private _setupPending As Boolean
    Private _createdAt As DateTime
    Private _suitMenusEnabled As Boolean
    Private _suitData As GameData
    Private _wornSuit As ActorStats
    Private _suitsMenu As ControlSettings
    Private _alliesMenu As ControlSettings
    Private _enemiesMenu As ControlSettings
    Private _killersMenu As ControlSettings
    Private Shared _portalSizeScale As Double
    Private Shared _soundSuffix As String
    Private Shared _derailTrain As THelper.TDerailTrain
    Private Shared _ptfxScale As Double
    Private Shared _timeFreezeTimecycle As String
    Private Shared _timeFreezeStrength As Double
    Private Shared _isFrozen As Boolean
    Private Shared _frozenCount As Integer
    ''' <summary>
    ''' Each of these three lists is created empty at type initialization, so code that adds models
    ''' never meets Nothing.
    ''' </summary>
    Private Shared _stonePedPropModels As List(Of Model)
    Private Shared _carModels As List(Of Model)
    Private Shared _stoneVehiclePropModels As List(Of Model)
    Private Shared _maxBlackHoles As Integer
    Private Shared _cartSpacing As Double
    Private Shared _maxPortals As Integer
    Private Shared _showHud As Boolean
    Private Shared _hotkeysEnabled As Boolean
    Private Shared _autoSpawn As Boolean
    Private Shared _throttleStep As Double
    ''' <summary>
    ''' Unlike the throttle and acceleration steps, this step is not set in Shared Sub New, so it
    ''' starts at 0.0.
    ''' </summary>
    Private Shared _recoverStep As Double
    Private Shared _accelerationStep As Double
    Private Shared _isReversing As Boolean
    ''' <summary>
    ''' Not set in Shared Sub New, so it starts False; the other shared flags there start True.
    ''' </summary>
    Private Shared _massKillEnabled As Boolean
    Private Shared _isAudioEnabled As Boolean
    Private Shared _doorsLocked As Boolean
    Private Shared _enemyDamageScale As Double
    Private _hotkeys As THelper.THotkeySystem
    Private _moveForwardKey As THelper.THotkeySystem.THotkey
    Private _moveBackKey As THelper.THotkeySystem.THotkey
    Private _moveLeftKey As THelper.THotkeySystem.THotkey
    Private _moveRightKey As THelper.THotkeySystem.THotkey
    Private _hornKey As THelper.THotkeySystem.THotkey
    Private _lightsKey As THelper.THotkeySystem.THotkey
    Private _aimKey As THelper.THotkeySystem.THotkey
    Private _jumpKey As THelper.THotkeySystem.THotkey
    Private _attackKey As THelper.THotkeySystem.THotkey
    Private _specialAttackKey As THelper.THotkeySystem.THotkey
    Private _contextKey As THelper.THotkeySystem.THotkey
    Private _sprintKey As THelper.THotkeySystem.THotkey
    Private _grabKey As THelper.THotkeySystem.THotkey
    Private _portalKey As THelper.THotkeySystem.THotkey
    Private _deleteKey As THelper.THotkeySystem.THotkey
    Private _infoDisplay As THelper.TInfoDisplay
    ''' <summary>
    ''' Created empty in Sub New for each instance.
    ''' </summary>
    Private _spawnedWearers As List(Of AttackBehavior)
    Private Shared _frameCounter As Short
    Private Shared _usingController As Boolean
    Private _propFxCheckPending As Boolean
    Private _cameraController As CameraController
    Private Shared _lampPoleHashes As List(Of Integer)
    Private _redSkyPeak As Double
    Private _redSkyStrength As Double
    ''' <summary>
    ''' As a Byte this state can hold only 0 through 255.
    ''' </summary>
    Private _redSkyState As Byte
    Private _firstPower As SpecialAttackType
    Private _lastPower As SpecialAttackType
    Private _powers As List(Of THelper.TPowers)
    ''' <summary>
    ''' Shared, so every instance reads and changes the same selected power.
    ''' </summary>
    Private Shared _selectedPower As SpecialAttackType
    Private _lastGloveTime As DateTime
    Private _lastDerailTime As DateTime
    Private _wasDead As Boolean
    Private _selectedStone As Effects.TGlovePowerFX
    Private _savedWantedLevel As Integer
    Private _inPlacementMode As Boolean
    Private _playerEffects As Effects
    ''' <summary>
    ''' A single list shared by all instances, unlike the per-instance _playerEffects.
    ''' </summary>
    Private Shared _allEffects As List(Of Effects)
    ''' <summary>
    ''' Vector3 is a value type, so this starts as the zero vector rather than Nothing.
    ''' </summary>
    Private TargetPosition As Vector3
    Private _reticleColor As Color
    Private _aimDistance As Double
    Private _aimHeightScale As Double
    Private _showLockMark As Boolean
    Private _lastBrakeTime As DateTime
    Private _lastTargetPickTime As DateTime
    Private _waypointReticleAngle As Double
    Private _defaultPortalPos As Vector3
    Private _portalOpen As Boolean
    Private _portalClosing As Boolean
    Private _savedCamDistCoef As Double
    Private _camPreset As Short
    Private _aimTapCount As Integer
    Private _lastAimTapTime As DateTime
    Private _runHeadingOffset As Double
    Private _lastTapTime As DateTime
    Private _grabPressedTime As DateTime
    Private _grabHeld As Boolean
    Private _entityGrabbed As Boolean
    Private _doubleTapArmed As Boolean

    Shared Sub New()
        ' The settings path and the resources path come from TokenDecoder members rather than from
        ' literals.
        _settingsPath = TokenDecoder.UhiTuKiaq4OX9k8QCB7ZnfhP95oVYs0jjn6Fk38oVYs0jjn6Fk3A1xxEmXMbJqIA
        _resourcesPath = TokenDecoder.pt
        _isEnabled = True
        ' Scale factors are plain Doubles, so 1.2 here is a factor of 1.2, not a percentage.
        _portalSizeScale = 1.2
        _soundSuffix = TokenDecoder.Gaj3HuWbTByDCKXIl7WgAIm765KXIl7WgAIm768oNZ5rIRoWMgmAkKT9iWFotwUA
        _ptfxScale = 0.25
        _timeFreezeTimecycle = TokenDecoder.kKT9iWFotwU20UBPXZIyAsY1J6Y7cCito0U5oc8Y7cCito0U5ocAbb6ZOiTp44NA
        _timeFreezeStrength = 0.94
        _isFrozen = False
        _frozenCount = 0
        _stonePedPropModels = New List(Of Model)()
        _carModels = New List(Of Model)()
        _stoneVehiclePropModels = New List(Of Model)()
        ' Black holes and portals are each capped at 3 by default.
        _maxBlackHoles = 3
        _cartSpacing = 2.5
        _maxPortals = 3
        _showHud = True
        _hotkeysEnabled = True
        _autoSpawn = True
        _throttleStep = 0.25
        _accelerationStep = 0.25
        _isReversing = True
        _isAudioEnabled = True
        _doorsLocked = True
        _enemyDamageScale = 0.7
        ' Both _frameCounter and _usingController are shared, so every instance starts from the
        ' same counter and input-mode values.
        _frameCounter = 0
        _usingController = False
        _lampPoleHashes = New List(Of Integer)()
        ' The shared default is glove_shoot. The instance fields _firstPower and _lastPower, the
        ' first and last power that NextSpecialAttack cycles through, are set in Sub New.
        _selectedPower = SpecialAttackType.glove_shoot
        ' Created here so that effects can be added from any instance without a null check.
        _allEffects = New List(Of Effects)()
    End Sub

    ''' <summary>
    ''' The host creates the script. Tick runs OnTick and KeyDown runs ScriptKeyDown; the fields
    ''' below are read by OnTick and Initialize before anything else sets them.
    ''' </summary>
    Public Sub New()
        ' Both handlers are attached before any other state is set, but the host raises these
        ' events only after construction returns.
        AddHandler Tick, AddressOf OnTick
        AddHandler KeyDown, AddressOf ScriptKeyDown
        ' Setup is pending; Initialize runs it once, 200 ms after the script was created.
        _setupPending = True
        ' DateTime.Now reads the local clock.
        _createdAt = Now
        ' Each instance gets its own empty list, unlike the shared model lists.
        _spawnedWearers = New List(Of AttackBehavior)()
        _frameStep = 1
        ' Together these two values bound the cycle: it starts at glove_shoot and ends at
        ' mass_kill.
        _firstPower = SpecialAttackType.glove_shoot
        _lastPower = SpecialAttackType.mass_kill
        ' -1: the camera preset has not been read from the settings file yet.
        _camPreset = -1
        ' The suits and the allies, enemies and killers menus are built at setup.
        _suitMenusEnabled = True
        ' The menu key when the keys file names none.
        _menuKey = Keys.F9
    End Sub
End Class
