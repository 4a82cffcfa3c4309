' Declares the shared types for the portal script: a numeric code for each special attack, a stats
' record built from a game data entry, an allegiance code, and a mode flag defined outside the
' class.
Imports GTA
Imports GTA.Math

Partial Public Class PortalScript
    Inherits Script

    ''' <summary>
    ''' Codes -3 through 0 sit apart from the run of codes 1 through 9.
    ''' </summary>
    Public Enum SpecialAttackType As Integer
        jump_n_groundsmash = -3
        none = -2
        thrownEnt = -1
        melee = 0
        glove_shoot = 1
        meteor_rain = 2
        steal_soul = 3
        turn_into_stone = 4
        turn_into_water = 5
        turn_into_animal = 6
        teleport_car_crash = 7
        black_hole = 8
        mass_kill = 9
    End Enum

    Public Class ActorStats
        Public suit As GameData.SuitType
        Public maxHealth As Integer
        Public healthRegenCoef As Double
        Public damageTakeCoef As Double
        Public damageCauseCoef As Double
        Public AI_maxHealth As Integer
        Public AI_healthRegenCoef As Double
        Public AI_damageTakeCoef As Double
        Public AI_damageCauseCoef As Double
        Public victim_handAttachOffset As Vector3

        ''' <summary>
        ''' Each player stat and its AI_ counterpart are read from the same entry.
        ''' </summary>
        Public Sub New(ByVal entry As GameData.Entry)
            suit = entry.suit
            maxHealth = entry.maxHealth
            healthRegenCoef = entry.healthRegenCoef
            damageTakeCoef = entry.damageTakeCoef
            damageCauseCoef = entry.damageCauseCoef
            AI_maxHealth = entry.AI_maxHealth
            AI_healthRegenCoef = entry.AI_healthRegenCoef
            AI_damageTakeCoef = entry.AI_damageTakeCoef
            AI_damageCauseCoef = entry.AI_damageCauseCoef
            victim_handAttachOffset = entry.victim_handAttachOffset
        End Sub
    End Class

    ''' <summary>
    ''' Values start at 1, so an unset Allegiance of zero matches no named member.
    ''' </summary>
    Public Enum Allegiance As Integer
        Ally = 1
        enemy = 2
        killer = 3
    End Enum

End Class

''' <summary>
''' Default is zero, the value an unset ModeFlag holds.
''' </summary>
Public Enum ModeFlag As Integer
    [Default] = 0
End Enum
