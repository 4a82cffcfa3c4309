' Handles the script's on/off toggle, key-press forwarding, a list of lamp pole model hashes, a
' red-sky time-cycle effect and cycling through special attacks. StartRedSky only arms the effect.
' Each later RedSkyEffect call advances it by one step, and NormalSkyEffect ends it and clears the
' time cycle. The enabled flag and the selected power are written to the settings file as soon as
' they change, so the stored values follow the in-memory state.
Imports System.Media
Imports System.Windows
Imports System.Windows.Forms
Imports GTA.Math
Imports NAudio.Wave
Imports GTA
Imports GTA.Native
Imports System.Drawing
Imports System.Reflection.Emit

Partial Public Class PortalScript
    Inherits Script

#Region "Methods"

    Private Sub ToggleEnabled()
        ' Flips the flag and saves the new value right away, so the file matches memory after each
        ' toggle.
        _isEnabled = Not _isEnabled
        _settingsIni.WriteBool(TokenDecoder.SettingsSection, TokenDecoder.EnabledKey, _isEnabled)
    End Sub

    Private Sub ScriptKeyDown(sender As Object, e As KeyEventArgs)
        ' Hotkeys get the key only when that object exists, but HandleKeyPress runs for every key
        ' either way.
        If _hotkeys IsNot Nothing Then _hotkeys.keyDown(e.KeyCode)
        HandleKeyPress(e.KeyCode)
    End Sub

    Private Sub FillLampPoleHashes()
        ' Only adds to _lampPoleHashes and never clears it, so each extra call adds the same
        ' hashes again.
        _lampPoleHashes.Add(-1063472968)
        _lampPoleHashes.Add(589548997)
        _lampPoleHashes.Add(862871082)
        _lampPoleHashes.Add(431612653)
        _lampPoleHashes.Add(1043035044)
        _lampPoleHashes.Add(-655644382)
        _lampPoleHashes.Add(1021745343)
        _lampPoleHashes.Add(1821241621)
        _lampPoleHashes.Add(267702115)
        _lampPoleHashes.Add(-1114695146)
        _lampPoleHashes.Add(681787797)
        _lampPoleHashes.Add(729253480)
        _lampPoleHashes.Add(1380570124)
        _lampPoleHashes.Add(-805588751)
        _lampPoleHashes.Add(-614573584)
        _lampPoleHashes.Add(-365135956)
        _lampPoleHashes.Add(-897497569)
        _lampPoleHashes.Add(-591697261)
        _lampPoleHashes.Add(-507269705)
        _lampPoleHashes.Add(1327054116)
        _lampPoleHashes.Add(2135655372)
        _lampPoleHashes.Add(-6978462)
        _lampPoleHashes.Add(299608302)
        _lampPoleHashes.Add(-1059778192)
        _lampPoleHashes.Add(-1572767351)
        _lampPoleHashes.Add(1393636838)
        _lampPoleHashes.Add(-1401479836)
        _lampPoleHashes.Add(-994110897)
    End Sub

#Region "Clouds"

    ''' <summary>
    ''' _redSkyState drives the effect: 0 idle, 1 start at full strength, 2 ramp up by 0.05 per call
    ''' until above 1.0, 3 fade out.
    ''' </summary>
    Private Sub RedSkyEffect()
        ' State 0 does nothing, so calling this while idle costs nothing.
        If _redSkyState > 0 Then
            If _redSkyState = 1 Then
                Dim timecycleName As String
                timecycleName = TokenDecoder.RedSkyTimecycleA
                _redSkyPeak = 1.0
                timecycleName = TokenDecoder.RedSkyTimecycleB
                _redSkyStrength = _redSkyPeak
                ' The time cycle is applied at _redSkyStrength 1.0, then the state jumps to
                ' fade-out, skipping the ramp of state 2.
                THelper.changeTimeCycle(timecycleName, _redSkyStrength)
                _redSkyState = 3
            ElseIf _redSkyState = 2 Then
                ' The ramp builds on whatever strength is left from before, and it switches to
                ' fade-out on the first call that pushes the strength above 1.0.
                _redSkyStrength += 0.05
                THelper.setTimeCycleForce(_redSkyStrength)
                If _redSkyStrength > 1.0 Then
                    _redSkyState = 3
                End If
            ElseIf _redSkyState = 3 Then
                ' Fade-out step is 0.015 times _redSkyPeak; with _redSkyPeak at 1.0 a full strength of 1.0
                ' reaches zero after about 67 calls.
                _redSkyStrength -= 0.015 * (_redSkyPeak / 1.0)

                ' A strength at or below zero is never forced. That step calls NormalSkyEffect
                ' instead, which returns the state to 0 and clears the time cycle.
                If _redSkyStrength > 0.0 Then
                    THelper.setTimeCycleForce(_redSkyStrength)
                Else
                    NormalSkyEffect()
                End If
            End If
        End If
    End Sub

    Private Sub NormalSkyEffect()
        ' The guard means the time cycle is cleared only while an effect is active. A second call
        ' in a row changes nothing.
        If _redSkyState > 0 Then
            _redSkyState = 0
            THelper.clearTimeCycle()
        End If
    End Sub

    Private Sub StartRedSky()
        ' A request while an effect is running is ignored, so a fade in progress is never
        ' restarted.
        If _redSkyState = 0 Then _redSkyState = 1
    End Sub

#End Region

#Region "Special Attacks"

    Private Function GetSpecialAttackName() As String
        ' Any value outside the nine listed attack types falls through to NameUnknown.
        If _playerEffects.specialAttack = SpecialAttackType.glove_shoot Then
            Return TokenDecoder.NameGloveShoot
        ElseIf _playerEffects.specialAttack = SpecialAttackType.meteor_rain Then
            Return TokenDecoder.NameMeteorRain
        ElseIf _playerEffects.specialAttack = SpecialAttackType.steal_soul Then
            Return TokenDecoder.NameStealSoul
        ElseIf _playerEffects.specialAttack = SpecialAttackType.turn_into_stone Then
            Return TokenDecoder.NameTurnIntoStone
        ElseIf _playerEffects.specialAttack = SpecialAttackType.turn_into_water Then
            Return TokenDecoder.NameTurnIntoWater
        ElseIf _playerEffects.specialAttack = SpecialAttackType.turn_into_animal Then
            Return TokenDecoder.NameTurnIntoAnimal
        ElseIf _playerEffects.specialAttack = SpecialAttackType.black_hole Then
            Return TokenDecoder.NameBlackHole
        ElseIf _playerEffects.specialAttack = SpecialAttackType.teleport_car_crash Then
            Return TokenDecoder.NameTeleportCarCrash
        ElseIf _playerEffects.specialAttack = SpecialAttackType.mass_kill Then
            Return TokenDecoder.NameMassKill
        Else
            Return TokenDecoder.NameUnknown
        End If
    End Function

    Private Sub NextSpecialAttack()
        _playerEffects.specialAttack += 1
        ' Going past _lastPower wraps back to _firstPower, and this happens before the subtitle
        ' so it never names an out-of-range power.
        If _playerEffects.specialAttack > _lastPower Then _playerEffects.specialAttack = _firstPower
        GTA.UI.ShowSubtitle(TokenDecoder.PowerPrefix & GetSpecialAttackName())
        ' The selection is copied to the HUD value and saved as its integer value, so the stored
        ' power matches the one just shown.
        _selectedPower = _playerEffects.specialAttack
        THelper.HUD_selectedPower = CInt(_selectedPower)
        _settingsIni.WriteRawValue(TokenDecoder.PowerSection, TokenDecoder.PowerKey, CStr(CInt(_selectedPower)))
    End Sub

#End Region

#End Region
End Class
