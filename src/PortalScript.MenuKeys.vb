' Routes a pressed key through the script's menus. The menu key, with its optional modifier,
' closes the menus. Any other key is offered in turn to the main, settings, actors, allies,
' enemies and killers menus. The first menu whose ProcessKey reports selectItem handles the
' selection by the selected item's name, and the menus after it in the chain are not asked. A
' selection either swaps which menu is shown by hiding one and showing another, starts spawns or
' releases, or flips a setting. A flipped setting is persisted through _settingsIni and its item's
' value text is refreshed, and the fields changed here are shared with the rest of the partial
' class.
Imports GTA
Imports GTA.Math
Imports System.Windows.Forms

Partial Public Class PortalScript
    Inherits Script

    ''' <summary>
    ''' Runs once per key. Nothing is dispatched while any menu is busy, and because of the ElseIf
    ''' chain at most one menu acts on a given key.
    ''' </summary>
    Private Sub ProcessHotkey(ByVal key As Keys)
        ' Vector3 is a structure, so offset holds the zero vector until it is handed to
        ' createPortal; nothing else in this method reads it.
        Dim offset As Vector3

        If key = _menuKey Then
            ' The condition holds when no modifier is configured or when the modifier is held. For
            ' example, with a modifier of ControlKey that is not held, the menu key is not
            ' consumed here and falls through to the menus below.
            If Not (_menuKeyModifier <> Keys.None AndAlso Not THelper._iskeyPressed(_menuKeyModifier)) Then
                ReleaseMenus()
                Return
            End If
        End If

        ' While any menu reports busy, the key is ignored entirely. Only _suitsMenu is checked for
        ' Nothing here.
        If MainMenu.IsBusy() OrElse SettingsMenu.IsBusy() OrElse (_suitsMenu IsNot Nothing AndAlso _suitsMenu.IsBusy()) OrElse _alliesMenu.IsBusy() OrElse _enemiesMenu.IsBusy() OrElse _killersMenu.IsBusy() Then
        Else
            ' Because of the ElseIf chain, SettingsMenu.ProcessKey is only called when the main
            ' menu did not report selectItem, and so on down to the killers menu.
            If MainMenu.ProcessKey(key) = ControlSettings.MenuAction.selectItem Then
                ' Selecting the header item matches this branch and does nothing.
                If MainMenu.GetSelectedItem().name = TokenDecoder.ItemMainHeader Then
                ElseIf MainMenu.GetSelectedItem().name = TokenDecoder.ItemAlliesMenu Then
                    MainMenu.Hide()
                    _alliesMenu.Show()
                ElseIf MainMenu.GetSelectedItem().name = TokenDecoder.ItemEnemiesMenu Then
                    MainMenu.Hide()
                    _enemiesMenu.Show()
                ElseIf MainMenu.GetSelectedItem().name = TokenDecoder.ItemKillersMenu Then
                    MainMenu.Hide()
                    _killersMenu.Show()
                ElseIf MainMenu.GetSelectedItem().name = TokenDecoder.ItemReleaseAllies Then
                    ' Each of the three release calls passes True, and the main menu stays shown.
                    ReleaseAllies(True)
                ElseIf MainMenu.GetSelectedItem().name = TokenDecoder.ItemReleaseEnemies Then
                    ReleaseEnemies(True)
                ElseIf MainMenu.GetSelectedItem().name = TokenDecoder.ItemReleaseKillers Then
                    ReleaseKillers(True)
                ElseIf MainMenu.GetSelectedItem().name = TokenDecoder.ItemShowInfo Then
                    ' Holding L while selecting the info item exports the info first. The info is
                    ' then always shown from the file at _settingsPath joined with the info file
                    ' name.
                    If THelper._iskeyPressed(Keys.L) Then _infoDisplay.exportInfo()
                    _infoDisplay.showInfo(_settingsPath + TokenDecoder.InfoFileName)
                    ' The same stamping of LastInputTime follows the message boxes in the settings
                    ' branch.
                    MainMenu.LastInputTime = Now
                ElseIf MainMenu.GetSelectedItem().name = TokenDecoder.ItemEnabled Then
                    ToggleEnabled()
                    ' CStr of a Boolean gives "True" or "False", which is what the item displays
                    ' after the toggle.
                    MainMenu.GetSelectedItem().value = CStr(_isEnabled)
                ElseIf MainMenu.GetSelectedItem().name = TokenDecoder.ItemSettingsMenu Then
                    MainMenu.Hide()
                    SettingsMenu.Show()
                ElseIf MainMenu.GetSelectedItem().name = TokenDecoder.ItemActorsMenu Then
                    MainMenu.Hide()
                    _suitsMenu.Show()
                End If

            ElseIf SettingsMenu.ProcessKey(key) = ControlSettings.MenuAction.selectItem Then
                If SettingsMenu.GetSelectedItem().name = TokenDecoder.ItemSettingsBack Then
                    SettingsMenu.Hide()
                    MainMenu.Show()
                ElseIf SettingsMenu.GetSelectedItem().name = TokenDecoder.ItemFreeze Then
                    ' Each toggle below follows one order: flip the field, write the new value
                    ' under its section and key, then refresh the item's text so the label matches
                    ' what was stored.
                    _isFrozen = Not _isFrozen
                    _settingsIni.WriteBool(TokenDecoder.FreezeSection, TokenDecoder.FreezeKey, _isFrozen)
                    SettingsMenu.GetSelectedItem().value = CStr(_isFrozen)
                ElseIf SettingsMenu.GetSelectedItem().name = TokenDecoder.ItemShowHud Then
                    _showHud = Not _showHud
                    _settingsIni.WriteBool(TokenDecoder.HudSection, TokenDecoder.HudKey, _showHud)
                    SettingsMenu.GetSelectedItem().value = CStr(_showHud)
                ElseIf SettingsMenu.GetSelectedItem().name = TokenDecoder.ItemHotkeys Then
                    _hotkeysEnabled = Not _hotkeysEnabled
                    _settingsIni.WriteBool(TokenDecoder.HotkeysSection, TokenDecoder.HotkeysKey, _hotkeysEnabled)
                    SettingsMenu.GetSelectedItem().value = CStr(_hotkeysEnabled)
                ElseIf SettingsMenu.GetSelectedItem().name = TokenDecoder.ItemAutoSpawn Then
                    _autoSpawn = Not _autoSpawn
                    _settingsIni.WriteBool(TokenDecoder.AutoSpawnSection, TokenDecoder.AutoSpawnKey, _autoSpawn)
                    SettingsMenu.GetSelectedItem().value = CStr(_autoSpawn)
                ElseIf SettingsMenu.GetSelectedItem().name = TokenDecoder.ItemDoubleTap Then
                    _doubleTapArmed = Not _doubleTapArmed
                    _settingsIni.WriteBool(TokenDecoder.DoubleTapSection, TokenDecoder.DoubleTapKey, _doubleTapArmed)
                    SettingsMenu.GetSelectedItem().value = CStr(_doubleTapArmed)
                ElseIf SettingsMenu.GetSelectedItem().name = TokenDecoder.ItemReverse Then
                    _isReversing = Not _isReversing
                    _settingsIni.WriteBool(TokenDecoder.ReverseSection, TokenDecoder.ReverseKey, _isReversing)
                    SettingsMenu.GetSelectedItem().value = CStr(_isReversing)
                    If _isReversing Then
                        THelper.showMessage(TokenDecoder.ReverseOnMessage, _settingsPath, False, "Ok", True)
                    Else
                        THelper.showMessage(TokenDecoder.ReverseOffMessage, _settingsPath, False, "Ok", True)
                    End If
                    SettingsMenu.LastInputTime = Now
                ElseIf SettingsMenu.GetSelectedItem().name = TokenDecoder.ItemCouple Then
                    ' The flag is flipped first and set back to False on either failure below, so
                    ' placement mode only stays on when an effects object exists and no attack is
                    ' running.
                    _inPlacementMode = Not _inPlacementMode
                    If _inPlacementMode Then
                        ' Return leaves ProcessHotkey entirely, so the settings menu stays open.
                        ' The attack check runs before the Nothing check, but its own IsNot
                        ' Nothing guard keeps it from touching a missing _playerEffects.
                        If _playerEffects IsNot Nothing AndAlso _playerEffects.attackInProgress() Then
                            _inPlacementMode = False
                            UI.ShowSubtitle(TokenDecoder.AttackInProgressMessage, 2000)
                            Return
                        End If
                        If _playerEffects Is Nothing Then
                            _inPlacementMode = False
                            THelper.showMessage(TokenDecoder.NoCarriageMessage, _settingsPath, False, "Ok", True)
                            SettingsMenu.LastInputTime = Now
                            Return
                        End If
                        SettingsMenu.Hide()
                        ' The first element of stones becomes the selected stone for placement.
                        _selectedStone = _playerEffects.stones(0)
                        ' The saved wanted level is taken from the player's current wanted level at
                        ' the moment placement starts.
                        _savedWantedLevel = Game.Player.WantedLevel
                        ' The portal is placed 350 units straight above the ground under the
                        ' player, facing along the player's camera direction. For example, ground
                        ' at z = 20 gives z = 370.
                        Dim portal As Effects.TPortal = _playerEffects.createPortal(THelper.getGroundPos(Game.Player.Character.Position) + Vector3.WorldUp * 350.0F, THelper.getPlayerCamDir(), True, offset, 1.0)
                        If portal IsNot Nothing Then
                            ' Ground detection is turned off so the raised height is kept, the
                            ' portal gets no target, and its timeToDelete is set to 500.
                            portal.bDetectGroundPos = False
                            portal.targetedEnt = Nothing
                            portal.timeToDelete = 500
                        End If
                    Else
                        ' Turning placement off goes through ExitPlacementMode rather than only
                        ' clearing the flag.
                        ExitPlacementMode()
                    End If
                ElseIf SettingsMenu.GetSelectedItem().name = TokenDecoder.ItemMassKill Then
                    _massKillEnabled = Not _massKillEnabled
                    _settingsIni.WriteBool(TokenDecoder.MassKillSection, TokenDecoder.MassKillKey, _massKillEnabled)
                    SettingsMenu.GetSelectedItem().value = CStr(_massKillEnabled)
                    If _massKillEnabled Then
                        THelper.showMessage(TokenDecoder.MassKillOnMessage, _settingsPath, False, "Ok", True)
                    Else
                        THelper.showMessage(TokenDecoder.MassKillOffMessage, _settingsPath, False, "Ok", True)
                    End If
                    ' Whenever mass kill is toggled, keepTasks is cleared on the existing effects
                    ' object. With no effects object, only the setting changes.
                    If _playerEffects IsNot Nothing Then _playerEffects.massKill_keepTasks = False
                    SettingsMenu.LastInputTime = Now
                ElseIf SettingsMenu.GetSelectedItem().name = TokenDecoder.ItemLockDoors Then
                    _doorsLocked = Not _doorsLocked
                    _settingsIni.WriteBool(TokenDecoder.LockDoorsSection, TokenDecoder.LockDoorsKey, _doorsLocked)
                    SettingsMenu.GetSelectedItem().value = CStr(_doorsLocked)
                ElseIf SettingsMenu.GetSelectedItem().name = TokenDecoder.ItemThrottleStep Then
                    ' AdjustValue receives the current value, a title, the current value as text
                    ' and 10. Its return replaces the field before being written as raw text.
                    _throttleStep = SettingsMenu.AdjustValue(_throttleStep, TokenDecoder.ThrottleStepTitle, CStr(_throttleStep), 10)
                    _settingsIni.WriteRawValue(TokenDecoder.ThrottleStepSection, TokenDecoder.ThrottleStepKey, CStr(_throttleStep))
                    SettingsMenu.GetSelectedItem().value = CStr(_throttleStep)
                ElseIf SettingsMenu.GetSelectedItem().name = TokenDecoder.ItemSpawnRadius Then
                    _recoverStep = SettingsMenu.AdjustValue(_recoverStep, TokenDecoder.SpawnRadiusTitle, CStr(_recoverStep), 10)
                    _settingsIni.WriteRawValue(TokenDecoder.SpawnRadiusSection, TokenDecoder.SpawnRadiusKey, CStr(_recoverStep))
                    SettingsMenu.GetSelectedItem().value = CStr(_recoverStep)
                ElseIf SettingsMenu.GetSelectedItem().name = TokenDecoder.ItemHotkeysMenu Then
                    SettingsMenu.Hide()
                    ' The settings menu is hidden and handed to getNewHotkeys, and it is not shown
                    ' again from here.
                    _hotkeys.getNewHotkeys(SettingsMenu)
                ElseIf SettingsMenu.GetSelectedItem().name = TokenDecoder.ItemSoundMethod Then
                    ' The sound method is flipped inside THelper and is not written to
                    ' _settingsIni in this method; the label reads the method string back.
                    THelper.toggleSecondaryPlaySoundMethod()
                    SettingsMenu.GetSelectedItem().value = THelper.getPlaysoundMethodStr()
                ElseIf SettingsMenu.GetSelectedItem().name = TokenDecoder.ItemCameraMode Then
                    _cameraMode += 1
                    ' The camera mode cycles 0, 1, 2 and back to the start: from 2 it becomes 3
                    ' and is reset to 0.
                    If _cameraMode > 2 Then _cameraMode = 0
                    _settingsIni.WriteRawValue(TokenDecoder.CameraModeSection, TokenDecoder.CameraModeKey, CStr(_cameraMode))
                    SettingsMenu.GetSelectedItem().value = GetCameraModeText()
                    ' The camera is deactivated after every mode change, once the new mode has
                    ' been saved.
                    THelper.deactivateCam()
                ElseIf SettingsMenu.GetSelectedItem().name = TokenDecoder.ItemAimDistance Then
                    _aimDistance = SettingsMenu.AdjustValue(_aimDistance, TokenDecoder.AimDistanceTitle, CStr(_aimDistance), 10)
                    ' Unlike the throttle and spawn radius values, aim distance is floored at 0
                    ' before saving, so if AdjustValue returns -5 then 0 is stored and shown.
                    If _aimDistance < 0 Then _aimDistance = 0
                    _settingsIni.WriteRawValue(TokenDecoder.AimDistanceSection, TokenDecoder.AimDistanceKey, CStr(_aimDistance))
                    SettingsMenu.GetSelectedItem().value = CStr(_aimDistance)
                ElseIf SettingsMenu.GetSelectedItem().name = TokenDecoder.ItemAimHeight Then
                    _aimHeightScale = SettingsMenu.AdjustValue(_aimHeightScale, TokenDecoder.AimHeightTitle, CStr(_aimHeightScale), 10)
                    ' The aim height scale gets the same floor at 0.
                    If _aimHeightScale < 0 Then _aimHeightScale = 0
                    _settingsIni.WriteRawValue(TokenDecoder.AimHeightSection, TokenDecoder.AimHeightKey, CStr(_aimHeightScale))
                    SettingsMenu.GetSelectedItem().value = CStr(_aimHeightScale)
                End If

            ElseIf _suitMenusEnabled AndAlso _suitsMenu.ProcessKey(key) = ControlSettings.MenuAction.selectItem Then
                If _suitsMenu.GetSelectedItem().name = TokenDecoder.ItemActorsBack Then
                    _suitsMenu.Hide()
                    MainMenu.Show()
                ElseIf _suitsMenu.GetSelectedItem().name.StartsWith(TokenDecoder.ActorItemPrefix) Then
                    ' Actor items are matched by name prefix, so every actor entry lands here.
                    ' CType throws InvalidCastException when obj is not an ActorStats.
                    addThanos(CType(_suitsMenu.GetSelectedItem().obj, ActorStats))
                End If

            ElseIf _alliesMenu.ProcessKey(key) = ControlSettings.MenuAction.selectItem Then
                ' Each list menu has a back item that hides it and shows the main menu again.
                If _alliesMenu.GetSelectedItem().name = TokenDecoder.ItemAlliesBack Then
                    _alliesMenu.Hide()
                    MainMenu.Show()
                ElseIf _alliesMenu.GetSelectedItem().name.StartsWith(TokenDecoder.AllyItemPrefix) Then
                    ' The item's obj is passed to spawnThanos as it is, with no cast.
                    spawnThanos(Allegiance.Ally, _alliesMenu.GetSelectedItem().obj)
                End If

            ElseIf _enemiesMenu.ProcessKey(key) = ControlSettings.MenuAction.selectItem Then
                If _enemiesMenu.GetSelectedItem().name = TokenDecoder.ItemEnemiesBack Then
                    _enemiesMenu.Hide()
                    MainMenu.Show()
                ElseIf _enemiesMenu.GetSelectedItem().name.StartsWith(TokenDecoder.EnemyItemPrefix) Then
                    ' Enemy and killer entries work like ally entries: any item whose name has the
                    ' prefix spawns with that allegiance and the item's obj.
                    spawnThanos(Allegiance.Enemy, _enemiesMenu.GetSelectedItem().obj)
                End If

            ElseIf _killersMenu.ProcessKey(key) = ControlSettings.MenuAction.selectItem Then
                If _killersMenu.GetSelectedItem().name = TokenDecoder.ItemKillersBack Then
                    _killersMenu.Hide()
                    MainMenu.Show()
                ElseIf _killersMenu.GetSelectedItem().name.StartsWith(TokenDecoder.KillerItemPrefix) Then
                    spawnThanos(Allegiance.Killer, _killersMenu.GetSelectedItem().obj)
                End If
            End If
        End If
    End Sub

End Class
