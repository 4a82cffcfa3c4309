' Runs a per-frame edit mode for adjusting each glove stone's position offset and glow size from
' the keyboard, and removes spawned wearers by allegiance. UpdatePlacementMode acts only while
' _inPlacementMode is set and _playerEffects exists. While active, it keeps one stone selected and
' glowing, holds the player in a fixed pose, applies key input, and redraws the help text. It
' returns True until the cancel control calls ExitPlacementMode, which clears the flag, unfreezes
' the player, restores _savedWantedLevel and calls groundSmashAttack. The three release routines
' share _spawnedWearers and drop matching entries from it.
Imports System.Drawing
Imports System.Windows.Forms
Imports GTA
Imports GTA.Math

Partial Public Class PortalScript
    Inherits Script

    Private Sub ReleaseAllies(ally As Boolean)
        ' Walks the list backward so that RemoveAt does not shift entries still to be visited.
        ' Each matching wearer has remove called, with the flag passed through, before it leaves
        ' the list.
        For i As Integer = _spawnedWearers.Count - 1 To 0 Step -1
            If _spawnedWearers(i).type = Allegiance.Ally Then
                _spawnedWearers(i).remove(ally)
                _spawnedWearers.RemoveAt(i)
            End If
        Next
    End Sub

    Private Sub ReleaseEnemies(enemy As Boolean)
        ' Same backward removal as ReleaseAllies, filtered to enemy wearers.
        For i As Integer = _spawnedWearers.Count - 1 To 0 Step -1
            If _spawnedWearers(i).type = Allegiance.enemy Then
                _spawnedWearers(i).remove(enemy)
                _spawnedWearers.RemoveAt(i)
            End If
        Next
    End Sub

    Private Sub ReleaseKillers(killer As Boolean)
        ' Same backward removal, filtered to killer wearers.
        For i As Integer = _spawnedWearers.Count - 1 To 0 Step -1
            If _spawnedWearers(i).type = Allegiance.killer Then
                _spawnedWearers(i).remove(killer)
                _spawnedWearers.RemoveAt(i)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Runs once per frame and returns True while edit mode stays open. It returns False when not
    ''' placing, when there is no player effects, or after cancel has closed the mode.
    ''' </summary>
    Private Function UpdatePlacementMode() As Boolean
        Dim textColor As Color
        If _inPlacementMode AndAlso _playerEffects IsNot Nothing Then
            ' Selects the first stone on entry, so the stones list must hold at least one entry.
            If _selectedStone Is Nothing Then _selectedStone = _playerEffects.stones(0)

            For Each p As Effects.TGlovePowerFX In _playerEffects.stones
                p.debug()
            Next

            ' Runs on every frame the mode is open, so it follows any stopGlow issued on the
            ' previous frame.
            _selectedStone.StartGlow()

            Dim ped As Ped = GTA.Game.Player.Character

            ' If the pull animation is not playing, it is started at phase 0.138036340475082.
            ' Otherwise it is frozen at speed 0 and set back to that phase, which holds the player
            ' in one still frame.
            If Not THelper.anim_isPlayingPedAnim(ped, TokenDecoder.PowerPullDict, TokenDecoder.PowerPullName, 1.0) Then
                THelper.anim_playPedAnim(ped, TokenDecoder.PowerPullDict2, TokenDecoder.PowerPullName2, 8.0, THelper.animFlags.normal, False, 1.0, 0.138036340475082, True)
            Else
                THelper.anim_setAnimSpeed(ped, TokenDecoder.PowerPullDict3, TokenDecoder.PowerPullName3, 0.0)
                THelper.anim_setAnimTime(ped, TokenDecoder.PowerPullDict4, TokenDecoder.PowerPullName4, 0.138036340475082)
            End If

            Dim c As Double = 1
            ' Vector3 is a structure, so this is a copy taken before any edit; it is compared
            ' after the key handling to detect a move.
            Dim offset As Vector3 = _selectedStone.offset

            ' Shift is checked first, so it wins if both are held. After the 0.75 factor, one
            ' frame moves 0.0075 normally, 0.015 with Shift and 0.00375 with Ctrl.
            If THelper._iskeyPressed(Keys.ShiftKey) Then c = 2 Else If THelper._iskeyPressed(Keys.ControlKey) Then c = 0.5

            c *= 0.75

            ' Each axis has a decrease/increase pair: 4/7 for X, 5/8 for Y, 6/9 for Z. Only one
            ' key of a pair acts per frame, and the decrease key wins if both are held.
            If THelper._iskeyPressed(Keys.NumPad4) Then
                With _selectedStone
                    .offset.X -= 0.01 * c
                End With
            ElseIf THelper._iskeyPressed(Keys.NumPad7) Then
                With _selectedStone
                    .offset.X += 0.01 * c
                End With
            End If

            If THelper._iskeyPressed(Keys.NumPad5) Then
                With _selectedStone
                    .offset.Y -= 0.01 * c
                End With
            ElseIf THelper._iskeyPressed(Keys.NumPad8) Then
                With _selectedStone
                    .offset.Y += 0.01 * c
                End With
            End If

            If THelper._iskeyPressed(Keys.NumPad6) Then
                With _selectedStone
                    .offset.Z -= 0.01 * c
                End With
            ElseIf THelper._iskeyPressed(Keys.NumPad9) Then
                With _selectedStone
                    .offset.Z += 0.01 * c
                End With
            End If

            ' stopGlow is called directly here because the offset comparison below only catches
            ' position changes, not glow size changes.
            If THelper._iskeyPressed(Keys.Add) Then
                With _selectedStone
                    .glowSizeCoef += 0.01 * c
                    _selectedStone.stopGlow()
                End With
            ElseIf THelper._iskeyPressed(Keys.Subtract) Then
                With _selectedStone
                    .glowSizeCoef -= 0.01 * c
                    _selectedStone.stopGlow()
                End With
            End If

            If offset <> _selectedStone.offset Then
                _selectedStone.stopGlow()
            End If

            ' These are reapplied on every frame while editing; ExitPlacementMode undoes the
            ' freeze and the wanted level.
            Game.Player.WantedLevel = 0
            Game.Player.Character.FreezePosition = True
            Game.Player.Character.Heading = 0.0!

            ' Ctrl+S saves the offsets of every stone, not only the selected one. The one-second
            ' Wait pauses the script, so holding the keys does not save again on the very next
            ' frames.
            If THelper._iskeyPressed(Keys.ControlKey) AndAlso THelper._iskeyPressed(Keys.S) Then
                UI.ShowSubtitle(TokenDecoder.SaveMessage, 1000)
                For Each st As Effects.TGlovePowerFX In _playerEffects.stones
                    st.saveOffset()
                Next
                Script.Wait(1000)
            End If

            '--------------------------------------------------------------------------switch
            Dim n As Short = 0

            If THelper.isButtonJustPressed(THelper.controls.INPUT_FRONTEND_LEFT, False) Then
                n = -1
            ElseIf THelper.isButtonJustPressed(THelper.controls.INPUT_FRONTEND_RIGHT, False) Then
                n = 1
            End If

            If n <> 0 Then
                ' Wraps around at both ends. With 3 stones, right from index 2 gives 3, which
                ' becomes 0; left from index 0 gives -1, which becomes 2.
                Dim i As Integer = _playerEffects.stones.IndexOf(_selectedStone) + n

                If i > _playerEffects.stones.Count - 1 Then
                    i = 0
                ElseIf i < 0 Then
                    i = _playerEffects.stones.Count - 1
                End If

                _selectedStone = _playerEffects.stones(i)
            End If

            ' Redrawn each frame in one column at x 0.75, with lines spaced 0.035 apart starting
            ' at y 0.465.
            ControlSettings.DrawText(_selectedStone.name + TokenDecoder.OffsetLabel + _selectedStone.offset.ToString(), 0.75, 0.465, textColor, False, True, 0.3, 0, True)
            ControlSettings.DrawText(_selectedStone.name + TokenDecoder.GlowSizeLabel + CStr(_selectedStone.glowSizeCoef), 0.75, 0.5, textColor, False, True, 0.3, 0, True)
            ControlSettings.DrawText(TokenDecoder.HelpLine1, 0.75, 0.535, textColor, False, True, 0.3, 0, True)
            ControlSettings.DrawText(TokenDecoder.HelpLine2, 0.75, 0.57, textColor, False, True, 0.3, 0, True)
            ControlSettings.DrawText(TokenDecoder.HelpLine3, 0.75, 0.605, textColor, False, True, 0.3, 0, True)
            ControlSettings.DrawText(TokenDecoder.HelpLine4, 0.75, 0.64, textColor, False, True, 0.3, 0, True)
            ControlSettings.DrawText(TokenDecoder.HelpLine5, 0.75, 0.675, textColor, False, True, 0.3, 0, True)
            ControlSettings.DrawText(TokenDecoder.HelpLine6, 0.75, 0.71, textColor, False, True, 0.3, 0, True)
            ControlSettings.DrawText(TokenDecoder.HelpLine7, 0.75, 0.745, textColor, False, True, 0.3, 0, True)
            ControlSettings.DrawText(TokenDecoder.HelpLine8, 0.75, 0.78, textColor, False, True, 0.3, 0, True)

            THelper.deactivateCam()

            If THelper.isButtonJustPressed(THelper.controls.INPUT_RELOAD, False) Then
                ' Reload resets only the selected stone's offset, and stopGlow follows as with the
                ' other edits.
                _selectedStone.setDefaultOffset()
                _selectedStone.stopGlow()
            End If

            ' Cancel is the only path that returns False while the mode is active, and it runs
            ' ExitPlacementMode first.
            If THelper.isButtonJustPressed(THelper.controls.INPUT_FRONTEND_CANCEL, False) Then
                ExitPlacementMode()
                Return False
            Else
                Return True
            End If
        Else
            Return False
        End If

    End Function

    Private Sub ExitPlacementMode()
        _inPlacementMode = False
        ' Clearing tasks ends the held pull animation before the player is unfrozen.
        Game.Player.Character.Task.ClearAllImmediately()
        Game.Player.Character.FreezePosition = False
        ' Wanted level is restored from _savedWantedLevel after being held at 0.
        Game.Player.WantedLevel = _savedWantedLevel
        ' Exit triggers groundSmashAttack, but only when player effects exist.
        If _playerEffects IsNot Nothing Then _playerEffects.groundSmashAttack()
    End Sub
End Class
