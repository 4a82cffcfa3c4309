' Drives a staged lift-and-throw of a held entity through the numbered _liftStatus, moving forward
' as UpdateLiftThrow is called again and again, and adds small entry points for a separate stone
' attack stage. The lift goes from 1 to 4: wait for the lift animation, hold with a slowed
' animation for 250 ms, throw, then optional impact effects before StopLiftAnim resets the status
' to 0. The stages share _liftStageTime, _heldEntity and _slamMode, so each stage relies on values
' the previous one set.
Imports System.Windows.Forms
Imports GTA
Imports GTA.Math
Imports GTA.Native
Imports THelper


Partial Public Class PortalScript
    Inherits Script

    Partial Public Class Effects

        ''' <summary>
        ''' Moves at most one stage forward per call, and status 0 does nothing. liftThrown keeps
        ''' following its target in every active stage.
        ''' </summary>
        Private Sub UpdateLiftThrow()
            If _liftStatus > 0 Then
                liftThrown.FollowTarget()
                If _liftStatus = 1 Then
                    If Not anim_isPlayingPedAnim(user, TokenDecoder.LiftCheckDict, TokenDecoder.LiftCheckName, 1) Then
                        ' Until the check animation is detected, the play call is issued again on
                        ' each call. Once it is detected, the stage advances.
                        anim_playPedAnim(user, TokenDecoder.LiftPlayDict, TokenDecoder.LiftPlayName, 8, animFlags.unk2_air, False, 1, 0.089, True)
                    Else
                        anim_setAnimSpeed(user, TokenDecoder.LiftSpeedDict, TokenDecoder.LiftSpeedName, 0.25)
                        _liftStageTime = Now()
                        _liftStatus = 2
                        ' The direction points back and up from the user: the local offset
                        ' (0,-1,0.8) minus the position, normalized. The held entity gets a small
                        ' push of 5 over the shoulder.
                        Dim f As Vector3 = Vector3.Normalize(user.GetOffsetInWorldCoords(Vector3.RelativeBack + Vector3.RelativeTop * 0.8F) - user.Position)
                        _heldEntity.Velocity = f * 5
                        _heldEntity.ApplyForce(f * 5)
                    End If
                ElseIf _liftStatus = 2 Then
                    Dim elapsed As Double = (Now - _liftStageTime).TotalMilliseconds
                    ' After 250 ms of the slowed hold, the animation speeds up to 1.25 for the
                    ' throw. Before that, the speed is set back to 0.1 on each call.
                    If (elapsed) > 250 Then
                        _liftStatus = 3
                        anim_setAnimSpeed(user, TokenDecoder.ThrowSpeedDict, TokenDecoder.ThrowSpeedName, 1.25)
                        PlayEffortSound(Not _slamMode)
                    Else
                        anim_setAnimSpeed(user, TokenDecoder.HoldSpeedDict, TokenDecoder.HoldSpeedName, 0.1)
                    End If
                ElseIf _liftStatus = 3 Then
                    If Not anim_isPlayingPedAnim(user, TokenDecoder.ThrowCheckDict, TokenDecoder.ThrowCheckName, 0.185) Then
                        _liftStatus = 4
                        ' Detach and Release happen only when not slamming, so a slammed hold stays
                        ' as it is.
                        If Not _slamMode Then
                            _heldEntity.Detach()
                        End If
                        If Not _slamMode Then
                            liftThrown.Release()
                        End If
                        _heldEntity.ResetAlpha() ' because I'm not sure what I did earlier
                        If Not _heldEntity.IsVisible Then
                            _heldEntity.IsVisible = True
                        End If
                        ' The default direction is forward and down from the user. An existing
                        ' _throwTarget replaces it with the vector from the held entity's origin
                        ' to the target, and velocity 50 plus force 80 launch it.
                        Dim f As Vector3 = Vector3.Normalize(user.GetOffsetInWorldCoords(Vector3.RelativeFront + Vector3.RelativeBottom * 0.8F) - user.Position)
                        If Exists(_throwTarget) Then
                            f = Vector3.Normalize(_throwTarget.Position - _heldEntity.GetOffsetInWorldCoords(Vector3.Zero))
                        End If
                        _heldEntity.Velocity = f * 50
                        _heldEntity.ApplyForce(f * 80)
                        ' The timestamp restarts so stage 4 measures its 65 ms impact delay from
                        ' the release.
                        _liftStageTime = Now()
                    End If
                ElseIf _liftStatus = 4 Then
                    If _slamMode Then
                        ' Impact effects wait 65 ms after the throw. Clearing _slamMode makes
                        ' them fire only once.
                        If (Now - _liftStageTime).TotalMilliseconds > 65 Then
                            _slamMode = False
                            ptfx_triggerOnEntity(_heldEntity, TokenDecoder.ImpactFxAsset, TokenDecoder.ImpactFxName, Vector3.Zero, Vector3.Zero, 2, 1)
                            playSoundFromEntity(-1, TokenDecoder.ImpactSoundName, user, TokenDecoder.ImpactSoundSet)
                            applyPedBloogDamage(DirectCast(_heldEntity, Ped), TokenDecoder.ImpactBloodType, 1, 1)
                        End If
                    End If
                    ' Whether or not slamming, stage 4 ends once the finish check fails, and the
                    ' status returns to 0.
                    If Not anim_isPlayingPedAnim(user, TokenDecoder.FinishCheckDict, TokenDecoder.FinishCheckName, 0.361) Then
                        StopLiftAnim()
                    End If
                End If
            End If
        End Sub

        ''' <summary>
        ''' The status guard means a call with no active lift stops no animation.
        ''' </summary>
        Private Sub StopLiftAnim()
            If _liftStatus > 0 Then
                _liftStatus = 0
                anim_stopPedAnim(user, TokenDecoder.StopAnimDict, TokenDecoder.StopAnimName, 2)
            End If
        End Sub

        Public Sub turnEntIntoStone(e As Entity)
            ' A stone attack starts only from stage 0, 2 or 4. Other values leave the stage and
            ' start time untouched, so calls made during an attack are ignored.
            If _stoneAttackStage = 0 OrElse _stoneAttackStage = 2 OrElse _stoneAttackStage = 4 Then
                _stoneAttackStage = 1
                If bJumping Then
                    user.Task.ClearAllImmediately()
                End If
                _stoneStartTime = Now()
            End If
        End Sub

        Public Function turnIntoStoneShoot_inProgress() As Boolean
            ' Any positive stage counts as in progress, including 2 and 4, from which a new attack
            ' may restart.
            Return (_stoneAttackStage > 0)
        End Function


    End Class

End Class
