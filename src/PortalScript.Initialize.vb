' Runs the script's one-time setup on the first call that comes at least 200 ms after _createdAt,
' and returns whether setup is done. It loads hotkey and settings values from INI files, then
' builds the main menu, the settings menu and, when enabled, four data-driven submenus whose items
' carry stats for each data entry. After that it registers models, info lines and hotkeys, and
' hands every menu to a CameraController. Setup state is shared through many class fields, and the
' menus show field values as they are when built. So each setting must be read before the menu
' item that displays it.
Imports System.IO
Imports System.Reflection
Imports GTA

Partial Public Class PortalScript
    Inherits GTA.Script

#Region "Load once everything is finally loaded"
    ''' <summary>
    ''' Runs the one-time setup. It returns False only when setup is still pending and less than 200
    ''' ms have passed since _createdAt. It returns True once setup has run on this call or an
    ''' earlier one.
    ''' </summary>
    Private Function Initialize() As Boolean
        ' Runs on every call, including ones that return early and ones made after setup has
        ' finished.
        GameGlobals.ClockSnapshot.Mode = ModeFlag.Default
        If _setupPending Then
            Dim writer As StreamWriter
            Dim entry As GameData.Entry
            Dim stats As ActorStats
            Dim started As DateTime = Now
            ' The gap is measured from _createdAt, which the class sets elsewhere. Now is read
            ' once into started, so the check uses a single time sample.
            Dim elapsed As TimeSpan = started.Subtract(_createdAt)
            ' If this is True, the method returns with _setupPending still set, so a later call
            ' tries again. _createdAt is not updated here. For example, a gap of 150 ms
            ' returns False and a gap of 250 ms continues.
            Dim flag As Boolean = elapsed.TotalMilliseconds < 200
            If flag Then Return False
            ' The flag is cleared before any of the work below. If an exception is thrown partway
            ' through, later calls skip straight to Return True and do not rerun the remaining
            ' steps.
            _setupPending = False
            ' Now.Millisecond is 0 to 999, so the generator can only start from one of 1000 seeds.
            _random = New System.Random(Now.Millisecond)
            _keysIni = New IniFile(TokenDecoder.KeysIniPath)
            ' The field's current value is passed as the fallback to ReadKeys, so its existing
            ' value feeds the read.
            _menuKey = _keysIni.ReadKeys(TokenDecoder.NextHotkeySection, TokenDecoder.NextHotkeyKey, _menuKey, True)
            _menuKeyModifier = _keysIni.ReadKeys(TokenDecoder.PreviousHotkeySection, TokenDecoder.PreviousHotkeyKey, _menuKeyModifier, True)
            ' StreamWriter(path) creates the file or overwrites it, so each setup replaces its
            ' contents. The file is named after the script name plus an extension and placed in
            ' the scripts folder.
            writer = New StreamWriter(TokenDecoder.ScriptsFolder & THelper.getScriptname() & TokenDecoder.PathFileExtension)
            ' Only _settingsPath is written to the file, with no newline.
            writer.Write(_settingsPath)
            writer.Close()
            writer.Dispose()
            _settingsIni = New IniFile("")
            _settingsIni.ReadString(TokenDecoder.VersionSection, TokenDecoder.VersionKey, TokenDecoder.VersionDefault, True)
            THelper.setScreenHeightCoef(_settingsIni.ReadDouble(TokenDecoder.ScreenHeightSection, TokenDecoder.ScreenHeightKey, THelper.getScreenHeightCoef(), True))
            THelper.setScreenWidthCoef(_settingsIni.ReadDouble(TokenDecoder.ScreenWidthSection, TokenDecoder.ScreenWidthKey, THelper.getScreenwidthCoef(), True))
            ' Only the exact text "1" turns this on. Values such as "true" or " 1" give False.
            THelper.setbUseCustomScreenCoef(_settingsIni.ReadString(TokenDecoder.CustomScreenSection, TokenDecoder.CustomScreenKey, "0", True) = "1")
            ' The fallback here is "1", so the same exact-match test gives True when the reader
            ' returns that fallback.
            _isEnabled = _settingsIni.ReadString(TokenDecoder.EnabledSection, TokenDecoder.EnabledKey, "1", True) = "1"
            _portalSizeScale = _settingsIni.ReadDouble(TokenDecoder.DerailChanceSection, TokenDecoder.DerailChanceKey, _portalSizeScale, True)
            ' The menu title is _settingsPath followed by _playerName.
            MainMenu = New ControlSettings(_settingsPath & _playerName, False)
            ' CStr of a Boolean gives "True" or "False", so the item's value text shows the state
            ' read above.
            MainMenu.AddItem(TokenDecoder.EnabledItemKey, TokenDecoder.EnabledItemText, CStr(_isEnabled), -1)
            flag = _suitMenusEnabled
            ' This item exists only when _suitMenusEnabled is set, so the indexes of the items
            ' below it shift by one.
            If flag Then MainMenu.AddItem(TokenDecoder.TrainItemKey, TokenDecoder.TrainItemText, "", -1)
            MainMenu.AddItem(TokenDecoder.MainItem1Key, TokenDecoder.MainItem1Text, "", -1)
            MainMenu.AddItem(TokenDecoder.MainItem2Key, TokenDecoder.MainItem2Text, "", -1)
            MainMenu.AddItem(TokenDecoder.MainItem3Key, TokenDecoder.MainItem3Text, "", -1)
            MainMenu.AddItem(TokenDecoder.MainItem4Key, TokenDecoder.MainItem4Text, "", -1)
            MainMenu.AddItem(TokenDecoder.MainItem5Key, TokenDecoder.MainItem5Text, "", -1)
            ' AddItem returns the new item, so this one entry is drawn in the menu's accent
            ' colour.
            MainMenu.AddItem(TokenDecoder.MainItem6Key, TokenDecoder.MainItem6Text, "", -1).textColor = MainMenu.AccentColor
            MainMenu.AddItem(TokenDecoder.MainItem7Key, TokenDecoder.MainItem7Text, "", -1)
            MainMenu.AddItem(TokenDecoder.ItemSettingsMenu, TokenDecoder.SettingsMenuSuffix, "", -1)
            ' Checked again because the four submenus are built only after the main menu's items
            ' are in place.
            flag = _suitMenusEnabled
            If flag Then
                _suitData = New GameData()
                ' The data file path is _resourcesPath plus a fixed suffix, and the entries are
                ' read from the named root node.
                _suitData.Load(_resourcesPath & TokenDecoder.DataFileSuffix, TokenDecoder.DataRootNode)
                _suitsMenu = New ControlSettings(TokenDecoder.AimMenuTitle, False)
                _alliesMenu = New ControlSettings(TokenDecoder.CacheMenuTitle, False)
                _enemiesMenu = New ControlSettings(TokenDecoder.ExtraMenuTitle, False)
                _killersMenu = New ControlSettings(TokenDecoder.LogMenuTitle, False)
                ' One ActorStats is built per entry and attached to that entry's item in each of
                ' the four menus, so the submenus list the same entries in the same order.
                For Each entry In _suitData.Entries
                    stats = New ActorStats(entry)
                    ' The label is the entry's position plus one, then its name. For example, the
                    ' third entry in Entries gets "3 - " followed by its name. The key is a
                    ' menu-specific prefix plus the entry Id.
                    _suitsMenu.AddItem(TokenDecoder.AimItemPrefix & CStr(entry.Id), CStr(_suitData.Entries.IndexOf(entry) + 1) & " - " & entry.Name, "", -1).obj = stats
                    _alliesMenu.AddItem(TokenDecoder.CacheItemPrefix & CStr(entry.Id), CStr(_suitData.Entries.IndexOf(entry) + 1) & " - " & entry.Name, "", -1).obj = stats
                    _enemiesMenu.AddItem(TokenDecoder.ExtraItemPrefix & CStr(entry.Id), CStr(_suitData.Entries.IndexOf(entry) + 1) & " - " & entry.Name, "", -1).obj = stats
                    _killersMenu.AddItem(TokenDecoder.LogItemPrefix & CStr(entry.Id), CStr(_suitData.Entries.IndexOf(entry) + 1) & " - " & entry.Name, "", -1).obj = stats
                Next
                ' The back item is added after the loop, so it always sits below every entry item.
                _suitsMenu.AddItem(TokenDecoder.AimBackKey, TokenDecoder.AimBackText, "", -1)
                ' Setting ParentMenu links each submenu back to the main menu.
                _suitsMenu.ParentMenu = MainMenu
                _alliesMenu.AddItem(TokenDecoder.CacheBackKey, TokenDecoder.CacheBackText, "", -1)
                _alliesMenu.ParentMenu = MainMenu
                _enemiesMenu.AddItem(TokenDecoder.ExtraBackKey, TokenDecoder.ExtraBackText, "", -1)
                _enemiesMenu.ParentMenu = MainMenu
                _killersMenu.AddItem(TokenDecoder.LogBackKey, TokenDecoder.LogBackText, "", -1)
                _killersMenu.ParentMenu = MainMenu
            End If
            ' Each read below passes the field's current value as the fallback, so a field keeps
            ' its earlier value if the reader falls back to it.
            _isFrozen = _settingsIni.ReadBool(TokenDecoder.FrozenSection, TokenDecoder.FrozenKey, _isFrozen, True)
            ' This must be read before the settings menu is built, because the status item's text
            ' comes from GetCameraModeText.
            _cameraMode = _settingsIni.ReadInt(TokenDecoder.SpawnLimitSection, TokenDecoder.SpawnLimitKey, _cameraMode, True)
            _aimDistance = _settingsIni.ReadDouble(TokenDecoder.AimDistanceSection, TokenDecoder.AimDistanceKey, _aimDistance, True)
            _aimHeightScale = _settingsIni.ReadDouble(TokenDecoder.AimHeightSection, TokenDecoder.AimHeightKey, _aimHeightScale, True)
            _showHud = _settingsIni.ReadBool(TokenDecoder.ShowHudSection, TokenDecoder.ShowHudKey, _showHud, True)
            _hotkeysEnabled = _settingsIni.ReadBool(TokenDecoder.HotkeysEnabledSection, TokenDecoder.HotkeysEnabledKey, _hotkeysEnabled, True)
            _autoSpawn = _settingsIni.ReadBool(TokenDecoder.AutoSpawnSection, TokenDecoder.AutoSpawnKey, _autoSpawn, True)
            _doubleTapArmed = _settingsIni.ReadBool(TokenDecoder.DoubleTapSection, TokenDecoder.DoubleTapKey, _doubleTapArmed, True)
            _throttleStep = _settingsIni.ReadDouble(TokenDecoder.ThrottleStepSection, TokenDecoder.ThrottleStepKey, _throttleStep, True)
            _recoverStep = _settingsIni.ReadDouble(TokenDecoder.ThrottleLimitSection, TokenDecoder.ThrottleLimitKey, _recoverStep, True)
            _isReversing = _settingsIni.ReadBool(TokenDecoder.ReversingSection, TokenDecoder.ReversingKey, _isReversing, True)
            _massKillEnabled = _settingsIni.ReadBool(TokenDecoder.AutoBrakeSection, TokenDecoder.AutoBrakeKey, _massKillEnabled, True)
            _doorsLocked = _settingsIni.ReadBool(TokenDecoder.DoorsLockedSection, TokenDecoder.DoorsLockedKey, _doorsLocked, True)
            _enemyDamageScale = _settingsIni.ReadDouble(TokenDecoder.HornSection, TokenDecoder.HornKey, _enemyDamageScale, True)
            ' The title is _settingsPath plus the same suffix used as the text of the main menu's
            ' settings item.
            SettingsMenu = New ControlSettings(_settingsPath & TokenDecoder.SettingsMenuSuffix, False)
            SettingsMenu.AddItem(TokenDecoder.SettingsItem1Key, TokenDecoder.SettingsItem1Text, "", -1)
            ' The value text is taken from THelper now and is not refreshed by anything in this
            ' method.
            SettingsMenu.AddItem(TokenDecoder.SoundMethodItemKey, TokenDecoder.SoundMethodItemText, THelper.getPlaysoundMethodStr(), -1)
            SettingsMenu.AddItem(TokenDecoder.StatusItemKey, TokenDecoder.StatusItemText, GetCameraModeText(), -1)
            ' Numeric and Boolean values are shown through CStr, so they display the values just
            ' read from the settings file.
            SettingsMenu.AddItem(TokenDecoder.AimDistanceItemKey, TokenDecoder.AimDistanceItemText, CStr(_aimDistance), -1)
            SettingsMenu.AddItem(TokenDecoder.AimHeightItemKey, TokenDecoder.AimHeightItemText, CStr(_aimHeightScale), -1)
            SettingsMenu.AddItem(TokenDecoder.FrozenItemKey, TokenDecoder.FrozenItemText, CStr(_isFrozen), -1)
            SettingsMenu.AddItem(TokenDecoder.ShowHudItemKey, TokenDecoder.ShowHudItemText, CStr(_showHud), -1)
            SettingsMenu.AddItem(TokenDecoder.HotkeysEnabledItemKey, TokenDecoder.HotkeysEnabledItemText, CStr(_hotkeysEnabled), -1)
            SettingsMenu.AddItem(TokenDecoder.AutoSpawnItemKey, TokenDecoder.AutoSpawnItemText, CStr(_autoSpawn), -1)
            SettingsMenu.AddItem(TokenDecoder.DoubleTapItemKey, TokenDecoder.DoubleTapItemText, CStr(_doubleTapArmed), -1)
            SettingsMenu.AddItem(TokenDecoder.ThrottleStepItemKey, TokenDecoder.ThrottleStepItemText, CStr(_throttleStep), -1)
            SettingsMenu.AddItem(TokenDecoder.ThrottleLimitItemKey, TokenDecoder.ThrottleLimitItemText, CStr(_recoverStep), -1)
            SettingsMenu.AddItem(TokenDecoder.ReversingItemKey, TokenDecoder.ReversingItemText, CStr(_isReversing), -1)
            SettingsMenu.AddItem(TokenDecoder.AutoBrakeItemKey, TokenDecoder.AutoBrakeItemText, CStr(_massKillEnabled), -1)
            SettingsMenu.AddItem(TokenDecoder.DoorsLockedItemKey, TokenDecoder.DoorsLockedItemText, CStr(_doorsLocked), -1)
            ' The save and reset items carry no value text.
            SettingsMenu.AddItem(TokenDecoder.SaveItemKey, TokenDecoder.SaveItemText, "", -1)
            SettingsMenu.AddItem(TokenDecoder.ResetItemKey, TokenDecoder.ResetItemText, "", -1)
            ' Like the submenus, the settings menu links back to the main menu.
            SettingsMenu.ParentMenu = MainMenu
            ' Runs after all settings are read, so any setting it uses already has its loaded
            ' value.
            LoadParticleEffect()
            SyncSecondaryEntity()
            ' The lamp-pole models that can be used as weapons.
            FillLampPoleHashes()
            ' These two values are read after the menus are built, so no menu item shows them.
            _timeFreezeTimecycle = _settingsIni.ReadString(TokenDecoder.SpeedLabelSection, TokenDecoder.SpeedLabelKey, _timeFreezeTimecycle, True)
            _timeFreezeStrength = _settingsIni.ReadDouble(TokenDecoder.MaxSpeedSection, TokenDecoder.MaxSpeedKey, _timeFreezeStrength, True)
            _derailTrain = New THelper.TDerailTrain()
            ' The stored integer is converted to SpecialAttackType with CType. That conversion
            ' does not check the value, so a number with no matching enum member is kept as is.
            _selectedPower = CType(_settingsIni.ReadInt(TokenDecoder.GlovePowerSection, TokenDecoder.GlovePowerKey, CInt(_selectedPower), True), SpecialAttackType)
            ' Models are added by numeric hash. Setup runs once per script instance, so each list
            ' gets these entries once.
            _stonePedPropModels.Add(New Model(736590427))
            _carModels.Add(New Model(1835700637))
            _carModels.Add(New Model(-608997843))
            _carModels.Add(New Model(-1204312266))
            _carModels.Add(New Model(-949664367))
            _stoneVehiclePropModels.Add(New Model(-1714089399))
            _stoneVehiclePropModels.Add(New Model(-432178804))
            ' The info lines are added in numbered order, 1 through 79, one call per line.
            _infoDisplay = New THelper.TInfoDisplay()
            _infoDisplay.addInfo(TokenDecoder.InfoLine1)
            _infoDisplay.addInfo(TokenDecoder.InfoLine2)
            _infoDisplay.addInfo(TokenDecoder.InfoLine3)
            _infoDisplay.addInfo(TokenDecoder.InfoLine4)
            _infoDisplay.addInfo(TokenDecoder.InfoLine5)
            _infoDisplay.addInfo(TokenDecoder.InfoLine6)
            _infoDisplay.addInfo(TokenDecoder.InfoLine7)
            _infoDisplay.addInfo(TokenDecoder.InfoLine8)
            _infoDisplay.addInfo(TokenDecoder.InfoLine9)
            _infoDisplay.addInfo(TokenDecoder.InfoLine10)
            _infoDisplay.addInfo(TokenDecoder.InfoLine11)
            _infoDisplay.addInfo(TokenDecoder.InfoLine12)
            _infoDisplay.addInfo(TokenDecoder.InfoLine13)
            _infoDisplay.addInfo(TokenDecoder.InfoLine14)
            _infoDisplay.addInfo(TokenDecoder.InfoLine15)
            _infoDisplay.addInfo(TokenDecoder.InfoLine16)
            _infoDisplay.addInfo(TokenDecoder.InfoLine17)
            _infoDisplay.addInfo(TokenDecoder.InfoLine18)
            _infoDisplay.addInfo(TokenDecoder.InfoLine19)
            _infoDisplay.addInfo(TokenDecoder.InfoLine20)
            _infoDisplay.addInfo(TokenDecoder.InfoLine21)
            _infoDisplay.addInfo(TokenDecoder.InfoLine22)
            _infoDisplay.addInfo(TokenDecoder.InfoLine23)
            _infoDisplay.addInfo(TokenDecoder.InfoLine24)
            _infoDisplay.addInfo(TokenDecoder.InfoLine25)
            _infoDisplay.addInfo(TokenDecoder.InfoLine26)
            _infoDisplay.addInfo(TokenDecoder.InfoLine27)
            _infoDisplay.addInfo(TokenDecoder.InfoLine28)
            _infoDisplay.addInfo(TokenDecoder.InfoLine29)
            _infoDisplay.addInfo(TokenDecoder.InfoLine30)
            _infoDisplay.addInfo(TokenDecoder.InfoLine31)
            _infoDisplay.addInfo(TokenDecoder.InfoLine32)
            _infoDisplay.addInfo(TokenDecoder.InfoLine33)
            _infoDisplay.addInfo(TokenDecoder.InfoLine34)
            _infoDisplay.addInfo(TokenDecoder.InfoLine35)
            _infoDisplay.addInfo(TokenDecoder.InfoLine36)
            _infoDisplay.addInfo(TokenDecoder.InfoLine37)
            _infoDisplay.addInfo(TokenDecoder.InfoLine38)
            _infoDisplay.addInfo(TokenDecoder.InfoLine39)
            _infoDisplay.addInfo(TokenDecoder.InfoLine40)
            _infoDisplay.addInfo(TokenDecoder.InfoLine41)
            _infoDisplay.addInfo(TokenDecoder.InfoLine42)
            _infoDisplay.addInfo(TokenDecoder.InfoLine43)
            _infoDisplay.addInfo(TokenDecoder.InfoLine44)
            _infoDisplay.addInfo(TokenDecoder.InfoLine45)
            _infoDisplay.addInfo(TokenDecoder.InfoLine46)
            _infoDisplay.addInfo(TokenDecoder.InfoLine47)
            _infoDisplay.addInfo(TokenDecoder.InfoLine48)
            _infoDisplay.addInfo(TokenDecoder.InfoLine49)
            _infoDisplay.addInfo(TokenDecoder.InfoLine50)
            _infoDisplay.addInfo(TokenDecoder.InfoLine51)
            _infoDisplay.addInfo(TokenDecoder.InfoLine52)
            _infoDisplay.addInfo(TokenDecoder.InfoLine53)
            _infoDisplay.addInfo(TokenDecoder.InfoLine54)
            _infoDisplay.addInfo(TokenDecoder.InfoLine55)
            _infoDisplay.addInfo(TokenDecoder.InfoLine56)
            _infoDisplay.addInfo(TokenDecoder.InfoLine57)
            _infoDisplay.addInfo(TokenDecoder.InfoLine58)
            _infoDisplay.addInfo(TokenDecoder.InfoLine59)
            _infoDisplay.addInfo(TokenDecoder.InfoLine60)
            _infoDisplay.addInfo(TokenDecoder.InfoLine61)
            _infoDisplay.addInfo(TokenDecoder.InfoLine62)
            _infoDisplay.addInfo(TokenDecoder.InfoLine63)
            _infoDisplay.addInfo(TokenDecoder.InfoLine64)
            _infoDisplay.addInfo(TokenDecoder.InfoLine65)
            _infoDisplay.addInfo(TokenDecoder.InfoLine66)
            _infoDisplay.addInfo(TokenDecoder.InfoLine67)
            _infoDisplay.addInfo(TokenDecoder.InfoLine68)
            _infoDisplay.addInfo(TokenDecoder.InfoLine69)
            _infoDisplay.addInfo(TokenDecoder.InfoLine70)
            _infoDisplay.addInfo(TokenDecoder.InfoLine71)
            _infoDisplay.addInfo(TokenDecoder.InfoLine72)
            _infoDisplay.addInfo(TokenDecoder.InfoLine73)
            _infoDisplay.addInfo(TokenDecoder.InfoLine74)
            _infoDisplay.addInfo(TokenDecoder.InfoLine75)
            _infoDisplay.addInfo(TokenDecoder.InfoLine76)
            _infoDisplay.addInfo(TokenDecoder.InfoLine77)
            _infoDisplay.addInfo(TokenDecoder.InfoLine78)
            _infoDisplay.addInfo(TokenDecoder.InfoLine79)
            ' Each hotkey pairs a keyboard control with a controller button as its defaults.
            ' Passing _settingsIni to each one lets its binding come from the settings file.
            _hotkeys = New THelper.THotkeySystem(TokenDecoder.HotkeySystemName)
            _moveForwardKey = _hotkeys.addHotkey(TokenDecoder.ThrottleUpHotkey, THelper.controls.INPUT_MOVE_UP_ONLY, THelper.controllerControls.button_l_stick_u, _settingsIni, "")
            _moveBackKey = _hotkeys.addHotkey(TokenDecoder.ThrottleDownHotkey, THelper.controls.INPUT_MOVE_DOWN_ONLY, THelper.controllerControls.button_l_stick_d, _settingsIni, "")
            _moveLeftKey = _hotkeys.addHotkey(TokenDecoder.BrakeHotkey, THelper.controls.INPUT_MOVE_LEFT_ONLY, THelper.controllerControls.button_l_stick_l, _settingsIni, "")
            _moveRightKey = _hotkeys.addHotkey(TokenDecoder.ReverseHotkey, THelper.controls.INPUT_MOVE_RIGHT_ONLY, THelper.controllerControls.button_l_stick_r, _settingsIni, "")
            _aimKey = _hotkeys.addHotkey(TokenDecoder.AimHotkey, THelper.controls.INPUT_AIM, THelper.controllerControls.button_l_trigger, _settingsIni, "Aim")
            _jumpKey = _hotkeys.addHotkey(TokenDecoder.JumpHotkey, THelper.controls.INPUT_JUMP, THelper.controllerControls.button_x, _settingsIni, "")
            ' The attack hotkey defaults to the reload control and the right shoulder button.
            _attackKey = _hotkeys.addHotkey(TokenDecoder.AttackHotkey, THelper.controls.INPUT_RELOAD, THelper.controllerControls.button_r_shoulder, _settingsIni, "")
            ' The special-attack hotkey defaults to the attack control and the right trigger.
            _specialAttackKey = _hotkeys.addHotkey(TokenDecoder.CameraHotkey, THelper.controls.INPUT_ATTACK, THelper.controllerControls.button_r_trigger, _settingsIni, "")
            _contextKey = _hotkeys.addHotkey(TokenDecoder.ContextHotkey, THelper.controls.INPUT_CONTEXT, THelper.controllerControls.button_l_shoulder, _settingsIni, "")
            _sprintKey = _hotkeys.addHotkey(TokenDecoder.SpeedHotkey, THelper.controls.INPUT_SPRINT, THelper.controllerControls.button_a, _settingsIni, "")
            _grabKey = _hotkeys.addHotkey(TokenDecoder.GrabHotkey, THelper.controls.INPUT_COVER, THelper.controllerControls.button_b, _settingsIni, "")
            _portalKey = _hotkeys.addHotkey(TokenDecoder.PauseHotkey, THelper.controls.INPUT_REPLAY_TOOLS, THelper.controllerControls.button_dpad_r, _settingsIni, "")
            _deleteKey = _hotkeys.addHotkey(TokenDecoder.ResetHotkey, THelper.controls.INPUT_FRONTEND_DELETE, THelper.controllerControls.button_dpad_l, _settingsIni, "")
            ' The controller's caption is _settingsPath and its width is 200.
            _cameraController = New CameraController()
            _cameraController.Caption = _settingsPath
            _cameraController.Width = 200
            _cameraController.Subtitle = TokenDecoder.ControllerSubtitle
            ' When _suitMenusEnabled is False, the four submenu fields are not assigned in this
            ' method, so whatever they already hold is added here.
            _cameraController.Menus.Add(SettingsMenu)
            _cameraController.Menus.Add(_suitsMenu)
            _cameraController.Menus.Add(_alliesMenu)
            _cameraController.Menus.Add(_enemiesMenu)
            _cameraController.Menus.Add(_killersMenu)
            ' The main menu is added last, after every menu that names it as ParentMenu.
            _cameraController.Menus.Add(MainMenu)
            ' Called only after all six menus are in the Menus collection.
            _cameraController.Initialize()
            ' This compares the text of MethodBase.GetCurrentMethod() with a string built from a
            ' character array, ignoring case and outer spaces. The loaded notification appears
            ' only when they match.
            flag = MethodBase.GetCurrentMethod().ToString().ToLower().Trim() = New String(CType(TokenDecoder.ExpectedMethodSignature, Char())).ToLower().Trim()
            If flag Then GTA.UI.Notify(_settingsPath & TokenDecoder.LoadedMessage, False)
        End If
        ' Reached both on the call that just ran setup and on every later call, so only the early
        ' return above yields False.
        Return True
    End Function
#End Region
End Class
