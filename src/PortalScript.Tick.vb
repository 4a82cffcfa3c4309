' Runs the script's per-frame work. OnTick waits for Initialize, spots respawns, updates menus and
' hotkeys, then ends early if the script is disabled or the camera controller claims the frame.
' Otherwise it aims, targets and draws the reticle for the player's effects, then updates every
' effect and spawned wearer. DrawAimReticle sets TargetPosition; OnTick reads it through
' GetAimDirection2 before the reticle runs, so the attack direction uses the previous frame's aim.
Imports GTA
Imports GTA.Math
Imports System.Drawing
Imports System.Windows.Forms

Partial Public Class PortalScript
    Inherits Script

    ''' <summary>
    ''' Shared by all instances. Above zero, the reticle ray ignores the aim distance and height
    ''' scale and points straight ahead.
    ''' </summary>
    Private Shared _aimLockCount As Integer

    Private Sub OnTick(ByVal sender As Object, ByVal e As EventArgs)
        If Not Initialize() Then Exit Sub

        RedSkyEffect()
        Dim bDead As Boolean = Game.Player.Character.IsDead
        ' Respawn is the change from dead to alive against the previous tick's value, stored
        ' below, so this runs once per respawn.
        If Not bDead AndAlso _wasDead Then
            OnPlayerRespawned(True)
            ReleaseKillers(True)
        End If
        _wasDead = bDead

        _derailTrain.derailedTrainsTick()
        UpdateMeleeSystem()
        _hotkeys.tick(_playerEffects IsNot Nothing)
        CheckRefresh()

        _usingController = THelper.usingController()
        ' The controller's show-menu button releases the menus; otherwise its select button goes
        ' through the same handler as the keyboard's Return key.
        If _usingController Then
            If THelper.control_showMenuPressed() Then
                ReleaseMenus()
            ElseIf THelper.control_selectMenuItemPressed() Then
                HandleKeyPress(Keys.Return)
            End If
        End If

        MainMenu.Update()
        SettingsMenu.Update()
        If _suitMenusEnabled Then _suitsMenu.Update()
        _alliesMenu.Update()
        _enemiesMenu.Update()
        _killersMenu.Update()

        _cameraController.EffectsActive = HasWorldEffects()
        ' Menus above keep updating even when the script is disabled or the camera controller
        ' takes the frame.
        If Not _isEnabled OrElse _cameraController.Process(False, False, False) Then
            Return
        End If

        If Not THelper.isButtonPressed(THelper.controls.INPUT_AIM) Then THelper.update3DSoundPos()
        THelper.helper_tick()
        THelper.avoidRagdollTick()

        ' Wraps to 0 once above 1000. With a step of 1 the counter passes 300, 600, 900 and 0 each
        ' cycle, which drives the check further down.
        _frameCounter += _frameStep
        If _frameCounter > 1000 Then _frameCounter = 0

        ' One-shot: the pending flag is cleared, so the check reruns only if something sets it
        ' again.
        If _allEffects.Count > 0 AndAlso _propFxCheckPending Then
            _propFxCheckPending = False
            THelper.checkPTFXPropAux()
        End If

        Dim meleeSpeed As Double = 1.0
        ' With time frozen, melee attacks run at 2.1 times the normal rate.
        If _playerEffects IsNot Nothing AndAlso _playerEffects.timeFrozen() Then meleeSpeed = 2.1
        THelper.meleeAttacksTick(meleeSpeed)

        If _playerEffects IsNot Nothing Then
            UpdatePlacementMode()
            ' Looking behind zeroes the attack position but keeps the last attack direction.
            If Not THelper.getLookingBehind(200) Then
                _playerEffects.attackDir = GetAimDirection2()
                _playerEffects.attackPos = TargetPosition
            Else
                _playerEffects.attackPos = Vector3.Zero
            End If
            ' Placement mode skips aiming and targeting, so TargetPosition keeps its last value.
            If Not _inPlacementMode Then
                UpdateAimCamera()
                ProcessPlayerInput()
                AcquireTarget()
                DrawAimReticle()
            End If
            If _playerEffects.bTeleported Then
                _playerEffects.bTeleported = False
                StartRedSky()
            End If
            ' Raises only a wanted level of exactly 1, and only on frames where the counter is a
            ' multiple of 300.
            If _frameCounter Mod 300 = 0 Then
                If Game.Player.WantedLevel = 1 Then Game.Player.WantedLevel = 2
            End If
        End If

        ' Runs backwards; a failing effect is logged and told to remove itself, passing whether it
        ' is not the player's.
        For i As Integer = _allEffects.Count - 1 To 0 Step -1
            Try
                _allEffects(i).UpdateFrame()
            Catch ex As Exception
                THelper.logMsg(TokenDecoder.EffectErrorPrefix & ex.Message & TokenDecoder.EffectStackSeparator & ex.StackTrace, True, True, True, "", 0)
                _allEffects(i).remove(Not _allEffects(i).bPlayer, False)
            End Try
        Next

        ' Runs backwards so RemoveAt on a failing wearer leaves the unvisited lower indices in
        ' place.
        For j As Integer = _spawnedWearers.Count - 1 To 0 Step -1
            Try
                _spawnedWearers(j).RunBehaviour()
            Catch ex As Exception
                THelper.logMsg(TokenDecoder.AttackErrorPrefix & ex.Message & TokenDecoder.AttackStackSeparator & ex.StackTrace, True, True, True, "", 0)
                _spawnedWearers(j).remove(False)
                _spawnedWearers.RemoveAt(j)
            End Try
        Next
    End Sub

    ''' <summary>
    ''' The melee step of each tick, before the hotkeys. Nothing in the code shows work for it
    ''' beyond THelper.meleeAttacksTick, which OnTick calls further down.
    ''' </summary>
    Private Sub UpdateMeleeSystem()
    End Sub

    ''' <summary>
    ''' Runs once when the player is alive again after dying, before the killers are released.
    ''' Nothing in the code shows more work for it: allies and enemies stay.
    ''' </summary>
    Private Sub OnPlayerRespawned(ByVal bRespawned As Boolean)
    End Sub

    ''' <summary>
    ''' Runs before the reticle colour and lock texture are chosen. Nothing in the code shows what
    ''' it sets: _showLockMark and _aimLockCount keep their values.
    ''' </summary>
    Private Sub PrepareReticle()
    End Sub

    Private Sub DrawAimReticle()
        Dim emptyVector As Vector2
        ' A horizontal direction 90 degrees off the camera heading, used to shift the unlocked aim
        ' point sideways.
        Dim rightDir As Vector3 = THelper.HeadingToDirection(THelper.directionToHeading(THelper.getPlayerCamDir()) - 90.0)
        Dim camDir As Vector3 = THelper.getPlayerCamDir()
        Dim camPos As Vector3 = THelper.getPlayerCamPos()
        Dim endPos As Vector3

        If _aimLockCount > 0 Then
            endPos = camPos + camDir * 100.0F + Vector3.WorldUp * 5.0F
        Else
            ' E.g. aim distance 0 and height scale 1 give a point 100 ahead and 15 up.
            endPos = camPos + camDir * 100.0F + rightDir * 10.0F * CSng(_aimDistance) + Vector3.WorldUp * 15.0F * CSng(_aimHeightScale)
        End If

        Dim hit As RaycastResult = World.Raycast(camPos, endPos, IntersectOptions.Everything, _playerEffects.user)
        ' A 0.2 capsule catches thin objects the plain ray misses; both rays skip the user.
        If Not hit.DitHitAnything Then hit = World.RaycastCapsule(camPos, endPos, 0.2F, IntersectOptions.Everything, _playerEffects.user)
        ' On a hit the target sits one camDir past the hit point; on a miss it stays at the far
        ' end point.
        If hit.DitHitAnything Then endPos = hit.HitCoords + camDir
        TargetPosition = endPos
        ' The aimed surface for the portal key and the black hole: where the aim meets it (zero when
        ' it meets nothing), its normal, and whether it is a wall (a normal less than half upright).
        _playerEffects.targetedGroundPos = If(hit.DitHitAnything, hit.HitCoords, Vector3.Zero)
        _playerEffects.targetedGroundDir = hit.SurfaceNormal
        _playerEffects.targetedGround_isWall = System.Math.Abs(hit.SurfaceNormal.Z) < 0.5

        If Not THelper.getLookingBehind(200) Then
            Dim size As New Vector2(0.0266F, 0.0449F)
            ' A negative half-size offset centres the texture on the projected point; the lock
            ' mark uses half of both, so it is centred too.
            Dim offset As Vector2 = size * -0.5F
            PrepareReticle()
            If THelper.Exists(_playerEffects.currentTarget) Then
                ' The lock mark shows only when no target exists.
                _reticleColor = Color.Red
            ElseIf _showLockMark Then
                THelper.drawTextureAux(_resourcesPath & TokenDecoder.ReticleLockTexture, THelper.Convert3dTo2d(TargetPosition) + offset * 0.5F, size * 0.5F, 0.0, Color.Yellow, 100, 0, 0, 1.0, emptyVector)
            End If
            Dim drawColor As Color = _reticleColor
            Dim defaultColor As Color = Color.FromArgb(255, 150, 150, 255)
            ' The colour is reset after being read, so red lasts one frame unless set again.
            If _reticleColor <> defaultColor Then _reticleColor = defaultColor
            THelper.drawTextureAux(_resourcesPath & TokenDecoder.ReticleTexture, THelper.Convert3dTo2d(TargetPosition) + offset, size, 0.0, drawColor, 100, 1, 1, 1.0, emptyVector)
            If THelper.Exists(_playerEffects.currentTarget) Then THelper.drawTargetIndicatorV2(_playerEffects.currentTarget, 1.0, MarkerType.UpsideDownCone, 200S, 0S, 0S, 150S)
        End If
    End Sub

    Private Function GetAimDirection2() As Vector3
        ' TargetPosition is from the last DrawAimReticle call, so when OnTick calls this it points
        ' at the previous frame's aim.
        Return Vector3.Normalize(TargetPosition - THelper.getPlayerCamPos())
    End Function
End Class
