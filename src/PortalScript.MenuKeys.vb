Imports GTA
Imports GTA.Math
Imports System.Windows.Forms

Partial Public Class PortalScript
    Inherits Script

    Private Sub ProcessHotkey(ByVal key As Keys)
        Dim offset As Vector3

        If key = _nextHotkey Then
            ' Release runs when no modifier is configured or the modifier is held. With a modifier
            ' set but not held, the key is not consumed and falls through to the menu handling
            ' below.
            If Not (_hotkeyModifier <> Keys.None AndAlso Not THelper._iskeyPressed(_hotkeyModifier)) Then
                ReleaseEntities()
                Return
            End If
        End If

        ' While any menu reports busy, the key is ignored entirely. Only _aimMenu is checked for
        ' Nothing here.
        If MainEntity.IsBusy() OrElse BackupHandle.IsBusy() OrElse (_aimMenu IsNot Nothing AndAlso _aimMenu.IsBusy()) OrElse _cacheHandle.IsBusy() OrElse _extraEntity.IsBusy() OrElse _logHandle.IsBusy() Then
        Else
            ' Menus are offered the key in this order. A menu further down gets the key only if
            ' none before it returned selectItem.
            If MainEntity.ProcessKey(key) = ControlSettings.MenuAction.selectItem Then
                ' Selecting the header does nothing.
                If MainEntity.GetSelectedItem().name = TokenDecoder.ItemMainHeader Then
                ElseIf MainEntity.GetSelectedItem().name = TokenDecoder.ItemAlliesMenu Then
                    MainEntity.Hide()
                    _cacheHandle.Show()
                ElseIf MainEntity.GetSelectedItem().name = TokenDecoder.ItemEnemiesMenu Then
                    MainEntity.Hide()
                    _extraEntity.Show()
                ElseIf MainEntity.GetSelectedItem().name = TokenDecoder.ItemKillersMenu Then
                    MainEntity.Hide()
                    _logHandle.Show()
                ElseIf MainEntity.GetSelectedItem().name = TokenDecoder.ItemReleaseAllies Then
                    ReleaseAllies(True)
                ElseIf MainEntity.GetSelectedItem().name = TokenDecoder.ItemReleaseEnemies Then
                    ReleaseEnemies(True)
                ElseIf MainEntity.GetSelectedItem().name = TokenDecoder.ItemReleaseKillers Then
                    ReleaseKillers(True)
                ElseIf MainEntity.GetSelectedItem().name = TokenDecoder.ItemShowInfo Then
                    ' Holding L while selecting also exports the info before it is shown.
                    If THelper._iskeyPressed(Keys.L) Then _infoDisplay.exportInfo()
                    _infoDisplay.showInfo(_settingsPath + TokenDecoder.InfoFileName)
                    MainEntity.LastInputTime = Now
                ElseIf MainEntity.GetSelectedItem().name = TokenDecoder.ItemEnabled Then
                    ToggleEnabled()
                    ' The displayed value is set after the toggle, so it reflects the new state.
                    MainEntity.GetSelectedItem().value = CStr(_isEnabled)
                ElseIf MainEntity.GetSelectedItem().name = TokenDecoder.ItemSettingsMenu Then
                    MainEntity.Hide()
                    BackupHandle.Show()
                ElseIf MainEntity.GetSelectedItem().name = TokenDecoder.ItemActorsMenu Then
                    MainEntity.Hide()
                    _aimMenu.Show()
                End If

            ElseIf BackupHandle.ProcessKey(key) = ControlSettings.MenuAction.selectItem Then
                If BackupHandle.GetSelectedItem().name = TokenDecoder.ItemSettingsBack Then
                    BackupHandle.Hide()
                    MainEntity.Show()
                ElseIf BackupHandle.GetSelectedItem().name = TokenDecoder.ItemFreeze Then
                    ' Each settings toggle writes to the ini before updating the menu text, so the
                    ' saved and shown values match.
                    _isFrozen = Not _isFrozen
                    _configFile.WriteBool(TokenDecoder.FreezeSection, TokenDecoder.FreezeKey, _isFrozen)
                    BackupHandle.GetSelectedItem().value = CStr(_isFrozen)
                ElseIf BackupHandle.GetSelectedItem().name = TokenDecoder.ItemShowHud Then
                    _showHud = Not _showHud
                    _configFile.WriteBool(TokenDecoder.HudSection, TokenDecoder.HudKey, _showHud)
                    BackupHandle.GetSelectedItem().value = CStr(_showHud)
                ElseIf BackupHandle.GetSelectedItem().name = TokenDecoder.ItemHotkeys Then
                    _hotkeysEnabled = Not _hotkeysEnabled
                    _configFile.WriteBool(TokenDecoder.HotkeysSection, TokenDecoder.HotkeysKey, _hotkeysEnabled)
                    BackupHandle.GetSelectedItem().value = CStr(_hotkeysEnabled)
                ElseIf BackupHandle.GetSelectedItem().name = TokenDecoder.ItemAutoSpawn Then
                    _autoSpawn = Not _autoSpawn
                    _configFile.WriteBool(TokenDecoder.AutoSpawnSection, TokenDecoder.AutoSpawnKey, _autoSpawn)
                    BackupHandle.GetSelectedItem().value = CStr(_autoSpawn)
                ElseIf BackupHandle.GetSelectedItem().name = TokenDecoder.ItemDoubleTap Then
                    _doubleTapArmed = Not _doubleTapArmed
                    _configFile.WriteBool(TokenDecoder.DoubleTapSection, TokenDecoder.DoubleTapKey, _doubleTapArmed)
                    BackupHandle.GetSelectedItem().value = CStr(_doubleTapArmed)
                ElseIf BackupHandle.GetSelectedItem().name = TokenDecoder.ItemReverse Then
                    _isReversing = Not _isReversing
                    _configFile.WriteBool(TokenDecoder.ReverseSection, TokenDecoder.ReverseKey, _isReversing)
                    BackupHandle.GetSelectedItem().value = CStr(_isReversing)
                    If _isReversing Then
                        THelper.showMessage(TokenDecoder.ReverseOnMessage, _settingsPath, False, "Ok", True)
                    Else
                        THelper.showMessage(TokenDecoder.ReverseOffMessage, _settingsPath, False, "Ok", True)
                    End If
                    ' The input time is restamped after the message, so the menu's input timing
                    ' counts from now.
                    BackupHandle.LastInputTime = Now
                ElseIf BackupHandle.GetSelectedItem().name = TokenDecoder.ItemCouple Then
                    ' The flag is flipped first and set back to False on each refusal, so it stays
                    ' True only when placement actually starts.
                    _isCoupled = Not _isCoupled
                    If _isCoupled Then
                        If _carriageList IsNot Nothing AndAlso _carriageList.attackInProgress() Then
                            _isCoupled = False
                            UI.ShowSubtitle(TokenDecoder.AttackInProgressMessage, 2000)
                            Return
                        End If
                        If _carriageList Is Nothing Then
                            _isCoupled = False
                            THelper.showMessage(TokenDecoder.NoCarriageMessage, _settingsPath, False, "Ok", True)
                            ' The input time is restamped after the message, so the menu's input
                            ' timing counts from now.
                            BackupHandle.LastInputTime = Now
                            Return
                        End If
                        BackupHandle.Hide()
                        _selectedStone = _carriageList.stones(0)
                        ' The carriage count is taken from the player's current wanted level at
                        ' the moment placement starts.
                        _carriageCount = Game.Player.WantedLevel
                        ' The effect is created 350 units above the ground beneath the player,
                        ' facing the camera direction. offset is never assigned before this call.
                        Dim portal As Effects.TPortal = _carriageList.createPortal(THelper.getGroundPos(Game.Player.Character.Position) + Vector3.WorldUp * 350.0F, THelper.getPlayerCamDir(), True, offset, 1.0)
                        ' createPortal may return Nothing, in which case placement continues
                        ' without these overrides.
                        If portal IsNot Nothing Then
                            ' Ground detection is turned off so the effect keeps the raised height
                            ' given above.
                            portal.bDetectGroundPos = False
                            portal.targetedEnt = Nothing
                            portal.timeToDelete = 500
                        End If
                    Else
                        ExitPlacementMode()
                    End If
                ElseIf BackupHandle.GetSelectedItem().name = TokenDecoder.ItemMassKill Then
                    _massKillEnabled = Not _massKillEnabled
                    _configFile.WriteBool(TokenDecoder.MassKillSection, TokenDecoder.MassKillKey, _massKillEnabled)
                    BackupHandle.GetSelectedItem().value = CStr(_massKillEnabled)
                    If _massKillEnabled Then
                        THelper.showMessage(TokenDecoder.MassKillOnMessage, _settingsPath, False, "Ok", True)
                    Else
                        THelper.showMessage(TokenDecoder.MassKillOffMessage, _settingsPath, False, "Ok", True)
                    End If
                    ' The keep-tasks flag is cleared on every toggle, whether mass kill turns on
                    ' or off.
                    If _carriageList IsNot Nothing Then _carriageList.massKill_keepTasks = False
                    BackupHandle.LastInputTime = Now
                ElseIf BackupHandle.GetSelectedItem().name = TokenDecoder.ItemLockDoors Then
                    _doorsLocked = Not _doorsLocked
                    _configFile.WriteBool(TokenDecoder.LockDoorsSection, TokenDecoder.LockDoorsKey, _doorsLocked)
                    BackupHandle.GetSelectedItem().value = CStr(_doorsLocked)
                ElseIf BackupHandle.GetSelectedItem().name = TokenDecoder.ItemThrottleStep Then
                    ' The adjusted value is saved as a string and then shown. No bounds are
                    ' applied here.
                    _throttleStep = BackupHandle.AdjustValue(_throttleStep, TokenDecoder.ThrottleStepTitle, CStr(_throttleStep), 10)
                    _configFile.WriteRawValue(TokenDecoder.ThrottleStepSection, TokenDecoder.ThrottleStepKey, CStr(_throttleStep))
                    BackupHandle.GetSelectedItem().value = CStr(_throttleStep)
                ElseIf BackupHandle.GetSelectedItem().name = TokenDecoder.ItemSpawnRadius Then
                    _recoverStep = BackupHandle.AdjustValue(_recoverStep, TokenDecoder.SpawnRadiusTitle, CStr(_recoverStep), 10)
                    _configFile.WriteRawValue(TokenDecoder.SpawnRadiusSection, TokenDecoder.SpawnRadiusKey, CStr(_recoverStep))
                    BackupHandle.GetSelectedItem().value = CStr(_recoverStep)
                ElseIf BackupHandle.GetSelectedItem().name = TokenDecoder.ItemHotkeysMenu Then
                    BackupHandle.Hide()
                    ' The settings menu is hidden and passed to the hotkey editor.
                    _hotkeys.getNewHotkeys(BackupHandle)
                ElseIf BackupHandle.GetSelectedItem().name = TokenDecoder.ItemSoundMethod Then
                    THelper.toggleSecondaryPlaySoundMethod()
                    BackupHandle.GetSelectedItem().value = THelper.getPlaysoundMethodStr()
                ElseIf BackupHandle.GetSelectedItem().name = TokenDecoder.ItemCameraMode Then
                    _cameraMode += 1
                    ' Cycles through 0, 1, 2 and back to 0. For example, 2 becomes 3, which wraps
                    ' to 0.
                    If _cameraMode > 2 Then _cameraMode = 0
                    _configFile.WriteRawValue(TokenDecoder.CameraModeSection, TokenDecoder.CameraModeKey, CStr(_cameraMode))
                    ' The item shows status text rather than the raw mode number.
                    BackupHandle.GetSelectedItem().value = GetStatusText()
                    ' The current camera is dropped after a mode change.
                    THelper.deactivateCam()
                ElseIf BackupHandle.GetSelectedItem().name = TokenDecoder.ItemAimDistance Then
                    _aimDistance = BackupHandle.AdjustValue(_aimDistance, TokenDecoder.AimDistanceTitle, CStr(_aimDistance), 10)
                    ' Negative results are floored at 0 before saving. For example, 5 adjusted by
                    ' -10 is stored as 0.
                    If _aimDistance < 0 Then _aimDistance = 0
                    _configFile.WriteRawValue(TokenDecoder.AimDistanceSection, TokenDecoder.AimDistanceKey, CStr(_aimDistance))
                    BackupHandle.GetSelectedItem().value = CStr(_aimDistance)
                ElseIf BackupHandle.GetSelectedItem().name = TokenDecoder.ItemAimHeight Then
                    _aimHeightScale = BackupHandle.AdjustValue(_aimHeightScale, TokenDecoder.AimHeightTitle, CStr(_aimHeightScale), 10)
                    ' Same floor at 0 as the aim distance.
                    If _aimHeightScale < 0 Then _aimHeightScale = 0
                    _configFile.WriteRawValue(TokenDecoder.AimHeightSection, TokenDecoder.AimHeightKey, CStr(_aimHeightScale))
                    BackupHandle.GetSelectedItem().value = CStr(_aimHeightScale)
                End If

            ElseIf _isPlayerInTrain AndAlso _aimMenu.ProcessKey(key) = ControlSettings.MenuAction.selectItem Then
                If _aimMenu.GetSelectedItem().name = TokenDecoder.ItemActorsBack Then
                    _aimMenu.Hide()
                    MainEntity.Show()
                ElseIf _aimMenu.GetSelectedItem().name.StartsWith(TokenDecoder.ActorItemPrefix) Then
                    ' CType throws if the item's obj is not an ActorStats.
                    addThanos(CType(_aimMenu.GetSelectedItem().obj, ActorStats))
                End If

            ElseIf _cacheHandle.ProcessKey(key) = ControlSettings.MenuAction.selectItem Then
                If _cacheHandle.GetSelectedItem().name = TokenDecoder.ItemAlliesBack Then
                    _cacheHandle.Hide()
                    MainEntity.Show()
                ElseIf _cacheHandle.GetSelectedItem().name.StartsWith(TokenDecoder.AllyItemPrefix) Then
                    ' The item's obj is passed to spawnThanos as it is, with no cast.
                    spawnThanos(Allegiance.Ally, _cacheHandle.GetSelectedItem().obj)
                End If

            ElseIf _extraEntity.ProcessKey(key) = ControlSettings.MenuAction.selectItem Then
                If _extraEntity.GetSelectedItem().name = TokenDecoder.ItemEnemiesBack Then
                    _extraEntity.Hide()
                    MainEntity.Show()
                ElseIf _extraEntity.GetSelectedItem().name.StartsWith(TokenDecoder.EnemyItemPrefix) Then
                    spawnThanos(Allegiance.Enemy, _extraEntity.GetSelectedItem().obj)
                End If

            ElseIf _logHandle.ProcessKey(key) = ControlSettings.MenuAction.selectItem Then
                If _logHandle.GetSelectedItem().name = TokenDecoder.ItemKillersBack Then
                    _logHandle.Hide()
                    MainEntity.Show()
                ElseIf _logHandle.GetSelectedItem().name.StartsWith(TokenDecoder.KillerItemPrefix) Then
                    spawnThanos(Allegiance.Killer, _logHandle.GetSelectedItem().obj)
                End If
            End If
        End If
    End Sub

End Class
