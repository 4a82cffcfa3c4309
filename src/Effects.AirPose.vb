' Drives the user's grab-hold pose each tick. While the user is free and an entity can be grabbed,
' it adjusts an air-thrust value from up/down input during jumps or falls. It then keeps a base
' animation and an upper-body overlay playing, or runs a fall-and-land sequence after
' WasAnimBlocked is set, and records the peak vertical speed. Small helpers stop the hold
' animations, spawn an energy explosion and create a grab prop on demand. The nested TPortal holds
' a portal's endpoints, effect lists and timers, and its tick runs the open effects, teleporting,
' timed removal and removeRoutine in that order.
Imports GTA
Imports GTA.Math

Partial Public Class PortalScript
    Inherits Script

    Partial Public Class Effects

        ''' <summary>
        ''' Nothing here survives between calls except fields: _airThrust, _peakVerticalSpeed, the
        ''' two turn timestamps and WasAnimBlocked carry state from one tick to the next.
        ''' </summary>
        Private Sub HandleGrabInput()
            Dim localVel As Vector3
            Dim vertSpeed As Double
            Dim bDecay As Boolean
            Dim animName, overlayAnim, animDict, overlayDict As String
            Dim animSpeed, startPhase, overlayPhase, mouseX As Double

            ' All grab handling runs only while IsUserFree is true. If no entity can be
            ' grabbed, only liftThrown.lastActionTime is refreshed and the animation state is left
            ' alone.
            If IsUserFree(False, False, False, False) Then
                If Not canGrabEnt() Then
                    liftThrown.lastActionTime = Now
                Else
                    ' During an attack it returns early, so air thrust, animations and peak speed
                    ' are left untouched for that tick.
                    If attackInProgress() Then Return

                    ' Thrust changes only while jumping or falling with bPlayer set; on the ground
                    ' it is reset to zero in the Else branch.
                    If (bJumping OrElse falling()) AndAlso bPlayer Then
                        bDecay = True

                        If THelper.isButtonPressed(THelper.controls.INPUT_MOVE_UP_ONLY) Then
                            bDecay = False
                            ' The check runs before adding, so the value can end up to one step
                            ' above 1, for example 0.95 becomes 1.05.
                            If _airThrust < 1 Then _airThrust += 0.1
                        ElseIf THelper.isButtonPressed(THelper.controls.INPUT_MOVE_DOWN_ONLY) Then
                            bDecay = False
                            ' Down input moves thrust toward -1 ten times slower than up input.
                            ' Moving forward also scales jumpBaseVel by 0.98 each tick, for
                            ' example 10 to 9.8 to 9.604.
                            If _airThrust > -1 Then _airThrust -= 0.01
                            If THelper.isEntMovingFwd(user, localVel) Then jumpBaseVel *= 0.98F
                        End If

                        If _airThrust <> 0 Then
                            ' With no up or down input, thrust decays by 1% per tick and snaps to
                            ' 0 below 0.1 in size. From 0.5 that takes about 160 ticks.
                            If bDecay Then
                                _airThrust *= 0.99
                                If System.Math.Abs(_airThrust) < 0.1 Then _airThrust = 0
                            End If
                        End If
                    Else
                        _airThrust = 0
                    End If

                    ' WasAnimBlocked chooses between the normal hold pose and the fall/land branch
                    ' further down.
                    If Not WasAnimBlocked Then
                        animDict = TokenDecoder.GrabIdleDict
                        animName = TokenDecoder.GrabIdleAnim
                        ' At speed 0.05 from phase 0.899, the base animation creeps slowly near
                        ' its end instead of playing through.
                        animSpeed = 0.05
                        startPhase = 0.899
                        overlayDict = TokenDecoder.GrabOverlayDict
                        overlayAnim = TokenDecoder.GrabOverlayAnim
                        overlayPhase = 0.104

                        ' Upright mode swaps in a different animation at speed 0.5 from phase 0
                        ' and may replace it with a turn animation.
                        If KeepUpright Then
                            animName = TokenDecoder.UprightAnim
                            animDict = TokenDecoder.UprightDict
                            animSpeed = 0.5
                            startPhase = 0
                            mouseX = THelper.getMouseChange_X(False)

                            ' Mouse movement beyond 10 units starts a turn, and the timestamp
                            ' keeps that turn selected for 200 ms after the mouse stops, so short
                            ' pauses do not drop back to the upright animation. Right is tested
                            ' first, so it wins when both timestamps are recent.
                            If mouseX > 10 OrElse Now.Subtract(_lastTurnRightTime).TotalMilliseconds < 200 Then
                                If mouseX > 10 Then _lastTurnRightTime = Now
                                animName = TokenDecoder.TurnRightAnim
                            ElseIf mouseX < -10 OrElse Now.Subtract(_lastTurnLeftTime).TotalMilliseconds < 200 Then
                                If mouseX < -10 Then _lastTurnLeftTime = Now
                                animName = TokenDecoder.TurnLeftAnim
                            End If

                            ' Upright mode stops the overlay and clears overlayDict, so the overlay block
                            ' below is skipped.
                            Call THelper.anim_stopPedAnim(user, TokenDecoder.OverlayStopDict, TokenDecoder.OverlayStopAnim, 2)
                            overlayDict = ""
                            ' In upright mode the user is turned to face attackDir on every tick.
                            user.Heading = CSng(THelper.directionToHeading(attackDir))
                        End If

                        ' A fresh start uses startPhase and the repeat flag. The speed is only set
                        ' on later ticks, once the animation reports as playing.
                        If Not THelper.anim_isPlayingPedAnim(user, animDict, animName, 1) Then
                            ' _peakVerticalSpeed restarts from 0 whenever the base animation is
                            ' restarted.
                            _peakVerticalSpeed = 0
                            Call THelper.anim_playPedAnim(user, animDict, animName, 8, THelper.animFlags.repeat, False, 1, startPhase, True)
                        Else
                            ' With the values set above (0.05 or 0.5), this reapplies the speed on
                            ' every tick.
                            If animSpeed <> 1 Then Call THelper.anim_setAnimSpeed(user, animDict, animName, animSpeed)

                            If overlayDict <> "" Then
                                If Not THelper.anim_isPlayingPedAnim(user, overlayDict, overlayAnim, 1) Then
                                    Call THelper.anim_playPedAnim(user, overlayDict, overlayAnim, 8, THelper.animFlags.repeat Or THelper.animFlags.upperBody Or THelper.animFlags.secondary, False, 1, 0, True)
                                Else
                                    ' overlayPhase is 0.104 in this method, so the overlay is
                                    ' slowed and held at that phase.
                                    If overlayPhase >= 0 Then
                                        Call THelper.anim_setAnimSpeed(user, overlayDict, overlayAnim, 0.25)
                                        ' Setting the time every tick holds the overlay at phase overlayPhase
                                        ' instead of letting it loop.
                                        Call THelper.anim_setAnimTime(user, overlayDict, overlayAnim, overlayPhase)
                                    Else
                                        Call THelper.anim_setAnimSpeed(user, overlayDict, overlayAnim, 1)
                                    End If
                                End If
                            End If
                        End If
                    Else
                        ' Recovery runs in three steps. If the fall animation is not playing, the
                        ' air-flagged fall animation is started. Once it plays, WasAnimBlocked is
                        ' cleared as soon as the land animation is no longer reported as playing.
                        ' Until then, the land animation is sped to 1.1.
                        If Not THelper.anim_isPlayingPedAnim(user, TokenDecoder.FallDict, TokenDecoder.FallAnim, 1) Then
                            Call THelper.anim_playPedAnim(user, TokenDecoder.FallPlayDict, TokenDecoder.FallPlayAnim, 8, THelper.animFlags.unk2_air, False, 1, 0, True)
                        ElseIf Not THelper.anim_isPlayingPedAnim(user, TokenDecoder.LandDict, TokenDecoder.LandAnim, 0.2) Then
                            WasAnimBlocked = False
                        Else
                            Call THelper.anim_setAnimSpeed(user, TokenDecoder.LandSpeedDict, TokenDecoder.LandSpeedAnim, 1.1)
                        End If
                    End If

                    ' Only upward speed raises the peak. For example, Z velocities of 3.2 then 2.5
                    ' leave the peak at 3.2 until the base animation restarts.
                    vertSpeed = user.Velocity.Z
                    If vertSpeed > _peakVerticalSpeed Then _peakVerticalSpeed = vertSpeed
                End If
            End If
        End Sub

        ''' <summary>
        ''' Stops the hold, push and release animations, passing the same value 2 used when the
        ''' overlay is stopped in upright mode.
        ''' </summary>
        Private Sub StopAnims()
            Call THelper.anim_stopPedAnim(user, TokenDecoder.HoldDict, TokenDecoder.HoldAnim, 2)
            Call THelper.anim_stopPedAnim(user, TokenDecoder.PushDict, TokenDecoder.PushAnim, 2)
            Call THelper.anim_stopPedAnim(user, TokenDecoder.ReleaseDict, TokenDecoder.ReleaseAnim, 2)
        End Sub

        ''' <summary>
        ''' The explosion gets this Effects instance, a fixed pushForce of 0.75, and the caller's
        ''' force and colour for its effect.
        ''' </summary>
        Private Sub SpawnExplosion(pos As Vector3, force As Double, fxColor As System.Drawing.Color)
            Dim explosion As New TEnergyExplosion(pos, Me, fxColor)
            explosion.pushForce = 0.75
            explosion.fxforce = force
            explosion.fxColor = fxColor
        End Sub

        ''' <summary>
        ''' Reuses _grabProp when it exists. Otherwise it requests the model, creates the prop at
        ''' getCreationPos(15, 15, True) and yields one frame. The result reports whether the prop
        ''' exists afterwards, so callers see False if creation failed.
        ''' </summary>
        Private Function EnsureGrabProp() As Boolean
            If Not THelper.Exists(_grabProp) Then
                Dim modelID As New Model(TokenDecoder.GrabPropModel)
                modelID.Request()

                _grabProp = World.CreateProp(modelID, _
                        THelper.getCreationPos(15, 15, True), False, False)
                Script.Wait(0)
            End If

            Return THelper.Exists(_grabProp)
        End Function

        Partial Public Class TPortal
            Private _portalElements As List(Of ptfxWithSize)
            Public iniPos As Vector3
            Private _originDirection As Vector3
            Public destPos As Vector3
            Private _exitDirection As Vector3
            ''' <summary>
            ''' 0 means the open effect has not been requested; startOpenFX moves it to 1 and
            ''' openFxRoutine works from there.
            ''' </summary>
            Private _openFxState As Byte
            Private _openFxTimer As DateTime
            Private _script As Effects
            Private _trackedEntities As List(Of Entity)
            Private _isOpened As Boolean
            Public bDetectGroundPos As Boolean
            Private _isTeleporting As Boolean
            Private _teleportedEntity As Entity
            Public bInstantMode As Boolean
            'open effect support vars
            Private _openProgress As Double
            Private _fadingElements As List(Of ptfxWithSize)
            Public targetedEnt As Entity
            Private _closeProgress As Double
            Public bAttackMode As Boolean
            ''' <summary>
            ''' Lifetime in milliseconds, counted from timerToDelete; zero or less keeps the portal
            ''' until it is removed some other way.
            ''' </summary>
            Public timeToDelete% 'if setted to > 0 > delete on specific time
            Public timerToDelete As DateTime
            Private _lastGroundCheck As DateTime
            Private _openFxStarted As Boolean
            Public bRemoved As Boolean
            Private _damageState As Byte
            Private _sizeCoef As Double

            ''' <summary>
            ''' A portal from pIniPos to pDestPos: pDestDir is the way out at the destination, pFacing
            ''' the way the start faces, and pSizeCoef scales its effects. Its effects start with
            ''' startOpenFX; timeToDelete, when set, counts from here.
            ''' </summary>
            Public Sub New(pIniPos As Vector3, pDestPos As Vector3, pDestDir As Vector3, pFacing As Vector3, pScript As Effects, pSizeCoef As Double)
                iniPos = pIniPos
                destPos = pDestPos
                _exitDirection = pDestDir
                _originDirection = pFacing
                _script = pScript
                _sizeCoef = pSizeCoef
                ' Close progress starts at 1.
                _closeProgress = 1
                _portalElements = New List(Of ptfxWithSize)
                _fadingElements = New List(Of ptfxWithSize)
                _trackedEntities = New List(Of Entity)
                ' The lifetime clock starts at construction. Setting timerToDelete later pushes
                ' removal back.
                timerToDelete = Now
            End Sub
#Region "custom"
            ''' <summary>
            ''' Order per tick: open effects first, then teleporting while opened and not in attack
            ''' mode, then the lifetime check, and removeRoutine last on every tick.
            ''' </summary>
            Public Sub tick()
                Call openFxRoutine()

                If _isOpened AndAlso Not bAttackMode Then
                    Call TeleportTouchingEntities()
                End If

                If timeToDelete > 0 Then
                    ' For example, with timeToDelete = 5000, remove is called on the first tick
                    ' more than 5 s after timerToDelete.
                    If Now.Subtract(timerToDelete).TotalMilliseconds > timeToDelete Then
                        Call remove()
                    End If
                End If

                Call removeRoutine()
            End Sub

            Public Sub startOpenFX()
                ' Only state 0 is advanced, so repeated calls do not restart an effect already in
                ' progress.
                If _openFxState = 0 Then
                    _openFxState = 1 'start open prtal fx
                End If
            End Sub
#End Region

        End Class

    End Class

End Class
