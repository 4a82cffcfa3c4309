' Drives the particle and light effects around the user's glove and a few related effects. Each
' TGlovePowerFX stone keeps glowing only while StartGlow keeps being called: glowTick checks how
' recent the last call was, starts the bone-attached particle once, and removes it through
' stopGlow when calls stop. Stone offsets and sizes are saved to the suit's settings file.
' HandPowerEffect moves a particle toward the left hand or a fixed point, heals the user on
' arrival, and ends its Tick by throwing. TBlackHole's constructor only sets up empty lists and
' its starting state.
Imports GTA
Imports GTA.Math
Imports System.Media
Imports GTA.Native


Partial Public Class PortalScript
    Inherits GTA.Script

    Partial Public Class Effects

        Partial Public Class TEnergyExplosion

            ''' <summary>
            ''' Takes the explosion out of the shared _explosions list and stops both of its
            ''' particle effects, so nothing keeps playing after the object is dropped.
            ''' </summary>
            Public Sub remove()
                _explosions.Remove(Me)
                THelper.ptfx_stop(_sparkEffectId)
                THelper.ptfx_stop(_coreEffectId)
            End Sub
        End Class

        Public Class TGlovePowerFX
            ''' <summary>
            ''' One stone of pScript's glove, glowing in pColor at pDefaultOffset and size 1 until the
            ''' values saveOffset wrote are read back over them.
            ''' </summary>
            Public Sub New(pScript As Effects, pName As String, pColor As System.Drawing.Color, pDefaultOffset As GTA.Math.Vector3)
                _script = pScript
                name = pName
                fxColor = pColor
                _defaultOffset = pDefaultOffset
                offset = pDefaultOffset
                glowSizeCoef = 1
                tempSizeCoef = 1
            End Sub

            ''' <summary>
            ''' Restores the built-in offset and writes it to the settings file straight away. The
            ''' current glowSizeCoef is saved along with it.
            ''' </summary>
            Public Sub setDefaultOffset()
                Me.offset = _defaultOffset
                saveOffset()
            End Sub

            Public Sub saveOffset()
                ' A new IniFile is opened on every save, so each call writes the current offset
                ' and size at once.
                Dim ini As New IniFile(_script.suit.suit.SettingsFile)
                ini.WriteVector3(TokenDecoder.GloveOffsetKey & name, TokenDecoder.DatabaseSection, Me.offset)
                ini.WriteRawValue(TokenDecoder.GloveSizeKey & name, TokenDecoder.GloveSection, CStr(glowSizeCoef))
            End Sub

            Public offset As GTA.Math.Vector3

            Private _glowEffectId As Integer

            Private _lastGlowTime As DateTime
            Private _isGlowing As Boolean
            Private _script As Effects
            Private _glowStartTime As DateTime
            Private _flashActive As Boolean
            Private _defaultOffset As GTA.Math.Vector3

            ''' <summary>
            ''' Callers must call this at least every 200 ms to keep the stone lit, because glowTick
            ''' compares against _lastGlowTime. A flash is armed only when the stone is not already
            ''' glowing, so repeated calls while lit just extend the glow.
            ''' </summary>
            Public Sub StartGlow()
                If _isGlowing = False Then
                    _flashActive = True
                    _glowStartTime = Now
                End If


                _lastGlowTime = Now
            End Sub

            ''' <summary>
            ''' Uses the same bone and offset as the attached particle, so the flash light and the
            ''' debug text line up with the glow.
            ''' </summary>
            Public Function getPosition() As GTA.Math.Vector3
                Return _script.user.GetBoneCoord(Bone.SKEL_R_Forearm, offset)
            End Function

            Public Sub debug()
                Dim pos As GTA.Math.Vector3 = getPosition()
                ' Shows the first letter of name at the stone. name must not be empty, or
                ' Substring throws.
                THelper.draw3dText(name.Substring(0, 1), pos, New GTA.Math.Vector2, fxColor, True, False, 0.15, 0)
            End Sub

            Public fxColor As System.Drawing.Color

            Public Sub stopGlow()
                If _isGlowing Then
                    _isGlowing = False
                    THelper.ptfx_remove(_glowEffectId, False)
                    ' Nothing becomes 0 for an Integer, which is the value glowTick tests before
                    ' starting a new particle.
                    _glowEffectId = Nothing
                End If
            End Sub

            ''' <summary>
            ''' Must run every frame. For example, with StartGlow last called 150 ms ago the stone
            ''' stays lit. At 250 ms, stopGlow removes the particle.
            ''' </summary>
            Public Sub glowTick()
                Dim elapsed As System.TimeSpan
                elapsed = Now.Subtract(_lastGlowTime)
                If elapsed.TotalMilliseconds < 200 Then
                    _isGlowing = True

                    If _flashActive Then
                        elapsed = Now.Subtract(_glowStartTime)
                        ' The flash lasts 200 ms from the first StartGlow, then switches off for
                        ' the rest of this glow.
                        _flashActive = elapsed.TotalMilliseconds < 200

                        World.DrawLightWithRange(
                            getPosition(),
                            fxColor,
                            1,
                            250 * tempSizeCoef)
                    End If


                    ' The particle's size is fixed when it is created. New glowSizeCoef or
                    ' tempSizeCoef values only show after stopGlow clears the id. At coefficients
                    ' of 1 the scale is 50 × _ptfxScale.
                    If Me._glowEffectId = 0 Then
                        Me._glowEffectId = THelper.ptfx_startOnPedBone(_script.user, Bone.SKEL_R_Forearm, TokenDecoder.GlowAsset, TokenDecoder.GlowEffect, offset, Vector3.Zero, 0.0001, 1000 * 0.05 * _ptfxScale * tempSizeCoef * glowSizeCoef)
                    End If
                    THelper.ptfx_setColorValues(_glowEffectId, fxColor.R, fxColor.G, fxColor.B)

                    ' Every tick resets this value, so a caller wanting a larger flash or particle
                    ' has to set tempSizeCoef before each glowTick.
                    tempSizeCoef = 1
                Else
                    stopGlow()
                End If

            End Sub

            Public tempSizeCoef As Double
            Public glowSizeCoef As Double
            Public name As String

        End Class


        Private Class HandPowerEffect
            Private _initialPosition As GTA.Math.Vector3
            Private _targetPosition As GTA.Math.Vector3
            Private _script As Effects
            Private _startTime As DateTime

            Private _particlePosition As Vector3
            Private _velocity As GTA.Math.Vector3

            Private _effectHandle As Integer
            Private _color As System.Drawing.Color

            ''' <summary>
            ''' A soul particle leaving pFrom in pColor, drifting off at a random slant before it
            ''' bends toward pTarget (Vector3.Zero: the user's left hand). No name of its own exists
            ''' for its effect, so it glows with the stones' glow effect.
            ''' </summary>
            Public Sub New(pFrom As Vector3, pTarget As Vector3, pColor As System.Drawing.Color, pScript As Effects)
                _initialPosition = pFrom
                _particlePosition = pFrom
                _targetPosition = pTarget
                _color = pColor
                _script = pScript
                _startTime = Now
                ' X and Y fall in [-0.5, 0.5) and Z in [0, 1), so the drift always points level or
                ' upward.
                _velocity = New Vector3(CSng(PortalScript._random.NextDouble() - 0.5), CSng(PortalScript._random.NextDouble() - 0.5), CSng(PortalScript._random.NextDouble()))
                ' If this check fails, _effectHandle stays 0 and the first Tick throws ErrorText.
                If THelper.checkPTFXPropAux() Then
                    _effectHandle = THelper.ptfx_startOnEntity(THelper.ptfxPropAux, TokenDecoder.GlowAsset, TokenDecoder.GlowEffect, THelper.ptfxPropAuxGetOffset(pFrom), Vector3.Zero, 1, 1, False)
                    THelper.ptfx_setColorValues(_effectHandle, _color.R, _color.G, _color.B)
                End If
            End Sub

            ''' <summary>
            ''' Tick never returns normally once the particle is done: it throws on arrival or
            ''' timeout, and also when no effect exists.
            ''' </summary>
            Public Sub Tick()
                If _effectHandle > 0 Then
                    Dim handPos As Vector3
                    Dim direction As Vector3
                    ' The hand is read again every tick, so the particle chases a moving hand.
                    handPos = _script.user.GetBoneCoord(Bone.IK_L_Hand, _script.getHandOffset())
                    If _targetPosition <> Vector3.Zero Then
                        handPos = _targetPosition
                    End If

                    ' The drift is added to the unit vector toward the target before normalizing.
                    ' While the drift is large, the path curves, and it straightens as the drift
                    ' fades.
                    direction = Vector3.Normalize(Vector3.Normalize(handPos - _particlePosition) + _velocity)
                    If _velocity.Length > 0.01 Then
                        ' The drift shrinks by 5% per tick. From a length of 1 it takes about 90
                        ' ticks to fall below 0.01, after which it is zeroed.
                        _velocity *= 0.95
                    Else
                        _velocity = Vector3.Zero
                    End If

                    ' The particle moves a fixed 0.5 units per tick, whatever the distance to the
                    ' target.
                    _particlePosition += direction * 0.5
                    ' The world position is turned into an offset on the aux prop, because the
                    ' effect is attached to that entity.
                    THelper.ptfx_setOffset(_effectHandle, THelper.ptfxPropAuxGetOffset(_particlePosition), Vector3.Zero)
                    ' Arrived within 0.4 of the hand, or gave up after 5 s.
                    If _particlePosition.DistanceTo(handPos) < 0.4 OrElse Now.Subtract(_startTime).TotalMilliseconds > 5000 Then
                        Dim healthAmount As Byte = 10
                        If _script.bPlayer Then healthAmount = 20
                        ' Example: MaxHealth 200, Health 95 and a gain of 10 gives 105 > 100, so
                        ' MaxHealth rises to 210 before Health becomes 105.
                        If CType(_script.user, GTA.Entity).Health + healthAmount > _script.user.MaxHealth - 100 Then _script.user.MaxHealth += healthAmount
                        CType(_script.user, GTA.Entity).Health += healthAmount
                        Throw New Exception(TokenDecoder.HealText)
                    End If
                Else
                    Throw New Exception(TokenDecoder.ErrorText)
                End If

            End Sub

            Sub finish()
                ' Only removes an effect that was actually started; a handle of 0 means there is
                ' nothing to remove.
                If Me._effectHandle > 0 Then THelper.ptfx_remove(Me._effectHandle, False)
            End Sub
        End Class


        Partial Public Class TBlackHole
            Public pos As GTA.Math.Vector3
            Private _size As Double
            Private _effectIds As List(Of Integer)
            Private _spawnTime As DateTime
            Private _lastUpdateTime As DateTime
            Private _script As Effects
            Private _affectedEntities As List(Of GTA.Entity)
            Private _destination As GTA.Math.Vector3
            Private _ambientSound As THelper.T3DSoundPlayer
            Private _pullStrength As Double
            Public bReleased As Boolean
            Private _clearFxPending As Boolean
            Public target As GTA.Entity
            Private _moveFraction As Double
            Private _isCollapsing As Boolean
            Private _collapseStartTime As DateTime
            Private _isTravelling As Boolean
            Private _pullSound As THelper.T3DSoundPlayer
            Private _fragments As List(Of Prop)
            Private _debris As List(Of DebrisParticle)

            ''' <summary>
            ''' A hole at pPos, held by pScript until released; the caller grows it with setSize
            ''' and sends it off with sendTo.
            ''' </summary>
            Public Sub New(pPos As GTA.Math.Vector3, pScript As Effects)
                pos = pPos
                ' The destination starts equal to pos, so the hole stays where it was spawned
                ' until it is sent somewhere.
                _destination = pPos
                _script = pScript
                _spawnTime = Now
                _clearFxPending = True
                _effectIds = New List(Of Integer)
                _affectedEntities = New List(Of GTA.Entity)
                _debris = New List(Of DebrisParticle)
                _entityForces = New List(Of EntityForce)
                ' The result is ignored here, unlike in HandPowerEffect, where it decides whether
                ' an effect is started.
                THelper.checkPTFXPropAux()
            End Sub

            ''' <summary>
            ''' Returns the stored _size; it stays at 0 until it is set.
            ''' </summary>
            Function getSize() As Double
                Return _size
            End Function
        End Class

    End Class
End Class
