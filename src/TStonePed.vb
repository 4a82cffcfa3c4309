Imports GTA

Partial Public Class PortalScript
    Inherits Script

    Partial Public Class Effects

        Partial Public Class TStonePed
            Public victim As Entity
            Private _script As PortalScript.Effects
            ''' <summary>
            ''' No initializer, so this list stays Nothing until assigned and must be created before
            ''' props are added.
            ''' </summary>
            Private _attachedProps As List(Of Prop)
            Public bIsStone As Boolean
            ''' <summary>
            ''' Until set, this holds Date.MinValue, as does _lastUpdate.
            ''' </summary>
            Private _lastStoneTime As Date
            Public bExploded As Boolean
            Private _healthThreshold As Integer
            Private _animInfo As PortalScript.Effects.TStonePed.AnimInfo
            Private _isActive As Boolean
            Private _isVehicle As Boolean
            Public type As PortalScript.SpecialAttackType
            Private _lastUpdate As Date

            ''' <summary>
            ''' Wraps pVictim for the reality stone; pScript is the attacker, whose checks and tracked
            ''' list the stone uses. Nothing changes on the victim until turnIntoStone.
            ''' </summary>
            Public Sub New(pVictim As Entity, pScript As PortalScript.Effects)
                victim = pVictim
                _script = pScript
                _attachedProps = New List(Of Prop)
            End Sub

        End Class

    End Class

End Class
