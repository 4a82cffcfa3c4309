' Runs the particle effects for one portal pair at iniPos and destPos, all attached to a shared
' helper prop at offsets from THelper.ptfxPropAuxGetOffset. Opening is a small state machine in
' _openFxState: state 1 spawns spark bursts at both ends and records the time, state 2 waits, and
' CreateGateEffects then adds the gate effects and sets the state to 0. In instant mode the gates
' also fade in through _fadingElements. Closing, requested by remove, shrinks every element in
' _portalElements and then removes them, but only once opening has reached state 0.
Imports GTA
Imports GTA.Math
Imports GTA.Native


Partial Public Class PortalScript
    Inherits Script

    Partial Public Class Effects

        Partial Public Class TPortal


            ''' <summary>
            ''' Target is ByRef because a train is replaced by the entity that derailTrain returns,
            ''' and the caller receives that replacement.
            ''' </summary>
            Private Sub AttachBriefly(ByRef target As Entity, pPos As Vector3, pRotOffset As Vector3)

                If target.Model.IsTrain Then target = PortalScript._derailTrain.derailTrain(target, _script.user, True)

                ' Attaching to the helper prop at pPos moves the entity there; the
                ' pRotOffset is added to its current rotation.
                target.AttachTo(THelper.ptfxPropAux, 0, THelper.ptfxPropAuxGetOffset(pPos), target.Rotation + pRotOffset)
                ' Yields one frame so the attachment takes effect before Detach, which leaves the
                ' entity at the new position.
                Wait(0)

                target.Detach()


            End Sub


            Private Sub openFxRoutine()

                Dim direction As Vector3
                Dim heading, sizeMultiplier As Double
                Dim angle As Short

                ' Each call advances the opening by at most one stage, so the fade block below
                ' runs on every call regardless of state.
                If _openFxState = 1 Then

                    direction = THelper.RotationToDirection(_script.user.Rotation)
                    ' Zeroing Z keeps the spark ring horizontal when the user's pitch is not
                    ' level.
                    direction.Z = 0
                    sizeMultiplier = 2.5
                    ' Only the starting scale grows: 0.7 × 5 gives 3.5 × coef instead of 1.75 ×
                    ' coef, while the stored final scale stays 0.7 × coef.
                    If bInstantMode Then sizeMultiplier = 5
                    heading = THelper.directionToHeading(direction)

                    ' The loop visits 0, 90, 180, 270 and 360, so it makes five sparks per end,
                    ' and 360 points the same way as 0.
                    For angle = 0 To 360 Step 90

                        ' Each spark sits 0.2 units out from iniPos along heading + angle and 0.35
                        ' × coef above it.
                        _portalElements.Add(New ptfxWithSize(THelper.ptfx_startOnEntity(THelper.ptfxPropAux, TokenDecoder.IniSparkAsset, TokenDecoder.IniSparkName, THelper.ptfxPropAuxGetOffset(iniPos + THelper.HeadingToDirection(heading + angle) * 0.2F + Vector3.WorldUp * 0.35F * CSng(getSizeCoef())), New Vector3(0, 0, 0), 0.7 * sizeMultiplier * getSizeCoef(), 50, False), 0.7 * getSizeCoef()))

                        _portalElements.Add(New ptfxWithSize(THelper.ptfx_startOnEntity(THelper.ptfxPropAux, TokenDecoder.DestSparkAsset, TokenDecoder.DestSparkName, THelper.ptfxPropAuxGetOffset(destPos + THelper.HeadingToDirection(heading + angle) * 0.2F + Vector3.WorldUp * 0.35F * CSng(getSizeCoef())), New Vector3(0, 0, 0), 0.7 * sizeMultiplier * getSizeCoef(), 50, False), 0.7 * getSizeCoef()))

                    Next

                    THelper.addClearFXArea(iniPos + Vector3.WorldUp * 0.35F * CSng(getSizeCoef()))
                    THelper.addClearFXArea(destPos + Vector3.WorldUp * 0.35F * CSng(getSizeCoef()))

                    _openFxTimer = Now
                    _openFxState = 2

                ElseIf _openFxState = 2 Then

                    ' Moves on after more than 1000 ms, or at once in instant mode.
                    ' CreateGateEffects sets the state to 0, so this branch fires only once.
                    If bInstantMode OrElse Now.Subtract(_openFxTimer).TotalMilliseconds > 1000 Then
                        CreateGateEffects()

                    End If

                End If

                If _fadingElements.Count > 0 Then

                    For Each fadingElement In _fadingElements
                        THelper.ptfx_setAlpha(fadingElement.id, _openProgress)
                    Next

                    ' Alpha rises by 0.001 per call. From the 0.1 set in instant mode it needs
                    ' about 900 calls to reach 1. The effects stay in _portalElements after the
                    ' list is cleared.
                    If _openProgress < 1 Then
                        _openProgress = _openProgress + 0.001
                    Else
                        _fadingElements.Clear()
                    End If

                End If

            End Sub


            Private Sub CreateGateEffects()

                ' Resetting the state first makes later calls do nothing, which lets removeRoutine
                ' start shrinking.
                If _openFxState > 0 Then

                    _openFxState = 0

                    _portalElements.Add(New ptfxWithSize(THelper.ptfx_startOnEntity(THelper.ptfxPropAux, TokenDecoder.IniGateAsset, TokenDecoder.IniGateName, THelper.ptfxPropAuxGetOffset(iniPos + Vector3.WorldUp * 0.25F * CSng(getSizeCoef())), New Vector3(90, 0, 0), 0.7 * getSizeCoef(), 10, False), 0.7 * getSizeCoef()))
                    THelper.ptfx_setColorValues(_portalElements(_portalElements.Count - 1).id, 0, 0, 0)
                    ' Gates start at 0.7 × coef and are then shrunk to 0.1 × coef with zero color
                    ' values.
                    THelper.ptfx_setScale(_portalElements(_portalElements.Count - 1).id, 0.1 * getSizeCoef())

                    _portalElements.Add(New ptfxWithSize(THelper.ptfx_startOnEntity(THelper.ptfxPropAux, TokenDecoder.DestGateAsset, TokenDecoder.DestGateName, THelper.ptfxPropAuxGetOffset(destPos + Vector3.WorldUp * 0.25F * CSng(getSizeCoef())), New Vector3(90, 0, 0), 0.7 * getSizeCoef(), 10, False), 0.7 * getSizeCoef()))
                    THelper.ptfx_setColorValues(_portalElements(_portalElements.Count - 1).id, 0, 0, 0)
                    THelper.ptfx_setScale(_portalElements(_portalElements.Count - 1).id, 0.1 * getSizeCoef())

                    THelper.addClearFXArea(iniPos + Vector3.WorldUp * 0.25F * CSng(getSizeCoef()))
                    THelper.addClearFXArea(destPos + Vector3.WorldUp * 0.25F * CSng(getSizeCoef()))

                    If bInstantMode Then

                        ' The two entries just added are the destination and initial gates.
                        _fadingElements.Add(_portalElements(_portalElements.Count - 1))
                        _fadingElements.Add(_portalElements(_portalElements.Count - 2))
                        _openProgress = 0.1

                        For Each fadingElement In _fadingElements
                            THelper.ptfx_setAlpha(fadingElement.id, _openProgress)
                        Next

                    End If

                End If

            End Sub


            Public Function getSizeCoef() As Double
                ' For example, a scale of 2 and a _sizeCoef of 0.5 give 1.
                Return PortalScript._portalSizeScale * _sizeCoef
            End Function

            Public Sub remove()
                ' Only starts closing when it is idle, so repeated calls do not restart it.
                If _closingStage = 0 Then
                    _closingStage = 1
                End If

            End Sub

            Private Sub removeRoutine()

                If _closingStage > 0 Then

                    If _openFxState <= 0 Then

                        For Each element In _portalElements

                            ' Scale is 0.7 × coef × _closeProgress. If _closeProgress starts at 1,
                            ' it drops 0.02 per call and passes below 0.1 after about 46 calls.
                            THelper.ptfx_setScale(element.id, 0.7 * getSizeCoef * _closeProgress)


                        Next


                        _closeProgress = _closeProgress - 0.02

                        If _closeProgress < 0.1 Then

                            _closingStage = 0
                            ' Marks the portal removed only after the shrink has finished, then
                            ' ends each effect and empties the list.
                            bRemoved = True

                            For Each element In _portalElements
                                element.finish()
                            Next
                            _portalElements.Clear()

                        End If



                    End If


                End If


            End Sub


            Partial Private Class ptfxWithSize

                ''' <summary>
                ''' Particle handle passed to every THelper ptfx call.
                ''' </summary>
                Public id As Integer
                Private intensity As Double
                ''' <summary>
                ''' Scale applied by setFinalSize.
                ''' </summary>
                Private _finalScale As Double

                Public Sub New(pId As Integer, pMaxScale As Double)
                    id = pId
                    _finalScale = pMaxScale
                End Sub

                Public Sub setFinalSize()
                    THelper.ptfx_setScale(id, _finalScale)
                End Sub

                Public Sub finish()
                    THelper.ptfx_remove(id, False)
                End Sub

            End Class

        End Class

    End Class

End Class
