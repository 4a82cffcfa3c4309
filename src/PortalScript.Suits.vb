' Puts suits on and takes them off the player by hotkey, and spawns suit-wearing actors as allies,
' enemies or killers. HandleKeyPress passes every key to ProcessHotkey first, then, with Ctrl
' held, finds the suit bound to the key and hands each matching suits-menu entry to addThanos.
' addThanos and spawnThanos share one check: when vk() fails, the user is prompted with senhasuit,
' and accepting clears it and zeroes handOffsetCoef. _wornSuit and _playerEffects are set and
' cleared together, and spawned behaviors are kept in _spawnedWearers.
Imports System.Threading.Thread
Imports GTA.Math


Imports System.Timers 'timers
Imports System.Windows.Forms

Partial Public Class PortalScript
    Inherits GTA.Script

    ''' <summary>
    ''' Any non-None key goes to ProcessHotkey first, even when the script is disabled; the suit
    ''' toggle below needs both the enabled and suit-menus flags.
    ''' </summary>
    Private Sub HandleKeyPress(ByVal hkey As Keys)

        Dim suitEnt As GameData.SuitType = Nothing

        If hkey = Keys.None Then Return

        ProcessHotkey(hkey)

        If _isEnabled AndAlso _suitMenusEnabled Then

            ' The suit toggle only fires while Ctrl is held together with the hotkey.
            If THelper._iskeyPressed(Keys.ControlKey) Then

                suitEnt = _suitData.getSuitByHotkey(hkey)

                If Not suitEnt Is Nothing Then

                    ' Entries are matched by reference to the suit object, and each match is
                    ' passed to addThanos in list order.
                    For Each menuItem As ControlSettings.ListItem In _suitsMenu.Data.itens
                        If Not menuItem.obj Is Nothing AndAlso DirectCast(menuItem.obj, ActorStats).suit Is suitEnt Then  'verifica se o thanos desta lista está no suit
                            addThanos(DirectCast(menuItem.obj, ActorStats))
                        End If
                    Next

                End If

            End If

        End If

        If Not _isEnabled Then Return

    End Sub

    ''' <summary>
    ''' Toggles a suit on the player: choosing the ActorStats already worn takes it off, and any
    ''' other one replaces the current suit; the camera is reset before the lock check, so that
    ''' happens even when nothing else does.
    ''' </summary>
    Private Sub addThanos(ByVal thanosEnt As ActorStats)

        THelper.deactivateCam()
        _cameraController.uv = True

        If Not _cameraController.IsLocked() Then

            If _wornSuit Is thanosEnt Then

                'tenta tirar do traje
                Try

                    ' The 100 ms fade-out plus the 200 ms wait hides the detach, and the fade-in
                    ' after the Try runs even when an exception was logged.
                    GTA.Game.FadeScreenOut(100)
                    GTA.Script.Wait(200)

                    _playerEffects.remove(False, False)
                    _wornSuit.suit.Detach(False, False)

                    ' Both fields are cleared together because the put-on path checks each for
                    ' Nothing before removing it.
                    _wornSuit = Nothing
                    _playerEffects = Nothing

                    ' Health is restored to 100 of 200 once the suit is gone.
                    GTA.Game.Player.Character.MaxHealth = 200
                    DirectCast(GTA.Game.Player.Character, GTA.Entity).Health = 100

                    GTA.Script.Wait(1000)

                Catch ex As Exception

                    THelper.logMsg(TokenDecoder.sf & ex.Message, True, True, True, "", 0)

                End Try

                GTA.Game.FadeScreenIn(500)

            Else

                Try

                    Dim modelTraje As GTA.Model = thanosEnt.suit.GetModel(0)

                    modelTraje.Request()

                    Dim erroSuit As Boolean = False

                    ' If the user cancels the prompt, the method returns before any fade, so the
                    ' current suit stays on; if they accept, erroSuit later zeroes handOffsetCoef
                    ' on the new effects.
                    If Not thanosEnt.suit.vk() Then

                        If Not THelper.showMessage(TokenDecoder.SuitPromptStart & thanosEnt.suit.senhasuit & TokenDecoder.SuitPromptEnd, _settingsPath, True, "Ok", True) Then

                            _suitsMenu.LastInputTime = Now

                            Return

                        End If

                        thanosEnt.suit.senhasuit = ""

                        erroSuit = True

                    End If

                    GTA.Game.FadeScreenOut(100)
                    GTA.Script.Wait(200)

                    ' The old effects and suit are removed before _wornSuit is reassigned, so the
                    ' player never carries two suits.
                    If Not _playerEffects Is Nothing Then _playerEffects.remove(False, False)
                    If Not _wornSuit Is Nothing Then _wornSuit.suit.Detach(False, False)

                    _wornSuit = thanosEnt

                    LiftController.PlaceAt(DirectCast(GTA.Game.Player.Character, GTA.Entity).Position)

                    _wornSuit.suit.PutOn(GTA.Game.Player.Character, False, False, False)

                    'TORNA ATIVO A ENT
                    _playerEffects = New Effects(GTA.Game.Player.Character, _wornSuit) 'ativo

                    If erroSuit Then _playerEffects.handOffsetCoef = 0

                    ' The new Effects object takes its damage coefficient from the suit entry and
                    ' its special attack from the currently selected power.
                    _playerEffects.damageCoef = _wornSuit.damageCauseCoef
                    _playerEffects.specialAttack = _selectedPower

                    GTA.Script.Wait(1000)

                    _suitsMenu.LastInputTime = Now

                Catch ex As Exception
                    THelper.logMsg(TokenDecoder.ErrorPrefix & ex.Message, True, True, True, "", 0)
                End Try

                GTA.Game.FadeScreenIn(500)

            End If

        End If

    End Sub

    Private Sub spawnThanos(ByVal tipo As Allegiance, ByRef thanosEnt As ActorStats)

        ' The same password check as addThanos is applied; if the prompt is cancelled, the three
        ' menu timestamps are reset and no behavior is created.
        thanosEnt.suit.GetModel(0).Request()

        Dim behavior As AttackBehavior
        Dim erroSuit As Boolean = False

        If Not thanosEnt.suit.vk() Then

            If Not THelper.showMessage(TokenDecoder.PasswordPromptStart & thanosEnt.suit.senhasuit & TokenDecoder.PasswordPromptMiddle & findWho(tipo) & TokenDecoder.PasswordPromptEnd, _settingsPath, True, "Ok", True) Then
                _alliesMenu.LastInputTime = Now
                _enemiesMenu.LastInputTime = Now
                _killersMenu.LastInputTime = Now
                Return
            End If

            thanosEnt.suit.senhasuit = ""
            erroSuit = True

        End If

        behavior = New AttackBehavior(thanosEnt)

        If erroSuit Then behavior.thanosEnt.handOffsetCoef = 0

        behavior.type = tipo

        ' Only a behavior with _isOk set is started and kept in _spawnedWearers.
        If behavior._isOk Then

            GTA.UI.ShowSubtitle(TokenDecoder.SpawnedPrefix & findWho(behavior.type) & TokenDecoder.SpawnedSuffix)

            ' An ally guards the player as VIP and an enemy targets the player; a killer gets
            ' neither, so its targeting is left to AttackBehavior.
            If tipo = Allegiance.Ally Then
                behavior.setVip(GTA.Game.Player.Character)
                behavior.thanosEnt.bAlly = True
            ElseIf tipo = Allegiance.enemy Then
                behavior.setPrimaryTarget(GTA.Game.Player.Character)
            End If

            behavior.startUp()
            _spawnedWearers.Add(behavior)

        Else

            THelper.showMessage(TokenDecoder.FailedPrefix & findWho(behavior.type) & TokenDecoder.FailedMiddle & thanosEnt.suit.senhasuit & ")", _settingsPath, False, "Ok", True)

        End If

        ' All three menus are stamped on both the success and failure paths.
        _alliesMenu.LastInputTime = Now
        _enemiesMenu.LastInputTime = Now
        _killersMenu.LastInputTime = Now

    End Sub

    ''' <summary>
    ''' Maps an allegiance to the label used in prompts and subtitles, and returns an empty string
    ''' for any other value.
    ''' </summary>
    Private Function findWho(ByVal e As Allegiance) As String
        If e = Allegiance.Ally Then
            Return TokenDecoder.AllyLabel
        ElseIf e = Allegiance.enemy Then
            Return TokenDecoder.EnemyLabel
        ElseIf e = Allegiance.killer Then
            Return TokenDecoder.KillerLabel
        End If
        Return ""
    End Function

End Class
