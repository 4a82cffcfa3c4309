' Stands in for the decoder of the script's hidden strings: each member holds its own name as its text,
' and where the code needs two names to hold one string, the second is declared as the first. Nothing is
' decoded. The news server's address is the one member with a working value, read from the environment.
Public Module TokenDecoder

#Region "Joins"
    ' Main menu (PortalScript.Initialize adds, PortalScript.MenuKeys compares): the Enabled item, the suits item (added only when
    ' _suitMenusEnabled), then the seven items in the order they are compared. ItemSettingsMenu is compared but
    ' no item adds it; ItemMainHeader needs none (selecting it does nothing).
    Public Const ItemEnabled As String = EnabledItemKey
    ''' <summary>
    ''' ItemActorsMenu is joined to TrainItemKey rather than to a numbered main key, so the numbered
    ''' keys begin with the allies item. An item added under TrainItemKey and compared as
    ''' ItemActorsMenu match because both constants carry the text "TrainItemKey".
    ''' </summary>
    Public Const ItemActorsMenu As String = TrainItemKey
    ''' <summary>
    ''' The entries from allies through show info take MainItem1Key to MainItem7Key in turn. The
    ''' number in each base name is the item's place among the seven that follow the suits item,
    ''' counting from one.
    ''' </summary>
    Public Const ItemAlliesMenu As String = MainItem1Key
    Public Const ItemEnemiesMenu As String = MainItem2Key
    Public Const ItemKillersMenu As String = MainItem3Key
    Public Const ItemReleaseAllies As String = MainItem4Key
    Public Const ItemReleaseEnemies As String = MainItem5Key
    Public Const ItemReleaseKillers As String = MainItem6Key
    ''' <summary>
    ''' ItemShowInfo ends the run as MainItem7Key. A new item placed among these needs its own base
    ''' constant. Reusing a numbered key would give two items the same text, and a comparison could
    ''' no longer tell them apart.
    ''' </summary>
    Public Const ItemShowInfo As String = MainItem7Key

    ' Settings menu (PortalScript.Initialize adds, PortalScript.MenuKeys compares): paired by the value each item shows, the
    ' remaining empty items by position (hotkey editor first, back last).
    Public Const ItemHotkeysMenu As String = SettingsItem1Key
    ''' <summary>
    ''' ItemHotkeysMenu resolves to "SettingsItem1Key", the only settings base with a number in its
    ''' name. It is the first of the empty items that are paired by position.
    ''' </summary>
    Public Const ItemSoundMethod As String = SoundMethodItemKey
    ''' <summary>
    ''' Several pairs here do not follow the item names. ItemCameraMode is "StatusItemKey",
    ''' ItemSpawnRadius is "ThrottleLimitItemKey" and ItemMassKill is "AutoBrakeItemKey". When
    ''' renaming, search for both the alias and the base, since only the Const chain ties them
    ''' together.
    ''' </summary>
    Public Const ItemCameraMode As String = StatusItemKey
    Public Const ItemAimDistance As String = AimDistanceItemKey
    Public Const ItemAimHeight As String = AimHeightItemKey
    Public Const ItemFreeze As String = FrozenItemKey
    Public Const ItemShowHud As String = ShowHudItemKey
    Public Const ItemHotkeys As String = HotkeysEnabledItemKey
    Public Const ItemAutoSpawn As String = AutoSpawnItemKey
    Public Const ItemDoubleTap As String = DoubleTapItemKey
    Public Const ItemThrottleStep As String = ThrottleStepItemKey
    ''' <summary>
    ''' The menu item and the stored value both draw on ThrottleLimit bases: ThrottleLimitItemKey
    ''' here, and ThrottleLimitSection with ThrottleLimitKey in the ini pair. They share a prefix
    ''' but stay three distinct texts.
    ''' </summary>
    Public Const ItemSpawnRadius As String = ThrottleLimitItemKey
    Public Const ItemReverse As String = ReversingItemKey
    Public Const ItemMassKill As String = AutoBrakeItemKey
    Public Const ItemLockDoors As String = DoorsLockedItemKey
    ''' <summary>
    ''' ItemCouple carries "SaveItemKey" and ItemSettingsBack carries "ResetItemKey". ResetItemKey
    ''' has nothing to do with ResetSection and ResetKey below, which resolve to the Command bases,
    ''' so the back item and the cleared keys entry share no text.
    ''' </summary>
    Public Const ItemCouple As String = SaveItemKey
    Public Const ItemSettingsBack As String = ResetItemKey

    ' Suits, allies, enemies and killers menus: entry prefixes and back items added (PortalScript.Initialize) and
    ' compared (PortalScript.MenuKeys).
    Public Const ActorItemPrefix As String = AimItemPrefix
    ''' <summary>
    ''' Each of these menus takes its prefix and back key from its own base family (Aim, Cache,
    ''' Extra, Log). For example, ActorItemPrefix is "AimItemPrefix" and AllyItemPrefix is
    ''' "CacheItemPrefix". No one prefix text begins another, so a prefix test cannot accept an
    ''' entry of another menu.
    ''' </summary>
    Public Const ItemActorsBack As String = AimBackKey
    Public Const AllyItemPrefix As String = CacheItemPrefix
    Public Const ItemAlliesBack As String = CacheBackKey
    Public Const EnemyItemPrefix As String = ExtraItemPrefix
    Public Const ItemEnemiesBack As String = ExtraBackKey
    Public Const KillerItemPrefix As String = LogItemPrefix
    ''' <summary>
    ''' KillerItemPrefix and ItemKillersBack close the four pairs. In each menu the back key text
    ''' does not start with that menu's prefix: for example, "LogBackKey" does not begin with
    ''' "LogItemPrefix". A prefix test therefore does not accept the back item.
    ''' </summary>
    Public Const ItemKillersBack As String = LogBackKey

    ' News menu: the toggle and close items added and compared (NewsScript.ShowNewsMenu).
    Public Const ToggleItemKey As String = ToggleItemName
    ''' <summary>
    ''' ToggleItemKey and CloseItemKey resolve to "ToggleItemName" and "CloseItemName".
    ''' ToggleItemText and CloseItemText are not joined, so only the Name bases take part in the
    ''' match.
    ''' </summary>
    Public Const CloseItemKey As String = CloseItemName

    ' Settings ini: each value written by the settings menu (PortalScript.MenuKeys, .RedSky) under the section and key it is
    ' read back from at load (PortalScript.Initialize).
    Public Const FreezeSection As String = FrozenSection
    ''' <summary>
    ''' Each ini pair resolves section and key together: FreezeSection and FreezeKey become
    ''' "FrozenSection" and "FrozenKey". A value written under one pair and read under another would
    ''' not be found at load, so change both halves of a pair together.
    ''' </summary>
    Public Const FreezeKey As String = FrozenKey
    Public Const HudSection As String = ShowHudSection
    Public Const HudKey As String = ShowHudKey
    Public Const HotkeysSection As String = HotkeysEnabledSection
    Public Const HotkeysKey As String = HotkeysEnabledKey
    Public Const ReverseSection As String = ReversingSection
    Public Const ReverseKey As String = ReversingKey
    Public Const MassKillSection As String = AutoBrakeSection
    Public Const MassKillKey As String = AutoBrakeKey
    Public Const LockDoorsSection As String = DoorsLockedSection
    Public Const LockDoorsKey As String = DoorsLockedKey
    ''' <summary>
    ''' Stored names follow the bases, not the setting. The spawn radius is kept under the
    ''' ThrottleLimit bases and the camera mode under the SpawnLimit bases, so CameraModeKey reads
    ''' "SpawnLimitKey".
    ''' </summary>
    Public Const SpawnRadiusSection As String = ThrottleLimitSection
    Public Const SpawnRadiusKey As String = ThrottleLimitKey
    Public Const CameraModeSection As String = SpawnLimitSection
    Public Const CameraModeKey As String = SpawnLimitKey
    ''' <summary>
    ''' SettingsSection joins only a section, "EnabledSection", with no key beside it. EnabledKey
    ''' stays unjoined, so any key under this section keeps its own name.
    ''' </summary>
    Public Const SettingsSection As String = EnabledSection
    ''' <summary>
    ''' PowerSection and PowerKey take the GlovePower bases. GloveSection, GloveSizeKey and
    ''' GloveOffsetKey are separate texts and are not part of this pair.
    ''' </summary>
    Public Const PowerSection As String = GlovePowerSection
    Public Const PowerKey As String = GlovePowerKey

    ' Camera ini (PortalScript.Targeting): the camera preset written and read; the wheel distance saved under one key
    ' whichever way the wheel turns, and read back under the speed's name.
    Public Const CamModeWriteSection As String = CamModeReadSection
    ''' <summary>
    ''' The write pair is declared as the read pair, so the preset saved is the one found on the
    ''' next read. Both CamModeWriteSection and CamModeReadSection carry "CamModeReadSection".
    ''' </summary>
    Public Const CamModeWriteKey As String = CamModeReadKey
    ''' <summary>
    ''' The increase, decrease and speed pairs all end at CamDistDecSection and CamDistDecKey, so
    ''' they touch one ini entry. A wheel step in either direction overwrites the value that the
    ''' speed read returns.
    ''' </summary>
    Public Const CamDistIncSection As String = CamDistDecSection
    Public Const CamDistIncKey As String = CamDistDecKey
    Public Const CamSpeedSection As String = CamDistDecSection
    Public Const CamSpeedKey As String = CamDistDecKey

    ' Keys ini (PortalScript.Refresh): the open command is cleared where it is read.
    Public Const ResetSection As String = CommandSection
    ''' <summary>
    ''' ResetSection and ResetKey carry "CommandSection" and "CommandKey", so clearing writes to the
    ''' entry that was just read. If the two pairs parted, the clear would go elsewhere and the
    ''' command would stay in place.
    ''' </summary>
    Public Const ResetKey As String = CommandKey

    ' News ini (NewsScript): the last news id and the last seen id, saved where they are loaded.
    Public Const NewsIdSectionWrite As String = NewsIdSectionRead
    ''' <summary>
    ''' Both write names equal the read names, so the id written is the one loaded later. NewsId and
    ''' SeenId keep separate bases, so saving one id never overwrites the other.
    ''' </summary>
    Public Const NewsIdKeyWrite As String = NewsIdKeyRead
    Public Const SeenIdSectionWrite As String = SeenIdSectionRead
    Public Const SeenIdKeyWrite As String = SeenIdKeyRead

    ' News history file (NewsScript): one file, read, checked, deleted and written.
    Public Const HistoryFileCheck As String = HistoryFileRead
    ''' <summary>
    ''' The check, the delete and the write all name "HistoryFileRead", so they act on the file that
    ''' was read. A separate base for any one of them would split the work across two files.
    ''' </summary>
    Public Const HistoryFileDelete As String = HistoryFileRead
    Public Const HistoryFileWrite As String = HistoryFileRead

    ' Particle assets: an effect name is triggered with the asset that holds it (HandFxName with HandFxAsset at
    ' Effects.ShockWaveFx, ImpactFxName with ImpactFxAsset at Effects.LiftSlam and AirborneProp.Detonate).
    Public Const HandFxDict As String = HandFxAsset
    Public Const ImpactFxDict As String = ImpactFxAsset

    ' Meteor rain (Effects.MeteorRain) respawns a prop whose Tick threw unstableIssueText. AirborneProp.Tick
    ' throws two messages only when Not AbortOnFailure (the replaceable failures): the target
    ' reached unstarted (whose AbortOnFailure twin is TargetReachedMessage) and the slow flight in frozen time.
    ' The normal end after detonation (DebugTimeoutMessage) is not replaced. unstableIssueText is used unqualified
    ' in Effects.MeteorRain; as a member of this Module it resolves there.
    Public Const unstableIssueText As String = TargetReachedUnstartedMessage
    Public Const FlightStartedMessage As String = TargetReachedUnstartedMessage

    ' Animations: where one clip is checked, played, sped, timed or stopped under several names, they are declared as
    ' the name it is played under. The next seven groups are one clip, because the code uses the same names in each:
    ' StopAnim (jump(), the jump hang, the stone lift, the portal cast and attack()), HoldSpeed, CheckAnim, ThrowCheck,
    ' ThrowSpeed and ChargeAnim (the jump charge, and ReleaseBlackHole).
    ' Jump charge pose (Effects.JumpCharge chargeJump: checked, played, slowed, held; jump() stops it).
    Public Const ChargeAnimDict As String = JumpAnimDict
    Public Const ChargeAnimName As String = JumpChargeAnimName
    Public Const ChargeLoopDict As String = JumpAnimDict
    Public Const ChargeLoopAnimName As String = JumpChargeAnimName
    Public Const ChargeHoldDict As String = JumpAnimDict
    Public Const ChargeHoldAnimName As String = JumpChargeAnimName
    ''' <summary>
    ''' StopAnimDict and StopAnimName equal the charge names, so the stop issued after the jump ends
    ''' the charge pose itself.
    ''' </summary>
    Public Const StopAnimDict As String = JumpAnimDict
    Public Const StopAnimName As String = JumpChargeAnimName

    ' Jump hang pose (Effects.JumpFlight: checked, played, sped, held, stopped).
    Public Const PlayAnimDict As String = JumpAnimDict
    Public Const PlayAnimName As String = JumpChargeAnimName
    Public Const CheckAnimDict As String = JumpAnimDict
    Public Const CheckAnimName As String = JumpChargeAnimName
    Public Const SpeedAnimDict As String = JumpAnimDict
    Public Const SpeedAnimName As String = JumpChargeAnimName
    Public Const HoldSpeedDict As String = JumpAnimDict
    Public Const HoldSpeedName As String = JumpChargeAnimName
    Public Const HoldTimeDict As String = JumpAnimDict
    Public Const HoldTimeName As String = JumpChargeAnimName

    ' Stone lift and throw (Effects.LiftSlam UpdateLiftThrow: checked, played, sped, held, thrown, finished, stopped).
    Public Const LiftPlayDict As String = JumpAnimDict
    Public Const LiftPlayName As String = JumpChargeAnimName
    ''' <summary>
    ''' LiftCheckDict and LiftSpeedDict are also used by the mind grab hold clip, but that clip's
    ''' Anim names resolve to HoldPlayAnim. So one dict serves two clip names: LiftSpeedName is
    ''' "JumpChargeAnimName", while LiftSpeedAnim is "HoldPlayAnim".
    ''' </summary>
    Public Const LiftCheckDict As String = JumpAnimDict
    Public Const LiftCheckName As String = JumpChargeAnimName
    Public Const LiftSpeedDict As String = JumpAnimDict
    Public Const LiftSpeedName As String = JumpChargeAnimName
    Public Const ThrowSpeedDict As String = JumpAnimDict
    Public Const ThrowSpeedName As String = JumpChargeAnimName
    Public Const ThrowCheckDict As String = JumpAnimDict
    Public Const ThrowCheckName As String = JumpChargeAnimName
    ''' <summary>
    ''' FinishCheck resolves like the rest, so the finish test reads the state of the same clip used
    ''' by the lift and throw steps.
    ''' </summary>
    Public Const FinishCheckDict As String = JumpAnimDict
    Public Const FinishCheckName As String = JumpChargeAnimName

    ' Lamp-pole throw (Effects.PoleThrow UpdateGrab: checked, played, sped, released, followed, ended, stopped).
    Public Const ThrowPlayDict As String = JumpAnimDict
    Public Const ThrowPlayName As String = JumpChargeAnimName
    Public Const ThrowReleaseDict As String = JumpAnimDict
    Public Const ThrowReleaseName As String = JumpChargeAnimName
    Public Const ThrowFollowSpeedDict As String = JumpAnimDict
    Public Const ThrowFollowSpeedName As String = JumpChargeAnimName
    Public Const ThrowEndDict As String = JumpAnimDict
    Public Const ThrowEndName As String = JumpChargeAnimName
    Public Const ThrowStopDict As String = JumpAnimDict
    Public Const ThrowStopName As String = JumpChargeAnimName

    ' Portal cast (Effects.PortalOpening: played at 0.0464, raised to 0.314, eased, stopped by CancelPortalOpening).
    Public Const ShootLowAnimDict As String = JumpAnimDict
    Public Const ShootLowAnimName As String = JumpChargeAnimName
    Public Const AimLowAnimDict As String = JumpAnimDict
    Public Const AimLowAnimName As String = JumpChargeAnimName
    Public Const ArmRaiseAnimDict As String = JumpAnimDict
    Public Const ArmRaiseAnimName As String = JumpChargeAnimName
    Public Const ArmRaiseSpeedAnimDict As String = JumpAnimDict
    Public Const ArmRaiseSpeedAnimName As String = JumpChargeAnimName
    Public Const ArmRaiseTimeAnimDict As String = JumpAnimDict
    Public Const ArmRaiseTimeAnimName As String = JumpChargeAnimName
    ''' <summary>
    ''' AirToGroundTime and AirToGroundSpeed read time and set speed on the same pair, so the speed
    ''' change and the time read refer to one clip.
    ''' </summary>
    Public Const AirToGroundTimeAnimDict As String = JumpAnimDict
    Public Const AirToGroundTimeAnimName As String = JumpChargeAnimName
    Public Const AirToGroundSpeedAnimDict As String = JumpAnimDict
    Public Const AirToGroundSpeedAnimName As String = JumpChargeAnimName
    Public Const AimEasingAnimDict As String = JumpAnimDict
    Public Const AimEasingAnimName As String = JumpChargeAnimName

    ' Black hole cast (Effects.BlackHoleCast UpdateBlackHoles; ReleaseBlackHole, Effects.TimeStone, stops it as ChargeAnim).
    Public Const IntroPlayAnimDict As String = JumpAnimDict
    Public Const IntroPlayAnimName As String = JumpChargeAnimName
    Public Const IntroCheckAnimDict As String = JumpAnimDict
    Public Const IntroCheckAnimName As String = JumpChargeAnimName
    Public Const IntroSpeedAnimDict As String = JumpAnimDict
    Public Const IntroSpeedAnimName As String = JumpChargeAnimName
    Public Const CastCheckAnimDict As String = JumpAnimDict
    Public Const CastCheckAnimName As String = JumpChargeAnimName
    Public Const CastTimeAnimDict As String = JumpAnimDict
    Public Const CastTimeAnimName As String = JumpChargeAnimName
    Public Const CastHoldAnimDict As String = JumpAnimDict
    Public Const CastHoldAnimName As String = JumpChargeAnimName
    Public Const ReleaseSpeedAnimDict As String = JumpAnimDict
    Public Const ReleaseSpeedAnimName As String = JumpChargeAnimName

    ' Bystander loop (Effects.SnapCrowd UpdateAgents: not replayed while the check clip plays).
    Public Const LoopAnimDict As String = JumpAnimDict
    Public Const LoopAnimName As String = JumpChargeAnimName

    ' Soul steal, the user's clip (Effects.SoulDrain UpdateSoulShots; StopSoulDrain, Effects.BlackHoleCast, stops it).
    Public Const dOV4s1pjY49K9brzSapRX13dy6fC0WYRbXRGWG6fC0WYRbXRGWGAUgpraDVjeE4A As String = [me]
    Public Const PABYPRKkwRqoBPABYPRKkwRqo6QUgHqDvYlPRT6sRLxyosY0cQNAsRLxyosY0cQA As String = t1fPWCNZmKFr0KW98lAslavYW7OqoptcwmCWbP6OqoptcwmCWbPAlJKBCO1aO59A
    Public Const gfxF1cVaQgvL1gfxF1cVaQgvL7Y6UcmOcmyGWa6dTrHdzSnbqjuAdTrHdzSnbqjA As String = [me]
    Public Const Xve0enpbNSqZ2TGiiQNzbN0aT7TGiiQNzbN0aT6mkQ2IB5nbAQ5Ap3Y67NSQzBKA As String = t1fPWCNZmKFr0KW98lAslavYW7OqoptcwmCWbP6OqoptcwmCWbPAlJKBCO1aO59A
    Public Const vI7bi9woaYyV4vI7bi9woaYyV7H8jvOa8AmWb86L5IAF9NAo4eSAL5IAF9NAo4eA As String = [me]
    Public Const QaZLyxipdhv45juS1oZYp8G3z7juS1oZYp8G3z6VNPNSLj0LrjeAajcTbZt0lRPA As String = t1fPWCNZmKFr0KW98lAslavYW7OqoptcwmCWbP6OqoptcwmCWbPAlJKBCO1aO59A
    Public Const nKuuvLb1Kns17nKuuvLb1Kns17AoRF17grYNgh647uKVLprvwYbA47uKVLprvwYA As String = [me]
    Public Const vdbgc7G2qYyE8yZlMSk42S69X7yZlMSk42S69X6ERl4QXos65e9AIMbnx6fsXIWA As String = t1fPWCNZmKFr0KW98lAslavYW7OqoptcwmCWbP6OqoptcwmCWbPAlJKBCO1aO59A
    Public Const IMbnx6fsXIW39pEt67Xd3jG3j7m9SCO6n3rTqA6m9SCO6n3rTqAAS1vYivJtgSPA As String = [me]
    Public Const Xy4EZW7t50QaBXy4EZW7t50Qa7dTmaiJr4IdlD6YnFfrXi4iBT6AYnFfrXi4iBTA As String = t1fPWCNZmKFr0KW98lAslavYW7OqoptcwmCWbP6OqoptcwmCWbPAlJKBCO1aO59A
    Public Const rkiTooT1nVpo94CQoHdQEbUPU89YYW6DyEB2oN69YYW6DyEB2oNAyAxEqA62NflA As String = [me]
    Public Const uLNviDP2nDUJBuLNviDP2nDUJ8JorGZAhFzota6N88LjcWFcOErAN88LjcWFcOEA As String = t1fPWCNZmKFr0KW98lAslavYW7OqoptcwmCWbP6OqoptcwmCWbPAlJKBCO1aO59A
    Public Const mdjhNOl3OzZWChaINEau3MaaP8haINEau3MaaP6XRZ5xO9Ga882AcNTQQzAHykuA As String = [me]
    Public Const cNTQQzAHykuM0YEO7TQk4oKVA9UBdDdNZ4Puku6UBdDdNZ4PukuAk17ZVBiH8WpA As String = t1fPWCNZmKFr0KW98lAslavYW7OqoptcwmCWbP6OqoptcwmCWbPAlJKBCO1aO59A
    ''' <summary>
    ''' StopChargeAnimDict and StopChargeAnimName equal the same two bases, so StopSoulDrain ends
    ''' the clip that the seven pairs above started, checked and timed.
    ''' </summary>
    Public Const StopChargeAnimDict As String = [me]
    Public Const StopChargeAnimName As String = t1fPWCNZmKFr0KW98lAslavYW7OqoptcwmCWbP6OqoptcwmCWbPAlJKBCO1aO59A

    ' Soul steal, the victim's clip (Effects.SoulDrain; StopSoulDrain stops it on the held entity).
    Public Const gGdzEJZutntmCkbO34ukuhMF27kbO34ukuhMF26P3TPoiM5VxZJA1OZ5fIC5HYbA As String = FArZBhh6Wsj51FArZBhh6Wsj58sVNHuVPw3UpM6oSxyl3FwU2NfAoSxyl3FwU2NA
    ''' <summary>
    ''' This group reverses the pattern of the user clip. Dict-position names resolve to
    ''' FArZBhh6Wsj51FArZBhh6Wsj58sVNHuVPw3UpM6oSxyl3FwU2NfAoSxyl3FwU2NA, and clip-position names to
    ''' OIYJVVy7g0oI2UFQOf4Q7uDKC8UFQOf4Q7uDKC6g5ikSsTxjCUqAb2fRHUdx2OgA. Here mg takes the clip
    ''' base and mi the dict base.
    ''' </summary>
    Public Const mg As String = OIYJVVy7g0oI2UFQOf4Q7uDKC8UFQOf4Q7uDKC6g5ikSsTxjCUqAb2fRHUdx2OgA
    Public Const b2fRHUdx2Og73dXq8yGU8FNEO8hrVqrUI8fZyi6hrVqrUI8fZyiASKyCOGxyqYaA As String = FArZBhh6Wsj51FArZBhh6Wsj58sVNHuVPw3UpM6oSxyl3FwU2NfAoSxyl3FwU2NA
    Public Const ag1GZrryk6eF4ag1GZrryk6eF8p7odYfP9Yjut6uUCIOFa9EI3BAuUCIOFa9EI3A As String = OIYJVVy7g0oI2UFQOf4Q7uDKC8UFQOf4Q7uDKC6g5ikSsTxjCUqAb2fRHUdx2OgA
    Public Const mi As String = FArZBhh6Wsj51FArZBhh6Wsj58sVNHuVPw3UpM6oSxyl3FwU2NfAoSxyl3FwU2NA
    Public Const r4W7SfuBZelH6LZ0VfS0A0EKv8RWg9V1XAPotE6RWg9V1XAPotEAjMBXmSaCdOgA As String = OIYJVVy7g0oI2UFQOf4Q7uDKC8UFQOf4Q7uDKC6g5ikSsTxjCUqAb2fRHUdx2OgA
    Public Const eJobv1PCxyZn7eJobv1PCxyZn8a9KwBpr0mayR6e6yA0Rx0A88KAe6yA0Rx0A88A As String = FArZBhh6Wsj51FArZBhh6Wsj58sVNHuVPw3UpM6oSxyl3FwU2NfAoSxyl3FwU2NA
    Public Const VbVMlD3DC7ey8Rvq1bRUDcJVG8Rvq1bRUDcJVG6nOfOgEd1QI3XArkiTooT1nVpA As String = OIYJVVy7g0oI2UFQOf4Q7uDKC8UFQOf4Q7uDKC6g5ikSsTxjCUqAb2fRHUdx2OgA
    ''' <summary>
    ''' StopHeldAnimDict and StopHeldAnimName resolve to the same two bases as the group above, so
    ''' the stop on the held entity names the clip the victim was given.
    ''' </summary>
    Public Const StopHeldAnimDict As String = FArZBhh6Wsj51FArZBhh6Wsj58sVNHuVPw3UpM6oSxyl3FwU2NfAoSxyl3FwU2NA
    Public Const StopHeldAnimName As String = OIYJVVy7g0oI2UFQOf4Q7uDKC8UFQOf4Q7uDKC6g5ikSsTxjCUqAb2fRHUdx2OgA

    ' Glove shot, first clip (Effects.BeamCharge stages 1-2); PlayChargeRelease (Effects.ShockWaveFx) stops it as ChargeAnim 1.
    Public Const AnimDict01 As String = AnimDict02
    Public Const AnimName01 As String = AnimName02
    Public Const AnimDict03 As String = AnimDict02
    Public Const AnimName03 As String = AnimName02
    Public Const AnimDict04 As String = AnimDict02
    Public Const AnimName04 As String = AnimName02
    Public Const ChargeAnimDict1 As String = AnimDict02
    Public Const ChargeAnimName1 As String = AnimName02

    ' Glove shot, pose held at 0.56 (Effects.BeamCharge stages 3-5); stopped as ChargeAnim 2.
    Public Const AnimDict05 As String = AnimDict06
    Public Const AnimName05 As String = AnimName06
    Public Const AnimDict09 As String = AnimDict06
    Public Const AnimName09 As String = AnimName06
    Public Const AnimDict10 As String = AnimDict06
    Public Const AnimName10 As String = AnimName06
    Public Const AnimDict11 As String = AnimDict06
    Public Const AnimName11 As String = AnimName06
    Public Const AnimDict15 As String = AnimDict06
    Public Const AnimName15 As String = AnimName06
    Public Const AnimDict16 As String = AnimDict06
    Public Const AnimName16 As String = AnimName06
    ''' <summary>
    ''' ChargeAnimDict2 and ChargeAnimName2 close the 0.56 group, so stopping as ChargeAnim 2 ends
    ''' that held pose and not the other two glove clips.
    ''' </summary>
    Public Const ChargeAnimDict2 As String = AnimDict06
    Public Const ChargeAnimName2 As String = AnimName06

    ' Glove shot, upper-body pose held at 0.2679 (Effects.BeamCharge stages 3-5); stopped as ChargeAnim 3.
    Public Const AnimDict07 As String = AnimDict08
    Public Const AnimName07 As String = AnimName08
    Public Const AnimDict12 As String = AnimDict08
    Public Const AnimName12 As String = AnimName08
    Public Const AnimDict13 As String = AnimDict08
    Public Const AnimName13 As String = AnimName08
    Public Const AnimDict14 As String = AnimDict08
    Public Const AnimName14 As String = AnimName08
    Public Const AnimDict17 As String = AnimDict08
    Public Const AnimName17 As String = AnimName08
    Public Const AnimDict18 As String = AnimDict08
    Public Const AnimName18 As String = AnimName08
    Public Const ChargeAnimDict3 As String = AnimDict08
    Public Const ChargeAnimName3 As String = AnimName08

    ' Mass kill snap (Effects.MassKill UpdateSnapSequence; TriggerPanic, Effects.SnapCrowd, stops it while FleeStage > 0).
    Public Const SnapAnimDict As String = SnapAnimDictPlay
    Public Const SnapAnimName As String = SnapAnimNamePlay
    Public Const SnapAnimDictCheck As String = SnapAnimDictPlay
    Public Const SnapAnimNameCheck As String = SnapAnimNamePlay
    Public Const SnapAnimDictPause As String = SnapAnimDictPlay
    Public Const SnapAnimNamePause As String = SnapAnimNamePlay
    Public Const SnapAnimDictHold As String = SnapAnimDictPlay
    Public Const SnapAnimNameHold As String = SnapAnimNamePlay
    Public Const SnapAnimDictFreeze As String = SnapAnimDictPlay
    Public Const SnapAnimNameFreeze As String = SnapAnimNamePlay
    Public Const SnapAnimDictFreezeTime As String = SnapAnimDictPlay
    Public Const SnapAnimNameFreezeTime As String = SnapAnimNamePlay
    Public Const SnapAnimDictRelease As String = SnapAnimDictPlay
    Public Const SnapAnimNameRelease As String = SnapAnimNamePlay
    Public Const SnapAnimDictStop As String = SnapAnimDictPlay
    Public Const SnapAnimNameStop As String = SnapAnimNamePlay
    ''' <summary>
    ''' UserAnim is the pair the panic stop uses. It must equal the play pair, otherwise the stop
    ''' while FleeStage is above zero would name a different clip.
    ''' </summary>
    Public Const UserAnimDict As String = SnapAnimDictPlay
    Public Const UserAnimName As String = SnapAnimNamePlay

    ' Turn into stone (Effects.StoneTransform UpdateStoneAttack and ResetStoneAttack).
    Public Const StoneAnimDictA As String = StoneAnimDictB
    Public Const StoneAnimNameA As String = StoneAnimNameB
    Public Const StoneAnimDictC As String = StoneAnimDictB
    Public Const StoneAnimNameC As String = StoneAnimNameB
    Public Const StoneAnimDictD As String = StoneAnimDictB
    Public Const StoneAnimNameD As String = StoneAnimNameB
    Public Const StoneAnimDictE As String = StoneAnimDictB
    Public Const StoneAnimNameE As String = StoneAnimNameB
    Public Const StoneAnimDictF As String = StoneAnimDictB
    Public Const StoneAnimNameF As String = StoneAnimNameB
    Public Const StoneAnimDictG As String = StoneAnimDictB
    Public Const StoneAnimNameG As String = StoneAnimNameB
    Public Const StoneAnimDictH As String = StoneAnimDictB
    Public Const StoneAnimNameH As String = StoneAnimNameB
    Public Const StoneAnimDictI As String = StoneAnimDictB
    Public Const StoneAnimNameI As String = StoneAnimNameB
    Public Const StoneAnimDictJ As String = StoneAnimDictB
    Public Const StoneAnimNameJ As String = StoneAnimNameB

    ' Time stone raise (Effects.TimeStone stages 1-3); StopAnimations (Effects.TimeScaling) stops it as LowerBody.
    ' StopAnimations stops both clips together, so either order of LowerBody/UpperBody stops both.
    Public Const TimeStoneRaiseCheckDict As String = TimeStoneRaiseDict
    Public Const TimeStoneRaiseCheckName As String = TimeStoneRaiseName
    Public Const TimeStoneHoldCheckDict As String = TimeStoneRaiseDict
    Public Const TimeStoneHoldCheckName As String = TimeStoneRaiseName
    Public Const TimeStoneHoldDict As String = TimeStoneRaiseDict
    Public Const TimeStoneHoldName As String = TimeStoneRaiseName
    Public Const TimeStoneReleaseDict As String = TimeStoneRaiseDict
    Public Const TimeStoneReleaseName As String = TimeStoneRaiseName
    Public Const LowerBodyDict As String = TimeStoneRaiseDict
    Public Const LowerBodyAnim As String = TimeStoneRaiseName

    ' Time stone end (Effects.TimeStone stages 5-6); StopAnimations stops it as UpperBody.
    Public Const TimeStoneEndCheckDict As String = TimeStoneEndDict
    Public Const TimeStoneEndCheckName As String = TimeStoneEndName
    Public Const TimeStoneEndSpeedDict As String = TimeStoneEndDict
    Public Const TimeStoneEndSpeedName As String = TimeStoneEndName
    Public Const TimeStoneFinishCheckDict As String = TimeStoneEndDict
    Public Const TimeStoneFinishCheckName As String = TimeStoneEndName
    Public Const UpperBodyDict As String = TimeStoneEndDict
    Public Const UpperBodyAnim As String = TimeStoneEndName

    ' Ground smash charge pose (Effects.SmashDive UpdateGroundSmash); StopGloveAnims (Effects.SmashImpact) stops it as GloveAnim 1.
    Public Const ChargeAnimDictA As String = ChargeAnimDictB
    Public Const ChargeAnimNameA As String = ChargeAnimNameB
    Public Const ChargeAnimDictC As String = ChargeAnimDictB
    Public Const ChargeAnimNameC As String = ChargeAnimNameB
    Public Const ChargeAnimDictD As String = ChargeAnimDictB
    Public Const ChargeAnimNameD As String = ChargeAnimNameB
    Public Const GloveAnimDict1 As String = ChargeAnimDictB
    Public Const GloveAnimName1 As String = ChargeAnimNameB

    ' Ground smash raised arm (upper body, Effects.SmashDive); stopped as GloveAnim 2.
    Public Const RaiseAnimDictA As String = RaiseAnimDictB
    Public Const RaiseAnimNameA As String = RaiseAnimNameB
    Public Const RaiseAnimDictC As String = RaiseAnimDictB
    Public Const RaiseAnimNameC As String = RaiseAnimNameB
    Public Const RaiseAnimDictD As String = RaiseAnimDictB
    Public Const RaiseAnimNameD As String = RaiseAnimNameB
    Public Const RaiseAnimDictE As String = RaiseAnimDictB
    Public Const RaiseAnimNameE As String = RaiseAnimNameB
    Public Const GloveAnimDict2 As String = RaiseAnimDictB
    Public Const GloveAnimName2 As String = RaiseAnimNameB

    ' Ground smash impact (Effects.SmashDive); stopped as GloveAnim 3.
    Public Const SmashAnimDictA As String = SmashAnimDictB
    Public Const SmashAnimNameA As String = SmashAnimNameB
    Public Const SmashAnimDictC As String = SmashAnimDictB
    Public Const SmashAnimNameC As String = SmashAnimNameB
    Public Const SmashAnimDictD As String = SmashAnimDictB
    Public Const SmashAnimNameD As String = SmashAnimNameB
    Public Const GloveAnimDict3 As String = SmashAnimDictB
    Public Const GloveAnimName3 As String = SmashAnimNameB

    ' Mind grab struggle pose (Effects.TargetSprint UpdateGrabPose while _animStopPending; PullGrabbedEntity,
    ' Effects.MindGrab, stops it and clears _animStopPending).
    Public Const AirAnimDict1 As String = AirAnimDict2
    Public Const AirAnimName1 As String = AirAnimName2
    Public Const AirAnimDict3 As String = AirAnimDict2
    Public Const AirAnimName3 As String = AirAnimName2
    Public Const AirAnimDict4 As String = AirAnimDict2
    Public Const AirAnimName4 As String = AirAnimName2
    Public Const AirAnimDict5 As String = AirAnimDict2
    Public Const AirAnimName5 As String = AirAnimName2
    Public Const GrabStruggleDict As String = AirAnimDict2
    Public Const GrabStruggleAnim As String = AirAnimName2

    ' Mind grab hold clip (Effects.MindGrab steps 3-4); ReleaseGrabbedEntity stops it as Release 1. Its dict names
    ' LiftSpeedDict and LiftCheckDict are shared with the stone lift above, so the dict joins that one.
    Public Const HoldPlayDict As String = JumpAnimDict
    Public Const HoldCheckDict As String = JumpAnimDict
    Public Const HoldCheckAnim As String = HoldPlayAnim
    Public Const LiftSpeedAnim As String = HoldPlayAnim
    Public Const LiftCheckAnim As String = HoldPlayAnim
    Public Const ReleaseDict1 As String = JumpAnimDict
    Public Const ReleaseAnim1 As String = HoldPlayAnim

    ' Mind grab wind-up held at 0.56 (Effects.MindGrab steps 5-7); stopped as Release 2.
    Public Const WindUpCheckDict As String = WindUpPlayDict
    Public Const WindUpCheckAnim As String = WindUpPlayAnim
    Public Const WindUpHoldCheckDict As String = WindUpPlayDict
    Public Const WindUpHoldCheckAnim As String = WindUpPlayAnim
    Public Const WindUpHoldSpeedDict As String = WindUpPlayDict
    Public Const WindUpHoldSpeedAnim As String = WindUpPlayAnim
    Public Const WindUpHoldTimeDict As String = WindUpPlayDict
    Public Const WindUpHoldTimeAnim As String = WindUpPlayAnim
    Public Const ThrownWindUpSpeedDict As String = WindUpPlayDict
    Public Const ThrownWindUpSpeedAnim As String = WindUpPlayAnim
    Public Const ThrownWindUpTimeDict As String = WindUpPlayDict
    Public Const ThrownWindUpTimeAnim As String = WindUpPlayAnim
    Public Const ReleaseDict2 As String = WindUpPlayDict
    Public Const ReleaseAnim2 As String = WindUpPlayAnim

    ' Mind grab throw pose held at 0.2679 (Effects.MindGrab steps 5-7); stopped as Release 3.
    Public Const ThrowPoseCheckDict As String = ThrowPosePlayDict
    Public Const ThrowPoseCheckAnim As String = ThrowPosePlayAnim
    Public Const ThrowPoseHoldCheckDict As String = ThrowPosePlayDict
    Public Const ThrowPoseHoldCheckAnim As String = ThrowPosePlayAnim
    Public Const ThrowPoseSpeedDict As String = ThrowPosePlayDict
    Public Const ThrowPoseSpeedAnim As String = ThrowPosePlayAnim
    Public Const ThrowPoseTimeDict As String = ThrowPosePlayDict
    Public Const ThrowPoseTimeAnim As String = ThrowPosePlayAnim
    Public Const ThrownPoseSpeedDict As String = ThrowPosePlayDict
    Public Const ThrownPoseSpeedAnim As String = ThrowPosePlayAnim
    Public Const ThrownPoseTimeDict As String = ThrowPosePlayDict
    Public Const ThrownPoseTimeAnim As String = ThrowPosePlayAnim
    Public Const ReleaseDict3 As String = ThrowPosePlayDict
    Public Const ReleaseAnim3 As String = ThrowPosePlayAnim

    ' High fall landing (Effects.LandingAnims UpdateLandingAnim); StopLandingAnims stops it as JumpStop 1.
    Public Const HighFallCheckDict As String = HighFallPlayDict
    Public Const HighFallCheckName As String = HighFallPlayName
    Public Const HighFallSlowDict As String = HighFallPlayDict
    Public Const HighFallSlowName As String = HighFallPlayName
    Public Const HighFallTimeDict As String = HighFallPlayDict
    Public Const HighFallTimeName As String = HighFallPlayName
    Public Const HighFallResumeDict As String = HighFallPlayDict
    Public Const HighFallResumeName As String = HighFallPlayName
    Public Const HighFallEndDict As String = HighFallPlayDict
    Public Const HighFallEndName As String = HighFallPlayName
    Public Const JumpStopDict1 As String = HighFallPlayDict
    Public Const JumpStopName1 As String = HighFallPlayName

    ' Standing landing (Effects.LandingAnims); stopped as JumpStop 2.
    Public Const LandStopCheckDict As String = LandStopPlayDict
    Public Const LandStopCheckName As String = LandStopPlayName
    Public Const LandStopSpeedDict As String = LandStopPlayDict
    Public Const LandStopSpeedName As String = LandStopPlayName
    Public Const LandStopTimeDict As String = LandStopPlayDict
    Public Const LandStopTimeName As String = LandStopPlayName
    Public Const LandStopEndDict As String = LandStopPlayDict
    Public Const LandStopEndName As String = LandStopPlayName
    Public Const JumpStopDict2 As String = LandStopPlayDict
    Public Const JumpStopName2 As String = LandStopPlayName

    ' Running landing, left or right by the side letter (Effects.LandingAnims); StopLandingAnims stops both sides as
    ' JumpStop 3 and 4, the clip names being the prefix and the side letter.
    Public Const LandRunCheckDict As String = LandRunPlayDict
    Public Const LandRunSpeedDict As String = LandRunPlayDict
    Public Const LandRunTimeDict As String = LandRunPlayDict
    Public Const LandRunEndDict As String = LandRunPlayDict
    Public Const JumpStopDict3 As String = LandRunPlayDict
    Public Const JumpStopDict4 As String = LandRunPlayDict
    Public Const LandRunCheckPrefix As String = LandRunPlayPrefix
    Public Const LandRunSpeedPrefix As String = LandRunPlayPrefix
    Public Const LandRunTimePrefix As String = LandRunPlayPrefix
    Public Const LandRunEndPrefix As String = LandRunPlayPrefix
    ''' <summary>
    ''' These are constant expressions fixed at compile time. JumpStopName3 is "LandRunPlayPrefixl"
    ''' and JumpStopName4 is "LandRunPlayPrefixr", so the stop covers both sides whichever one was
    ''' played.
    ''' </summary>
    Public Const JumpStopName3 As String = LandRunPlayPrefix & "l"
    Public Const JumpStopName4 As String = LandRunPlayPrefix & "r"

    ' Sprint stop clip (Effects.SprintLoop _stopStage: checked, played, sped; EndSprintStopAnim, Effects.LandingAnims, stops it).
    ' Effects.AirPose HandleGrabInput checks and speeds it under the same names.
    Public Const LandCheckDict As String = LandDict
    Public Const LandCheckAnim As String = LandAnim
    Public Const LandSpeedDict As String = LandDict
    Public Const LandSpeedAnim As String = LandAnim
    Public Const ChargeStopDict As String = LandDict
    Public Const ChargeStopName As String = LandAnim

    ' Walk clip (Effects.SprintLoop: played as WalkAnimName with the sprint dict; StopSprint stops it as SprintStopAnim).
    Public Const SprintStopAnim As String = WalkAnimName

    ' Fall clip (AttackBehavior.Movement PlayFallingAnim and Effects.AirPose HandleGrabInput: checked and played).
    Public Const FallCheckDict As String = FallDict
    Public Const FallCheckAnim As String = FallAnim
    Public Const FallPlayDict As String = FallDict
    Public Const FallPlayAnim As String = FallAnim

    ' Grab overlay (Effects.AirPose HandleGrabInput: played as GrabOverlay, stopped in upright mode as OverlayStop).
    Public Const OverlayStopDict As String = GrabOverlayDict
    Public Const OverlayStopAnim As String = GrabOverlayAnim

    ' Jump landing (Effects.SlamAttack HandleJumpLanding: stops the clip it checks).
    Public Const JumpDict2 As String = JumpDict1
    Public Const JumpClip2 As String = JumpClip1

    ' Slam jump clip (Effects.SlamAttack UpdateJumpAttack: checked, played, timed).
    Public Const JumpDict3 As String = JumpDict4
    Public Const JumpClip3 As String = JumpClip4
    Public Const JumpDict5 As String = JumpDict4
    Public Const JumpClip5 As String = JumpClip4

    ' Slam clip (Effects.SlamAttack UpdateJumpAttack: checked, played at 0.31, held at 0.41, resumed, ended at 0.47).
    Public Const JumpDict6 As String = JumpDict7
    Public Const SlamClip1 As String = SlamClip2
    Public Const JumpDict8 As String = JumpDict7
    Public Const SlamClip3 As String = SlamClip2
    Public Const JumpDict9 As String = JumpDict7
    Public Const SlamClip4 As String = SlamClip2
    Public Const JumpDict10 As String = JumpDict7
    Public Const LandClip1 As String = SlamClip2

    ' Stone editor pull pose (PortalScript.Placement: checked, played, paused, held).
    Public Const PowerPullDict As String = PowerPullDict2
    Public Const PowerPullName As String = PowerPullName2
    Public Const PowerPullDict3 As String = PowerPullDict2
    Public Const PowerPullName3 As String = PowerPullName2
    Public Const PowerPullDict4 As String = PowerPullDict2
    Public Const PowerPullName4 As String = PowerPullName2

#End Region

#Region "News server"
    ''' <summary>The news server's address (a URL prefix), from the NEWS_SERVER_URL environment variable.</summary>
    Public ReadOnly Property NewsServerUrl As String
        Get
            ' The variable is read on each access and not stored, so a change to the process
            ' environment shows on the next read. If NEWS_SERVER_URL is unset,
            ' GetEnvironmentVariable returns Nothing.
            Return Environment.GetEnvironmentVariable("NEWS_SERVER_URL")
        End Get
    End Property
#End Region

#Region "Placeholders"
    ''' <summary>
    ''' Entries here are sorted by name without regard to case; for example, the long "ajcT" name
    ''' sits between AirAnimName2 and AllyBlipName. Order changes no value, but keeping it makes an
    ''' existing base easy to find before a new one is added.
    ''' </summary>
    Public Const AgentDoneMessage As String = "AgentDoneMessage"
    ''' <summary>
    ''' Every value here equals its member's name, and names in one module cannot differ only by
    ''' case. So no two values in this region are equal, even ignoring case, and the joins above are
    ''' the only source of shared text.
    ''' </summary>
    Public Const AimBackKey As String = "AimBackKey"
    Public Const AimBackText As String = "AimBackText"
    Public Const AimDistanceItemKey As String = "AimDistanceItemKey"
    Public Const AimDistanceItemText As String = "AimDistanceItemText"
    Public Const AimDistanceKey As String = "AimDistanceKey"
    Public Const AimDistanceSection As String = "AimDistanceSection"
    Public Const AimDistanceTitle As String = "AimDistanceTitle"
    ''' <summary>
    ''' AimDistanceItemKey and AimHeightItemKey are joined to settings items above. Their Key,
    ''' Section and Title members are not joined and keep their own texts.
    ''' </summary>
    Public Const AimHeightItemKey As String = "AimHeightItemKey"
    Public Const AimHeightItemText As String = "AimHeightItemText"
    Public Const AimHeightKey As String = "AimHeightKey"
    Public Const AimHeightSection As String = "AimHeightSection"
    Public Const AimHeightTitle As String = "AimHeightTitle"
    Public Const AimHotkey As String = "AimHotkey"
    Public Const AimItemPrefix As String = "AimItemPrefix"
    Public Const AimMenuTitle As String = "AimMenuTitle"
    ''' <summary>
    ''' AirAnimDict2 and AirAnimName2 are the bases of the mind grab struggle clip. Five alias pairs
    ''' point at them.
    ''' </summary>
    Public Const AirAnimDict2 As String = "AirAnimDict2"
    Public Const AirAnimName2 As String = "AirAnimName2"
    Public Const ajcTbZt0lRPY6aC6QWMCqw0aB7WXmVLw1qecmU6WXmVLw1qecmUAjAHDulm1RCKA As String = "ajcTbZt0lRPY6aC6QWMCqw0aB7WXmVLw1qecmU6WXmVLw1qecmUAjAHDulm1RCKA"
    Public Const AllyBlipName As String = "AllyBlipName"
    Public Const AllyLabel As String = "AllyLabel"
    ''' <summary>
    ''' AnimDict02, 06 and 08, with the matching AnimName bases, are the three glove-shot clips.
    ''' AnimDict1 to AnimDict8 and AnimName1 to AnimName8 are a separate run of texts that nothing
    ''' above joins.
    ''' </summary>
    Public Const AnimDict02 As String = "AnimDict02"
    Public Const AnimDict06 As String = "AnimDict06"
    Public Const AnimDict08 As String = "AnimDict08"
    Public Const AnimDict1 As String = "AnimDict1"
    Public Const AnimDict2 As String = "AnimDict2"
    Public Const AnimDict3 As String = "AnimDict3"
    Public Const AnimDict4 As String = "AnimDict4"
    Public Const AnimDict5 As String = "AnimDict5"
    Public Const AnimDict6 As String = "AnimDict6"
    Public Const AnimDict7 As String = "AnimDict7"
    Public Const AnimDict8 As String = "AnimDict8"
    Public Const AnimName02 As String = "AnimName02"
    Public Const AnimName06 As String = "AnimName06"
    Public Const AnimName08 As String = "AnimName08"
    Public Const AnimName1 As String = "AnimName1"
    Public Const AnimName2 As String = "AnimName2"
    Public Const AnimName3 As String = "AnimName3"
    Public Const AnimName4 As String = "AnimName4"
    Public Const AnimName5 As String = "AnimName5"
    Public Const AnimName6 As String = "AnimName6"
    Public Const AnimName7 As String = "AnimName7"
    Public Const AnimName8 As String = "AnimName8"
    ''' <summary>
    ''' Each AttackAnim number from one to five has an AttackAnimSet of the same number. Neither run
    ''' is joined above, so each keeps its own text.
    ''' </summary>
    Public Const AttackAnim1 As String = "AttackAnim1"
    Public Const AttackAnim2 As String = "AttackAnim2"
    Public Const AttackAnim3 As String = "AttackAnim3"
    Public Const AttackAnim4 As String = "AttackAnim4"
    Public Const AttackAnim5 As String = "AttackAnim5"
    Public Const AttackAnimSet1 As String = "AttackAnimSet1"
    Public Const AttackAnimSet2 As String = "AttackAnimSet2"
    Public Const AttackAnimSet3 As String = "AttackAnimSet3"
    Public Const AttackAnimSet4 As String = "AttackAnimSet4"
    Public Const AttackAnimSet5 As String = "AttackAnimSet5"
    Public Const AttackErrorPrefix As String = "AttackErrorPrefix"
    Public Const AttackHotkey As String = "AttackHotkey"
    Public Const AttackInProgressMessage As String = "AttackInProgressMessage"
    Public Const AttackStackSeparator As String = "AttackStackSeparator"
    ''' <summary>
    ''' AutoBrakeItemKey, AutoBrakeKey and AutoBrakeSection are the bases of ItemMassKill and the
    ''' MassKill ini pair. AutoBrakeItemText is not joined.
    ''' </summary>
    Public Const AutoBrakeItemKey As String = "AutoBrakeItemKey"
    Public Const AutoBrakeItemText As String = "AutoBrakeItemText"
    Public Const AutoBrakeKey As String = "AutoBrakeKey"
    Public Const AutoBrakeSection As String = "AutoBrakeSection"
    ''' <summary>
    ''' AutoSpawnItemKey backs ItemAutoSpawn, but AutoSpawnKey and AutoSpawnSection have no ini join
    ''' above.
    ''' </summary>
    Public Const AutoSpawnItemKey As String = "AutoSpawnItemKey"
    Public Const AutoSpawnItemText As String = "AutoSpawnItemText"
    Public Const AutoSpawnKey As String = "AutoSpawnKey"
    Public Const AutoSpawnSection As String = "AutoSpawnSection"
    Public Const b6Wo7MhHvUB95WSWVNZWHX2wT8WSWVNZWHX2wT5ivAEjMlU1fX5AmFfuZxuVSEiA As String = "b6Wo7MhHvUB95WSWVNZWHX2wT8WSWVNZWHX2wT5ivAEjMlU1fX5AmFfuZxuVSEiA"
    Public Const BikePropModel1 As String = "BikePropModel1"
    Public Const BikePropModel2 As String = "BikePropModel2"
    Public Const BlackHoleMessage As String = "BlackHoleMessage"
    Public Const BlackHolePrefix As String = "BlackHolePrefix"
    Public Const BlackHoleSuffix As String = "BlackHoleSuffix"
    ''' <summary>
    ''' The Fx members come as Asset and Name pairs with matching numbers or letters. Among them,
    ''' only HandFx and ImpactFx have a Dict alias above.
    ''' </summary>
    Public Const BoneFxAsset1 As String = "BoneFxAsset1"
    Public Const BoneFxAsset2 As String = "BoneFxAsset2"
    Public Const BoneFxName1 As String = "BoneFxName1"
    Public Const BoneFxName2 As String = "BoneFxName2"
    Public Const BonePropFxAsset As String = "BonePropFxAsset"
    Public Const BonePropFxName As String = "BonePropFxName"
    Public Const BrakeHotkey As String = "BrakeHotkey"
    Public Const BrowserIniPath As String = "BrowserIniPath"
    Public Const BrowserKey As String = "BrowserKey"
    Public Const BrowserNotFoundText1 As String = "BrowserNotFoundText1"
    Public Const BrowserNotFoundText2 As String = "BrowserNotFoundText2"
    Public Const BrowserSection As String = "BrowserSection"
    ''' <summary>
    ''' The Cache members back the allies menu through AllyItemPrefix and ItemAlliesBack.
    ''' CacheMenuTitle and CacheBackText are not joined.
    ''' </summary>
    Public Const CacheBackKey As String = "CacheBackKey"
    Public Const CacheBackText As String = "CacheBackText"
    Public Const CacheItemPrefix As String = "CacheItemPrefix"
    Public Const CacheMenuTitle As String = "CacheMenuTitle"
    ''' <summary>
    ''' CamDistDecSection and CamDistDecKey stand behind the CamDistInc and CamSpeed aliases as well
    ''' as the decrease itself. Four aliases and two bases therefore name one ini value.
    ''' </summary>
    Public Const CamDistDecKey As String = "CamDistDecKey"
    Public Const CamDistDecSection As String = "CamDistDecSection"
    Public Const CameraHotkey As String = "CameraHotkey"
    ''' <summary>
    ''' The CamModeRead bases serve both directions for the camera preset, because the write pair is
    ''' declared as them.
    ''' </summary>
    Public Const CamModeReadKey As String = "CamModeReadKey"
    Public Const CamModeReadSection As String = "CamModeReadSection"
    ''' <summary>
    ''' ChargeAnimDictB and ChargeAnimNameB are the ground smash charge clip, reached by four alias
    ''' pairs. The letter B does not order them among A, C and D.
    ''' </summary>
    Public Const ChargeAnimDictB As String = "ChargeAnimDictB"
    Public Const ChargeAnimNameB As String = "ChargeAnimNameB"
    Public Const ChargeLoopSoundName As String = "ChargeLoopSoundName"
    Public Const ChargeReleaseSound As String = "ChargeReleaseSound"
    Public Const ChargeSoundName As String = "ChargeSoundName"
    Public Const ClearAnimHash As String = "ClearAnimHash"
    ''' <summary>
    ''' CloseItemName backs the news close item. CommandKey and CommandSection back the reset pair
    ''' of the keys ini.
    ''' </summary>
    Public Const CloseItemName As String = "CloseItemName"
    Public Const CloseItemText As String = "CloseItemText"
    Public Const CommandKey As String = "CommandKey"
    Public Const CommandSection As String = "CommandSection"
    Public Const ContextHotkey As String = "ContextHotkey"
    Public Const ControllerSubtitle As String = "ControllerSubtitle"
    Public Const CoreGlowFxAsset As String = "CoreGlowFxAsset"
    Public Const CoreGlowFxName As String = "CoreGlowFxName"
    Public Const CustomScreenKey As String = "CustomScreenKey"
    Public Const CustomScreenSection As String = "CustomScreenSection"
    Public Const DatabaseSection As String = "DatabaseSection"
    Public Const DataFileSuffix As String = "DataFileSuffix"
    Public Const DataRootNode As String = "DataRootNode"
    ''' <summary>
    ''' DebugTimeoutMessage has no alias, so it equals neither unstableIssueText nor
    ''' FlightStartedMessage.
    ''' </summary>
    Public Const DebugTimeoutMessage As String = "DebugTimeoutMessage"
    Public Const DerailChanceKey As String = "DerailChanceKey"
    Public Const DerailChanceSection As String = "DerailChanceSection"
    Public Const DestGateAsset As String = "DestGateAsset"
    Public Const DestGateName As String = "DestGateName"
    Public Const DestSparkAsset As String = "DestSparkAsset"
    Public Const DestSparkName As String = "DestSparkName"
    ''' <summary>
    ''' DoorsLocked and DoubleTap each have an ItemKey joined to a settings item. Only DoorsLocked
    ''' also has its Key and Section joined, to the LockDoors ini pair.
    ''' </summary>
    Public Const DoorsLockedItemKey As String = "DoorsLockedItemKey"
    Public Const DoorsLockedItemText As String = "DoorsLockedItemText"
    Public Const DoorsLockedKey As String = "DoorsLockedKey"
    Public Const DoorsLockedSection As String = "DoorsLockedSection"
    Public Const DoubleTapItemKey As String = "DoubleTapItemKey"
    Public Const DoubleTapItemText As String = "DoubleTapItemText"
    Public Const DoubleTapKey As String = "DoubleTapKey"
    Public Const DoubleTapSection As String = "DoubleTapSection"
    Public Const DownloadDoneText As String = "DownloadDoneText"
    Public Const DownloadingDefault As String = "DownloadingDefault"
    Public Const DownloadingText As String = "DownloadingText"
    Public Const e8ahVc8dlXZM4e8ahVc8dlXZM4We40cOsRx6705Rak5TziRdhtvARak5TziRdhtA As String = "e8ahVc8dlXZM4e8ahVc8dlXZM4We40cOsRx6705Rak5TziRdhtvARak5TziRdhtA"
    Public Const EffectErrorPrefix As String = "EffectErrorPrefix"
    Public Const EffectStackSeparator As String = "EffectStackSeparator"
    Public Const EffortSoundExtra As String = "EffortSoundExtra"
    Public Const EffortSoundFolder As String = "EffortSoundFolder"
    Public Const EffortSoundPrefix As String = "EffortSoundPrefix"
    ''' <summary>
    ''' EnabledItemKey is the main menu's Enabled item, and EnabledSection is the settings section.
    ''' EnabledKey and EnabledItemText stay unjoined.
    ''' </summary>
    Public Const EnabledItemKey As String = "EnabledItemKey"
    Public Const EnabledItemText As String = "EnabledItemText"
    Public Const EnabledKey As String = "EnabledKey"
    Public Const EnabledSection As String = "EnabledSection"
    Public Const EnemyBlipName As String = "EnemyBlipName"
    Public Const EnemyLabel As String = "EnemyLabel"
    Public Const EntityTrailFxAsset As String = "EntityTrailFxAsset"
    Public Const EntityTrailFxName As String = "EntityTrailFxName"
    Public Const ErrorPrefix As String = "ErrorPrefix"
    Public Const ErrorText As String = "ErrorText"
    Public Const ExpectedMethodSignature As String = "ExpectedMethodSignature"
    Public Const ExplosionSound As String = "ExplosionSound"
    Public Const ExplosionSoundName As String = "ExplosionSoundName"
    Public Const ExplosionVfx As String = "ExplosionVfx"
    ''' <summary>
    ''' The Extra members back the enemies menu through EnemyItemPrefix and ItemEnemiesBack.
    ''' ExtraMenuTitle and ExtraBackText are not joined.
    ''' </summary>
    Public Const ExtraBackKey As String = "ExtraBackKey"
    Public Const ExtraBackText As String = "ExtraBackText"
    Public Const ExtraItemPrefix As String = "ExtraItemPrefix"
    Public Const ExtraMenuTitle As String = "ExtraMenuTitle"
    Public Const FailedMiddle As String = "FailedMiddle"
    Public Const FailedPrefix As String = "FailedPrefix"
    ''' <summary>
    ''' FallAnim and FallDict are the fall clip pair. The long FArZ name is the dict base of the
    ''' victim's soul-steal clip, reached by five dict-position names.
    ''' </summary>
    Public Const FallAnim As String = "FallAnim"
    Public Const FallDict As String = "FallDict"
    Public Const FArZBhh6Wsj51FArZBhh6Wsj58sVNHuVPw3UpM6oSxyl3FwU2NfAoSxyl3FwU2NA As String = "FArZBhh6Wsj51FArZBhh6Wsj58sVNHuVPw3UpM6oSxyl3FwU2NfAoSxyl3FwU2NA"
    Public Const FinishAnimDictA As String = "FinishAnimDictA"
    Public Const FinishAnimDictB As String = "FinishAnimDictB"
    Public Const FinishAnimNameA As String = "FinishAnimNameA"
    Public Const FinishAnimNameB As String = "FinishAnimNameB"
    Public Const FrontAnim As String = "FrontAnim"
    Public Const FrontDictionary As String = "FrontDictionary"
    ''' <summary>
    ''' The Frozen members back both the Freeze settings item and the Freeze ini pair.
    ''' FrozenItemText is not joined.
    ''' </summary>
    Public Const FrozenItemKey As String = "FrozenItemKey"
    Public Const FrozenItemText As String = "FrozenItemText"
    Public Const FrozenKey As String = "FrozenKey"
    Public Const FrozenSection As String = "FrozenSection"
    Public Const Gaj3HuWbTByDCKXIl7WgAIm765KXIl7WgAIm768oNZ5rIRoWMgmAkKT9iWFotwUA As String = "Gaj3HuWbTByDCKXIl7WgAIm765KXIl7WgAIm768oNZ5rIRoWMgmAkKT9iWFotwUA"
    ''' <summary>
    ''' GlovePowerKey and GlovePowerSection back the Power ini pair. GloveSection, GloveSizeKey and
    ''' GloveOffsetKey are other texts.
    ''' </summary>
    Public Const GloveOffsetKey As String = "GloveOffsetKey"
    Public Const GlovePowerKey As String = "GlovePowerKey"
    Public Const GlovePowerSection As String = "GlovePowerSection"
    Public Const GloveSection As String = "GloveSection"
    Public Const GloveSizeKey As String = "GloveSizeKey"
    Public Const GlowAsset As String = "GlowAsset"
    Public Const GlowEffect As String = "GlowEffect"
    Public Const GlowFxAssetA As String = "GlowFxAssetA"
    Public Const GlowFxAssetB As String = "GlowFxAssetB"
    Public Const GlowFxAssetC As String = "GlowFxAssetC"
    Public Const GlowFxNameA As String = "GlowFxNameA"
    Public Const GlowFxNameB As String = "GlowFxNameB"
    Public Const GlowFxNameC As String = "GlowFxNameC"
    Public Const GlowSizeLabel As String = "GlowSizeLabel"
    ''' <summary>
    ''' GrabOverlayAnim and GrabOverlayDict form the overlay that the upright stop names. The
    ''' GrabIdle members are a separate pair with no alias.
    ''' </summary>
    Public Const GrabHotkey As String = "GrabHotkey"
    Public Const GrabIdleAnim As String = "GrabIdleAnim"
    Public Const GrabIdleDict As String = "GrabIdleDict"
    Public Const GrabOverlayAnim As String = "GrabOverlayAnim"
    Public Const GrabOverlayDict As String = "GrabOverlayDict"
    Public Const GrabPropModel As String = "GrabPropModel"
    Public Const GrabStartSound As String = "GrabStartSound"
    Public Const GroundFxAssetA As String = "GroundFxAssetA"
    Public Const GroundFxAssetB As String = "GroundFxAssetB"
    Public Const GroundFxAssetC As String = "GroundFxAssetC"
    Public Const GroundFxAssetD As String = "GroundFxAssetD"
    Public Const GroundFxAssetE As String = "GroundFxAssetE"
    Public Const GroundFxAssetF As String = "GroundFxAssetF"
    Public Const GroundFxNameA As String = "GroundFxNameA"
    Public Const GroundFxNameB As String = "GroundFxNameB"
    Public Const GroundFxNameC As String = "GroundFxNameC"
    Public Const GroundFxNameD As String = "GroundFxNameD"
    Public Const GroundFxNameE As String = "GroundFxNameE"
    Public Const GroundFxNameF As String = "GroundFxNameF"
    Public Const HandCoefSection As String = "HandCoefSection"
    ''' <summary>
    ''' HandFxAsset is reached through HandFxDict, so the hand effect HandFxName is always requested
    ''' together with its own asset.
    ''' </summary>
    Public Const HandFxAsset As String = "HandFxAsset"
    Public Const HandFxName As String = "HandFxName"
    Public Const HandOffsetCoefKey As String = "HandOffsetCoefKey"
    Public Const HandOffsetKey As String = "HandOffsetKey"
    Public Const HandSection As String = "HandSection"
    Public Const HealText As String = "HealText"
    Public Const HeavyStartAnim As String = "HeavyStartAnim"
    Public Const HeavyStartDict As String = "HeavyStartDict"
    ''' <summary>
    ''' HelpLine1 to HelpLine8 are eight consecutive numbers with no gaps and no aliases.
    ''' </summary>
    Public Const HelpLine1 As String = "HelpLine1"
    Public Const HelpLine2 As String = "HelpLine2"
    Public Const HelpLine3 As String = "HelpLine3"
    Public Const HelpLine4 As String = "HelpLine4"
    Public Const HelpLine5 As String = "HelpLine5"
    Public Const HelpLine6 As String = "HelpLine6"
    Public Const HelpLine7 As String = "HelpLine7"
    Public Const HelpLine8 As String = "HelpLine8"
    ''' <summary>
    ''' The HighFallPlay bases stand behind six landing pairs. HistoryFileRead is the one history
    ''' file name; HistoryReadDone and HistoryWriteDone are separate texts.
    ''' </summary>
    Public Const HighFallPlayDict As String = "HighFallPlayDict"
    Public Const HighFallPlayName As String = "HighFallPlayName"
    Public Const HistoryFileRead As String = "HistoryFileRead"
    Public Const HistoryReadDone As String = "HistoryReadDone"
    Public Const HistoryWriteDone As String = "HistoryWriteDone"
    Public Const HitFxAsset1 As String = "HitFxAsset1"
    Public Const HitFxAsset2 As String = "HitFxAsset2"
    Public Const HitFxName1 As String = "HitFxName1"
    Public Const HitFxName2 As String = "HitFxName2"
    Public Const HoldAnim As String = "HoldAnim"
    Public Const HoldDict As String = "HoldDict"
    ''' <summary>
    ''' HoldPlayAnim is the clip name of the mind grab hold clip. Four aliases reach it, two of them
    ''' named Lift.
    ''' </summary>
    Public Const HoldPlayAnim As String = "HoldPlayAnim"
    Public Const HornKey As String = "HornKey"
    Public Const HornSection As String = "HornSection"
    ''' <summary>
    ''' The HotkeysEnabled members back both the Hotkeys settings item and the Hotkeys ini pair.
    ''' HotkeySystemName is not joined.
    ''' </summary>
    Public Const HotkeysEnabledItemKey As String = "HotkeysEnabledItemKey"
    Public Const HotkeysEnabledItemText As String = "HotkeysEnabledItemText"
    Public Const HotkeysEnabledKey As String = "HotkeysEnabledKey"
    Public Const HotkeysEnabledSection As String = "HotkeysEnabledSection"
    Public Const HotkeySystemName As String = "HotkeySystemName"
    Public Const ImpactAuxFxAsset As String = "ImpactAuxFxAsset"
    Public Const ImpactAuxFxName As String = "ImpactAuxFxName"
    Public Const ImpactBloodType As String = "ImpactBloodType"
    ''' <summary>
    ''' ImpactFxAsset is paired with ImpactFxName through ImpactFxDict. ImpactAuxFxAsset and
    ''' ImpactAuxFxName are a separate pair.
    ''' </summary>
    Public Const ImpactFxAsset As String = "ImpactFxAsset"
    Public Const ImpactFxName As String = "ImpactFxName"
    Public Const ImpactSoundName As String = "ImpactSoundName"
    Public Const ImpactSoundSet As String = "ImpactSoundSet"
    ''' <summary>
    ''' InfoLine1 to InfoLine79 each appear once. Because they are sorted as text, InfoLine10 to
    ''' InfoLine19 come between InfoLine1 and InfoLine2, so read them by number, not by position.
    ''' </summary>
    Public Const InfoFileName As String = "InfoFileName"
    Public Const InfoLine1 As String = "InfoLine1"
    Public Const InfoLine10 As String = "InfoLine10"
    Public Const InfoLine11 As String = "InfoLine11"
    Public Const InfoLine12 As String = "InfoLine12"
    Public Const InfoLine13 As String = "InfoLine13"
    Public Const InfoLine14 As String = "InfoLine14"
    Public Const InfoLine15 As String = "InfoLine15"
    Public Const InfoLine16 As String = "InfoLine16"
    Public Const InfoLine17 As String = "InfoLine17"
    Public Const InfoLine18 As String = "InfoLine18"
    Public Const InfoLine19 As String = "InfoLine19"
    Public Const InfoLine2 As String = "InfoLine2"
    Public Const InfoLine20 As String = "InfoLine20"
    Public Const InfoLine21 As String = "InfoLine21"
    Public Const InfoLine22 As String = "InfoLine22"
    Public Const InfoLine23 As String = "InfoLine23"
    Public Const InfoLine24 As String = "InfoLine24"
    Public Const InfoLine25 As String = "InfoLine25"
    Public Const InfoLine26 As String = "InfoLine26"
    Public Const InfoLine27 As String = "InfoLine27"
    Public Const InfoLine28 As String = "InfoLine28"
    Public Const InfoLine29 As String = "InfoLine29"
    Public Const InfoLine3 As String = "InfoLine3"
    Public Const InfoLine30 As String = "InfoLine30"
    Public Const InfoLine31 As String = "InfoLine31"
    Public Const InfoLine32 As String = "InfoLine32"
    Public Const InfoLine33 As String = "InfoLine33"
    Public Const InfoLine34 As String = "InfoLine34"
    Public Const InfoLine35 As String = "InfoLine35"
    Public Const InfoLine36 As String = "InfoLine36"
    Public Const InfoLine37 As String = "InfoLine37"
    Public Const InfoLine38 As String = "InfoLine38"
    Public Const InfoLine39 As String = "InfoLine39"
    Public Const InfoLine4 As String = "InfoLine4"
    Public Const InfoLine40 As String = "InfoLine40"
    Public Const InfoLine41 As String = "InfoLine41"
    Public Const InfoLine42 As String = "InfoLine42"
    Public Const InfoLine43 As String = "InfoLine43"
    Public Const InfoLine44 As String = "InfoLine44"
    Public Const InfoLine45 As String = "InfoLine45"
    Public Const InfoLine46 As String = "InfoLine46"
    Public Const InfoLine47 As String = "InfoLine47"
    Public Const InfoLine48 As String = "InfoLine48"
    Public Const InfoLine49 As String = "InfoLine49"
    Public Const InfoLine5 As String = "InfoLine5"
    Public Const InfoLine50 As String = "InfoLine50"
    Public Const InfoLine51 As String = "InfoLine51"
    Public Const InfoLine52 As String = "InfoLine52"
    Public Const InfoLine53 As String = "InfoLine53"
    Public Const InfoLine54 As String = "InfoLine54"
    Public Const InfoLine55 As String = "InfoLine55"
    Public Const InfoLine56 As String = "InfoLine56"
    Public Const InfoLine57 As String = "InfoLine57"
    Public Const InfoLine58 As String = "InfoLine58"
    Public Const InfoLine59 As String = "InfoLine59"
    Public Const InfoLine6 As String = "InfoLine6"
    Public Const InfoLine60 As String = "InfoLine60"
    Public Const InfoLine61 As String = "InfoLine61"
    Public Const InfoLine62 As String = "InfoLine62"
    Public Const InfoLine63 As String = "InfoLine63"
    Public Const InfoLine64 As String = "InfoLine64"
    Public Const InfoLine65 As String = "InfoLine65"
    Public Const InfoLine66 As String = "InfoLine66"
    Public Const InfoLine67 As String = "InfoLine67"
    Public Const InfoLine68 As String = "InfoLine68"
    Public Const InfoLine69 As String = "InfoLine69"
    Public Const InfoLine7 As String = "InfoLine7"
    Public Const InfoLine70 As String = "InfoLine70"
    Public Const InfoLine71 As String = "InfoLine71"
    Public Const InfoLine72 As String = "InfoLine72"
    Public Const InfoLine73 As String = "InfoLine73"
    Public Const InfoLine74 As String = "InfoLine74"
    Public Const InfoLine75 As String = "InfoLine75"
    Public Const InfoLine76 As String = "InfoLine76"
    Public Const InfoLine77 As String = "InfoLine77"
    Public Const InfoLine78 As String = "InfoLine78"
    Public Const InfoLine79 As String = "InfoLine79"
    Public Const InfoLine8 As String = "InfoLine8"
    Public Const InfoLine9 As String = "InfoLine9"
    Public Const IniGateAsset As String = "IniGateAsset"
    Public Const IniGateName As String = "IniGateName"
    Public Const IniSparkAsset As String = "IniSparkAsset"
    Public Const IniSparkName As String = "IniSparkName"
    Public Const InvalidNewsText1 As String = "InvalidNewsText1"
    Public Const InvalidNewsText2 As String = "InvalidNewsText2"
    Public Const InvalidNewsTitle As String = "InvalidNewsTitle"
    ''' <summary>
    ''' ItemMainHeader and ItemSettingsMenu have no alias, and no item key joined above carries
    ''' their texts.
    ''' </summary>
    Public Const ItemMainHeader As String = "ItemMainHeader"
    Public Const ItemSettingsMenu As String = "ItemSettingsMenu"
    ''' <summary>
    ''' JumpAnimDict and JumpChargeAnimName are the widest-shared bases here. Thirty-nine dict names
    ''' and thirty-six clip names reach them across the jump, lift, pole, portal, black hole,
    ''' bystander and hold groups.
    ''' </summary>
    Public Const JumpAnimDict As String = "JumpAnimDict"
    Public Const JumpChargeAnimName As String = "JumpChargeAnimName"
    ''' <summary>
    ''' JumpClip1, JumpClip4, JumpDict1, JumpDict4 and JumpDict7 are the bases of the landing, slam
    ''' jump and slam groups. The slam group's clip base is SlamClip2, not a JumpClip.
    ''' </summary>
    Public Const JumpClip1 As String = "JumpClip1"
    Public Const JumpClip4 As String = "JumpClip4"
    Public Const JumpDict1 As String = "JumpDict1"
    Public Const JumpDict4 As String = "JumpDict4"
    Public Const JumpDict7 As String = "JumpDict7"
    Public Const JumpHotkey As String = "JumpHotkey"
    Public Const JumpSoundName As String = "JumpSoundName"
    Public Const KeysIniPath As String = "KeysIniPath"
    Public Const ki As String = "ki"
    Public Const KillerBlipName As String = "KillerBlipName"
    Public Const KillerLabel As String = "KillerLabel"
    Public Const kKT9iWFotwU20UBPXZIyAsY1J6Y7cCito0U5oc8Y7cCito0U5ocAbb6ZOiTp44NA As String = "kKT9iWFotwU20UBPXZIyAsY1J6Y7cCito0U5oc8Y7cCito0U5ocAbb6ZOiTp44NA"
    ''' <summary>
    ''' LandRunPlayPrefix is the only base in this module joined by concatenation rather than by a
    ''' plain alias. LandStopPlay and LandDict back the standing landing and the sprint stop clips.
    ''' </summary>
    Public Const LandAnim As String = "LandAnim"
    Public Const LandDict As String = "LandDict"
    Public Const LandRunPlayDict As String = "LandRunPlayDict"
    Public Const LandRunPlayPrefix As String = "LandRunPlayPrefix"
    Public Const LandStopPlayDict As String = "LandStopPlayDict"
    Public Const LandStopPlayName As String = "LandStopPlayName"
    Public Const LatestErrorPrefix As String = "LatestErrorPrefix"
    Public Const LatestFailPrefix As String = "LatestFailPrefix"
    Public Const LatestNewsQuery As String = "LatestNewsQuery"
    Public Const LaunchFailText As String = "LaunchFailText"
    Public Const LaunchFailTitle As String = "LaunchFailTitle"
    Public Const LaunchSoundName As String = "LaunchSoundName"
    Public Const LaunchSoundSet As String = "LaunchSoundSet"
    Public Const LiftModelA As String = "LiftModelA"
    Public Const LiftModelB As String = "LiftModelB"
    Public Const LoadedMessage As String = "LoadedMessage"
    Public Const LoadingNewsText As String = "LoadingNewsText"
    ''' <summary>
    ''' The Log members back the killers menu through KillerItemPrefix and ItemKillersBack.
    ''' LogMenuTitle and LogBackText are not joined.
    ''' </summary>
    Public Const LogBackKey As String = "LogBackKey"
    Public Const LogBackText As String = "LogBackText"
    Public Const LogItemPrefix As String = "LogItemPrefix"
    Public Const LogMenuTitle As String = "LogMenuTitle"
    ''' <summary>
    ''' MainItem1Key to MainItem7Key back the seven numbered main items. Each has a MainItemText of
    ''' the same number, and none of those Text members is joined.
    ''' </summary>
    Public Const MainItem1Key As String = "MainItem1Key"
    Public Const MainItem1Text As String = "MainItem1Text"
    Public Const MainItem2Key As String = "MainItem2Key"
    Public Const MainItem2Text As String = "MainItem2Text"
    Public Const MainItem3Key As String = "MainItem3Key"
    Public Const MainItem3Text As String = "MainItem3Text"
    Public Const MainItem4Key As String = "MainItem4Key"
    Public Const MainItem4Text As String = "MainItem4Text"
    Public Const MainItem5Key As String = "MainItem5Key"
    Public Const MainItem5Text As String = "MainItem5Text"
    Public Const MainItem6Key As String = "MainItem6Key"
    Public Const MainItem6Text As String = "MainItem6Text"
    Public Const MainItem7Key As String = "MainItem7Key"
    Public Const MainItem7Text As String = "MainItem7Text"
    Public Const MassKillOffMessage As String = "MassKillOffMessage"
    Public Const MassKillOnMessage As String = "MassKillOnMessage"
    Public Const MaxSpeedKey As String = "MaxSpeedKey"
    Public Const MaxSpeedSection As String = "MaxSpeedSection"
    ''' <summary>
    ''' The brackets let the keyword Me serve as a member name. Its text is lowercase "me", and it
    ''' is the dict base of the user's soul-steal clip.
    ''' </summary>
    Public Const [me] As String = "me"
    Public Const MenuErrorText As String = "MenuErrorText"
    Public Const MenuErrorTitle As String = "MenuErrorTitle"
    Public Const mFfuZxuVSEiA6Ak9Gil9Ieprf833oLqLAIwOAZ533oLqLAIwOAZAuYKhF7kVlznA As String = "mFfuZxuVSEiA6Ak9Gil9Ieprf833oLqLAIwOAZ533oLqLAIwOAZAuYKhF7kVlznA"
    ''' <summary>
    ''' The nine Name members from NameBlackHole to NameTurnIntoWater, and NameUnknown, are distinct
    ''' texts with no alias.
    ''' </summary>
    Public Const NameBlackHole As String = "NameBlackHole"
    Public Const NameGloveShoot As String = "NameGloveShoot"
    Public Const NameMassKill As String = "NameMassKill"
    Public Const NameMeteorRain As String = "NameMeteorRain"
    Public Const NameStealSoul As String = "NameStealSoul"
    Public Const NameTeleportCarCrash As String = "NameTeleportCarCrash"
    Public Const NameTurnIntoAnimal As String = "NameTurnIntoAnimal"
    Public Const NameTurnIntoStone As String = "NameTurnIntoStone"
    Public Const NameTurnIntoWater As String = "NameTurnIntoWater"
    Public Const NameUnknown As String = "NameUnknown"
    Public Const NewsDisabledText As String = "NewsDisabledText"
    Public Const NewsErrorPrefix As String = "NewsErrorPrefix"
    Public Const NewsErrorTitle As String = "NewsErrorTitle"
    Public Const NewsFailTitle As String = "NewsFailTitle"
    ''' <summary>
    ''' NewsIdKeyRead and NewsIdSectionRead back both the load and the save of the news id, since
    ''' the write names are declared as them.
    ''' </summary>
    Public Const NewsIdKeyRead As String = "NewsIdKeyRead"
    Public Const NewsIdSectionRead As String = "NewsIdSectionRead"
    Public Const NewsIniPath As String = "NewsIniPath"
    Public Const NewsItemQuery As String = "NewsItemQuery"
    Public Const NewsListQuery As String = "NewsListQuery"
    Public Const NewsLoadedText As String = "NewsLoadedText"
    Public Const NewsMenuTitle As String = "NewsMenuTitle"
    Public Const NewsNotFoundText As String = "NewsNotFoundText"
    Public Const NewsNotFoundTitle As String = "NewsNotFoundTitle"
    Public Const NextHotkeyKey As String = "NextHotkeyKey"
    Public Const NextHotkeySection As String = "NextHotkeySection"
    Public Const NoButtonMarker As String = "NoButtonMarker"
    Public Const NoCarriageMessage As String = "NoCarriageMessage"
    Public Const NoNewsPrefix As String = "NoNewsPrefix"
    Public Const NoNewsText As String = "NoNewsText"
    Public Const NoNewsTitle As String = "NoNewsTitle"
    Public Const nSFSQnZdRHUa5qNt7xNjeLrlU4qNt7xNjeLrlU54FPU79NSYTo6A8BvZONCSw1PA As String = "nSFSQnZdRHUa5qNt7xNjeLrlU4qNt7xNjeLrlU54FPU79NSYTo6A8BvZONCSw1PA"
    Public Const OffsetLabel As String = "OffsetLabel"
    ''' <summary>
    ''' OIYJVVy7g0oI2UFQOf4Q7uDKC8UFQOf4Q7uDKC6g5ikSsTxjCUqAb2fRHUdx2OgA is the clip-name base of
    ''' the victim's soul-steal clip. The stop pair and four other clip-position names reach it.
    ''' </summary>
    Public Const OIYJVVy7g0oI2UFQOf4Q7uDKC8UFQOf4Q7uDKC6g5ikSsTxjCUqAb2fRHUdx2OgA As String = "OIYJVVy7g0oI2UFQOf4Q7uDKC8UFQOf4Q7uDKC6g5ikSsTxjCUqAb2fRHUdx2OgA"
    Public Const OpenFxSound As String = "OpenFxSound"
    Public Const OpenFxSoundAlt As String = "OpenFxSoundAlt"
    Public Const OpenFxSoundAlt2 As String = "OpenFxSoundAlt2"
    Public Const OpeningBrowserText As String = "OpeningBrowserText"
    Public Const OpeningLinkText As String = "OpeningLinkText"
    Public Const oUd0dFvYmROIBoUd0dFvYmROI3Ow7Ne19LZAOw5THn2QeaLCbkFATHn2QeaLCbkA As String = "oUd0dFvYmROIBoUd0dFvYmROI3Ow7Ne19LZAOw5THn2QeaLCbkFATHn2QeaLCbkA"
    Public Const p3Y67NSQzBKO32YwUsBfcQ9T177VO9jnVaOMgw67VO9jnVaOMgwAyLsWYamQ9LFA As String = "p3Y67NSQzBKO32YwUsBfcQ9T177VO9jnVaOMgw67VO9jnVaOMgwAyLsWYamQ9LFA"
    Public Const P5q4gGoJeKEM80288WTyJwXzG30288WTyJwXzG5sXiWlG5WlWauAwrJBtrRX03fA As String = "P5q4gGoJeKEM80288WTyJwXzG30288WTyJwXzG5sXiWlG5WlWauAwrJBtrRX03fA"
    Public Const ParticleAssetA As String = "ParticleAssetA"
    Public Const ParticleAssetB As String = "ParticleAssetB"
    Public Const ParticleAssetC As String = "ParticleAssetC"
    Public Const ParticleAssetD As String = "ParticleAssetD"
    Public Const PasswordPromptEnd As String = "PasswordPromptEnd"
    Public Const PasswordPromptMiddle As String = "PasswordPromptMiddle"
    Public Const PasswordPromptStart As String = "PasswordPromptStart"
    Public Const PathFileExtension As String = "PathFileExtension"
    Public Const PauseHotkey As String = "PauseHotkey"
    Public Const PedTrailFxAsset As String = "PedTrailFxAsset"
    Public Const PedTrailFxName As String = "PedTrailFxName"
    Public Const PortalPrefix As String = "PortalPrefix"
    Public Const PortalRemovedMessage As String = "PortalRemovedMessage"
    Public Const PortalSoundDest As String = "PortalSoundDest"
    Public Const PortalSoundOrigin As String = "PortalSoundOrigin"
    Public Const PortalSuffix As String = "PortalSuffix"
    Public Const PowerPrefix As String = "PowerPrefix"
    ''' <summary>
    ''' PowerPullDict2 and PowerPullName2 back the editor's pull pose and its three alias pairs.
    ''' </summary>
    Public Const PowerPullDict2 As String = "PowerPullDict2"
    Public Const PowerPullName2 As String = "PowerPullName2"
    Public Const PreviousHotkeyKey As String = "PreviousHotkeyKey"
    Public Const PreviousHotkeySection As String = "PreviousHotkeySection"
    ''' <summary>
    ''' PropModel01 and PropModel1 are different texts. The single-digit run goes from one to eight,
    ''' and PropModel01 stands alone.
    ''' </summary>
    Public Const PropModel01 As String = "PropModel01"
    Public Const PropModel1 As String = "PropModel1"
    Public Const PropModel2 As String = "PropModel2"
    Public Const PropModel3 As String = "PropModel3"
    Public Const PropModel4 As String = "PropModel4"
    Public Const PropModel5 As String = "PropModel5"
    Public Const PropModel6 As String = "PropModel6"
    Public Const PropModel7 As String = "PropModel7"
    Public Const PropModel8 As String = "PropModel8"
    Public Const pt As String = "pt"
    Public Const PtfxAsset1 As String = "PtfxAsset1"
    Public Const PtfxAsset2 As String = "PtfxAsset2"
    Public Const PtfxAsset3 As String = "PtfxAsset3"
    Public Const PtfxAsset4 As String = "PtfxAsset4"
    Public Const PtfxAssetName As String = "PtfxAssetName"
    Public Const PtfxCore As String = "PtfxCore"
    Public Const PtfxEffectName As String = "PtfxEffectName"
    Public Const PtfxName1 As String = "PtfxName1"
    Public Const PtfxName2 As String = "PtfxName2"
    Public Const PtfxName3 As String = "PtfxName3"
    Public Const PtfxName4 As String = "PtfxName4"
    Public Const PushAnim As String = "PushAnim"
    Public Const PushDict As String = "PushDict"
    Public Const PYGELCfcoBVs3j0bauAcPcmuX4fLRGvbmP8LDR5fLRGvbmP8LDRAZpRa1OJcMwaA As String = "PYGELCfcoBVs3j0bauAcPcmuX4fLRGvbmP8LDR5fLRGvbmP8LDRAZpRa1OJcMwaA"
    Public Const QuadPropModel1 As String = "QuadPropModel1"
    Public Const QuadPropModel2 As String = "QuadPropModel2"
    ''' <summary>
    ''' RaiseAnimDictB and RaiseAnimNameB back the raised-arm pose through five alias pairs.
    ''' </summary>
    Public Const RaiseAnimDictB As String = "RaiseAnimDictB"
    Public Const RaiseAnimNameB As String = "RaiseAnimNameB"
    Public Const RedSkyTimecycleA As String = "RedSkyTimecycleA"
    Public Const RedSkyTimecycleB As String = "RedSkyTimecycleB"
    Public Const ReleaseAnim As String = "ReleaseAnim"
    Public Const ReleaseDict As String = "ReleaseDict"
    Public Const ResetHash As String = "ResetHash"
    Public Const ResetHotkey As String = "ResetHotkey"
    ''' <summary>
    ''' ResetItemKey is the settings back item. ResetHash, ResetHotkey and ResetItemText are
    ''' separate texts.
    ''' </summary>
    Public Const ResetItemKey As String = "ResetItemKey"
    Public Const ResetItemText As String = "ResetItemText"
    Public Const ReticleLabelTexture As String = "ReticleLabelTexture"
    Public Const ReticleLockTexture As String = "ReticleLockTexture"
    Public Const ReticleTexture As String = "ReticleTexture"
    Public Const ReturnSoundDest As String = "ReturnSoundDest"
    Public Const ReturnSoundOrigin As String = "ReturnSoundOrigin"
    Public Const ReverseHotkey As String = "ReverseHotkey"
    Public Const ReverseOffMessage As String = "ReverseOffMessage"
    Public Const ReverseOnMessage As String = "ReverseOnMessage"
    ''' <summary>
    ''' The Reversing members back the Reverse item and the Reverse ini pair. SaveItemKey backs
    ''' ItemCouple, while SaveMessage and SaveItemText are separate.
    ''' </summary>
    Public Const ReversingItemKey As String = "ReversingItemKey"
    Public Const ReversingItemText As String = "ReversingItemText"
    Public Const ReversingKey As String = "ReversingKey"
    Public Const ReversingSection As String = "ReversingSection"
    Public Const SaveItemKey As String = "SaveItemKey"
    Public Const SaveItemText As String = "SaveItemText"
    Public Const SaveMessage As String = "SaveMessage"
    Public Const sbQYrvmg7VHb9KTisEkWUK4XE3PPfa4JgVkgdXBPPfa4JgVkgdXAkGqIo6RhwFBA As String = "sbQYrvmg7VHb9KTisEkWUK4XE3PPfa4JgVkgdXBPPfa4JgVkgdXAkGqIo6RhwFBA"
    Public Const ScreenHeightKey As String = "ScreenHeightKey"
    Public Const ScreenHeightSection As String = "ScreenHeightSection"
    Public Const ScreenWidthKey As String = "ScreenWidthKey"
    Public Const ScreenWidthSection As String = "ScreenWidthSection"
    Public Const ScriptsFolder As String = "ScriptsFolder"
    ''' <summary>
    ''' The SeenId read bases also serve as the write names, so the seen id is saved where it is
    ''' loaded.
    ''' </summary>
    Public Const SeenIdKeyRead As String = "SeenIdKeyRead"
    Public Const SeenIdSectionRead As String = "SeenIdSectionRead"
    Public Const SetFlagHash As String = "SetFlagHash"
    ''' <summary>
    ''' SettingsItem1Key is the text of ItemHotkeysMenu. SettingsMenuSuffix and SettingsItem1Text
    ''' are not joined.
    ''' </summary>
    Public Const SettingsItem1Key As String = "SettingsItem1Key"
    Public Const SettingsItem1Text As String = "SettingsItem1Text"
    Public Const SettingsMenuSuffix As String = "SettingsMenuSuffix"
    Public Const sf As String = "sf"
    Public Const ShockRingFxAsset As String = "ShockRingFxAsset"
    Public Const ShockRingFxName As String = "ShockRingFxName"
    Public Const ShockWaveFxAsset As String = "ShockWaveFxAsset"
    Public Const ShockWaveFxName As String = "ShockWaveFxName"
    ''' <summary>
    ''' The ShowHud members back both the Hud settings item and the Hud ini pair.
    ''' </summary>
    Public Const ShowHudItemKey As String = "ShowHudItemKey"
    Public Const ShowHudItemText As String = "ShowHudItemText"
    Public Const ShowHudKey As String = "ShowHudKey"
    Public Const ShowHudSection As String = "ShowHudSection"
    Public Const SideAnim As String = "SideAnim"
    Public Const SideDictionary As String = "SideDictionary"
    ''' <summary>
    ''' SlamClip2 backs four slam clip names, LandClip1 among them.
    ''' </summary>
    Public Const SlamClip2 As String = "SlamClip2"
    Public Const SlamSoundPrefix As String = "SlamSoundPrefix"
    ''' <summary>
    ''' SmashAnimDictB and SmashAnimNameB back the ground smash impact and its GloveAnim 3 stop.
    ''' </summary>
    Public Const SmashAnimDictB As String = "SmashAnimDictB"
    Public Const SmashAnimNameB As String = "SmashAnimNameB"
    Public Const SmashFxAsset As String = "SmashFxAsset"
    Public Const SmashFxName As String = "SmashFxName"
    Public Const SmashPropModel4 As String = "SmashPropModel4"
    Public Const SmashPropModel5 As String = "SmashPropModel5"
    Public Const SmashSoundName As String = "SmashSoundName"
    ''' <summary>
    ''' SnapAnimDictPlay and SnapAnimNamePlay back all nine snap pairs, the user pair included.
    ''' </summary>
    Public Const SnapAnimDictPlay As String = "SnapAnimDictPlay"
    Public Const SnapAnimNamePlay As String = "SnapAnimNamePlay"
    Public Const SnapChargeSound As String = "SnapChargeSound"
    Public Const SnapReleaseSound As String = "SnapReleaseSound"
    Public Const SnapTimeCycleName As String = "SnapTimeCycleName"
    ''' <summary>
    ''' SoundMethodItemKey backs the sound method item. SoundName, SoundName01 and SoundName02 are
    ''' three distinct texts.
    ''' </summary>
    Public Const SoundMethodItemKey As String = "SoundMethodItemKey"
    Public Const SoundMethodItemText As String = "SoundMethodItemText"
    Public Const SoundName As String = "SoundName"
    Public Const SoundName01 As String = "SoundName01"
    Public Const SoundName02 As String = "SoundName02"
    Public Const SoundSubfolder As String = "SoundSubfolder"
    Public Const SpawnedPrefix As String = "SpawnedPrefix"
    Public Const SpawnedSuffix As String = "SpawnedSuffix"
    ''' <summary>
    ''' SpawnLimitKey and SpawnLimitSection store the camera mode, not a spawn limit, through the
    ''' CameraMode ini pair.
    ''' </summary>
    Public Const SpawnLimitKey As String = "SpawnLimitKey"
    Public Const SpawnLimitSection As String = "SpawnLimitSection"
    Public Const SpawnRadiusTitle As String = "SpawnRadiusTitle"
    Public Const SpecialAnimDict As String = "SpecialAnimDict"
    Public Const SpecialAnimName As String = "SpecialAnimName"
    Public Const SpeedHotkey As String = "SpeedHotkey"
    Public Const SpeedLabelKey As String = "SpeedLabelKey"
    Public Const SpeedLabelSection As String = "SpeedLabelSection"
    Public Const SplashAuxFxAsset As String = "SplashAuxFxAsset"
    Public Const SplashAuxFxName As String = "SplashAuxFxName"
    Public Const SplashFxAsset As String = "SplashFxAsset"
    Public Const SplashFxName As String = "SplashFxName"
    Public Const SprintStartAnimA As String = "SprintStartAnimA"
    Public Const SprintStartAnimB As String = "SprintStartAnimB"
    Public Const SprintStartDict As String = "SprintStartDict"
    Public Const StartSoundName As String = "StartSoundName"
    ''' <summary>
    ''' StatusItemKey backs ItemCameraMode. StatusActive, StatusArmed, StatusIdle and StatusUnknown
    ''' are separate texts with no alias.
    ''' </summary>
    Public Const StatusActive As String = "StatusActive"
    Public Const StatusArmed As String = "StatusArmed"
    Public Const StatusIdle As String = "StatusIdle"
    Public Const StatusItemKey As String = "StatusItemKey"
    Public Const StatusItemText As String = "StatusItemText"
    Public Const StatusUnknown As String = "StatusUnknown"
    Public Const StompPtfxAsset As String = "StompPtfxAsset"
    Public Const StompPtfxName As String = "StompPtfxName"
    Public Const StompSoundName As String = "StompSoundName"
    Public Const StompSoundSet As String = "StompSoundSet"
    ''' <summary>
    ''' StoneAnimDictB and StoneAnimNameB back all nine stone alias pairs.
    ''' </summary>
    Public Const StoneAnimDictB As String = "StoneAnimDictB"
    Public Const StoneAnimNameB As String = "StoneAnimNameB"
    Public Const StoneExplodeSoundName As String = "StoneExplodeSoundName"
    Public Const StonePropPrefix As String = "StonePropPrefix"
    Public Const StoneTransformSoundName As String = "StoneTransformSoundName"
    Public Const StopAnimHash As String = "StopAnimHash"
    Public Const StraightAnim As String = "StraightAnim"
    Public Const StraightDictionary As String = "StraightDictionary"
    Public Const SuitPromptEnd As String = "SuitPromptEnd"
    Public Const SuitPromptStart As String = "SuitPromptStart"
    Public Const sx As String = "sx"
    ''' <summary>
    ''' This is the clip-name base of the user's soul-steal clip. The seven alias pairs and the
    ''' StopCharge name reach it, eight clip names in all.
    ''' </summary>
    Public Const t1fPWCNZmKFr0KW98lAslavYW7OqoptcwmCWbP6OqoptcwmCWbPAlJKBCO1aO59A As String = "t1fPWCNZmKFr0KW98lAslavYW7OqoptcwmCWbP6OqoptcwmCWbPAlJKBCO1aO59A"
    ''' <summary>
    ''' TargetReachedMessage and TargetReachedUnstartedMessage are distinct texts. Only the second
    ''' has aliases, unstableIssueText and FlightStartedMessage.
    ''' </summary>
    Public Const TargetReachedMessage As String = "TargetReachedMessage"
    Public Const TargetReachedUnstartedMessage As String = "TargetReachedUnstartedMessage"
    Public Const ThrottleDownHotkey As String = "ThrottleDownHotkey"
    ''' <summary>
    ''' ThrottleLimitItemKey backs ItemSpawnRadius, and the ThrottleLimit Key and Section back the
    ''' SpawnRadius ini pair. ThrottleStepItemKey backs ItemThrottleStep, but the ThrottleStep Key
    ''' and Section are not joined.
    ''' </summary>
    Public Const ThrottleLimitItemKey As String = "ThrottleLimitItemKey"
    Public Const ThrottleLimitItemText As String = "ThrottleLimitItemText"
    Public Const ThrottleLimitKey As String = "ThrottleLimitKey"
    Public Const ThrottleLimitSection As String = "ThrottleLimitSection"
    Public Const ThrottleStepItemKey As String = "ThrottleStepItemKey"
    Public Const ThrottleStepItemText As String = "ThrottleStepItemText"
    Public Const ThrottleStepKey As String = "ThrottleStepKey"
    Public Const ThrottleStepSection As String = "ThrottleStepSection"
    Public Const ThrottleStepTitle As String = "ThrottleStepTitle"
    Public Const ThrottleUpHotkey As String = "ThrottleUpHotkey"
    ''' <summary>
    ''' ThrowPosePlayAnim and ThrowPosePlayDict back the mind grab throw pose and its Release 3
    ''' stop.
    ''' </summary>
    Public Const ThrowPosePlayAnim As String = "ThrowPosePlayAnim"
    Public Const ThrowPosePlayDict As String = "ThrowPosePlayDict"
    Public Const ThrowSound As String = "ThrowSound"
    ''' <summary>
    ''' The TimeStone End and Raise bases are the two clips that StopAnimations stops as UpperBody
    ''' and LowerBody.
    ''' </summary>
    Public Const TimeStoneEndDict As String = "TimeStoneEndDict"
    Public Const TimeStoneEndName As String = "TimeStoneEndName"
    Public Const TimeStoneRaiseDict As String = "TimeStoneRaiseDict"
    Public Const TimeStoneRaiseName As String = "TimeStoneRaiseName"
    Public Const TimeStoneSound As String = "TimeStoneSound"
    ''' <summary>
    ''' ToggleItemName backs ToggleItemKey. ToggleKey and ToggleSection are unrelated texts.
    ''' </summary>
    Public Const ToggleItemName As String = "ToggleItemName"
    Public Const ToggleItemText As String = "ToggleItemText"
    Public Const ToggleKey As String = "ToggleKey"
    Public Const ToggleSection As String = "ToggleSection"
    Public Const TrailFxAsset As String = "TrailFxAsset"
    Public Const TrailFxName As String = "TrailFxName"
    ''' <summary>
    ''' TrainItemKey backs ItemActorsMenu, the suits item of the main menu.
    ''' </summary>
    Public Const TrainItemKey As String = "TrainItemKey"
    Public Const TrainItemText As String = "TrainItemText"
    Public Const TurnLeftAnim As String = "TurnLeftAnim"
    Public Const TurnRightAnim As String = "TurnRightAnim"
    Public Const UhiTuKiaq4OX9k8QCB7ZnfhP95oVYs0jjn6Fk38oVYs0jjn6Fk3A1xxEmXMbJqIA As String = "UhiTuKiaq4OX9k8QCB7ZnfhP95oVYs0jjn6Fk38oVYs0jjn6Fk3A1xxEmXMbJqIA"
    Public Const UprightAnim As String = "UprightAnim"
    Public Const UprightDict As String = "UprightDict"
    Public Const VehicleImpactSound As String = "VehicleImpactSound"
    ''' <summary>
    ''' VehicleModel1 to VehicleModel15 each appear once. Because they are sorted as text, 10 to 15
    ''' follow 1.
    ''' </summary>
    Public Const VehicleModel1 As String = "VehicleModel1"
    Public Const VehicleModel10 As String = "VehicleModel10"
    Public Const VehicleModel11 As String = "VehicleModel11"
    Public Const VehicleModel12 As String = "VehicleModel12"
    Public Const VehicleModel13 As String = "VehicleModel13"
    Public Const VehicleModel14 As String = "VehicleModel14"
    Public Const VehicleModel15 As String = "VehicleModel15"
    Public Const VehicleModel2 As String = "VehicleModel2"
    Public Const VehicleModel3 As String = "VehicleModel3"
    Public Const VehicleModel4 As String = "VehicleModel4"
    Public Const VehicleModel5 As String = "VehicleModel5"
    Public Const VehicleModel6 As String = "VehicleModel6"
    Public Const VehicleModel7 As String = "VehicleModel7"
    Public Const VehicleModel8 As String = "VehicleModel8"
    Public Const VehicleModel9 As String = "VehicleModel9"
    Public Const VehiclePropFxAsset As String = "VehiclePropFxAsset"
    Public Const VehiclePropFxName As String = "VehiclePropFxName"
    Public Const VersionDefault As String = "VersionDefault"
    Public Const VersionKey As String = "VersionKey"
    Public Const VersionSection As String = "VersionSection"
    ''' <summary>
    ''' WalkAnimName backs SprintStopAnim, so the sprint stop names the walk clip that was played.
    ''' </summary>
    Public Const WalkAnimName As String = "WalkAnimName"
    Public Const WBMYCWqRVbo73i1VsvIPFhaln3nzXanWbFt8U35nzXanWbFt8U3AAT1IUIWSiltA As String = "WBMYCWqRVbo73i1VsvIPFhaln3nzXanWbFt8U35nzXanWbFt8U3AAT1IUIWSiltA"
    ''' <summary>
    ''' WheelBoneA, WheelBoneB and WheelBoneC are three distinct texts with no alias.
    ''' </summary>
    Public Const WheelBoneA As String = "WheelBoneA"
    Public Const WheelBoneB As String = "WheelBoneB"
    Public Const WheelBoneC As String = "WheelBoneC"
    ''' <summary>
    ''' WindUpPlayAnim and WindUpPlayDict back seven wind-up pairs, the Release 2 stop among them.
    ''' </summary>
    Public Const WindUpPlayAnim As String = "WindUpPlayAnim"
    Public Const WindUpPlayDict As String = "WindUpPlayDict"
    ''' <summary>
    ''' The module ends with the last base in name order. A new base belongs at its sorted place,
    ''' before End Region.
    ''' </summary>
    Public Const wrJBtrRX03fC99KYYCfgKDguT3FgUc1FVKdF2l5FgUc1FVKdF2lAt7Nxm1mXpqkA As String = "wrJBtrRX03fC99KYYCfgKDguT3FgUc1FVKdF2l5FgUc1FVKdF2lAt7Nxm1mXpqkA"
#End Region

End Module
