' Stand-in for the script host's GTA.Native namespace: Function.Call on native hashes, its arguments,
' and the Hash names that the script calls. Calls are answered by ScriptHost.Natives from the world.
Imports GTA.Math

Namespace GTA.Native

    Public Partial Class [Function]
        ''' <summary>
        ''' A hash that Natives.Invoke does not handle does nothing here, where the real call runs
        ''' the game's native.
        ''' </summary>
        Public Shared Sub [Call](hash As Hash, ParamArray arguments As InputArgument())
            ScriptHost.Natives.Invoke(hash, arguments)
        End Sub
        Public Shared Function [Call](Of T)(hash As Hash, ParamArray arguments As InputArgument()) As T
            Return ScriptHost.Natives.Convert(Of T)(ScriptHost.Natives.Invoke(hash, arguments))
        End Function
    End Class

    ' One argument of a native call: the value as given (number, text, bool, entity, player, output).
    Public Partial Class InputArgument
        Public ReadOnly Value As Object
        Public Sub New(value As Object)
            Me.Value = value
        End Sub
        Public Shared Widening Operator CType(v As Integer) As InputArgument
            Return New InputArgument(v)
        End Operator
        Public Shared Widening Operator CType(v As UInteger) As InputArgument
            Return New InputArgument(v)
        End Operator
        Public Shared Widening Operator CType(v As Long) As InputArgument
            Return New InputArgument(v)
        End Operator
        Public Shared Widening Operator CType(v As ULong) As InputArgument
            Return New InputArgument(v)
        End Operator
        Public Shared Widening Operator CType(v As Single) As InputArgument
            Return New InputArgument(v)
        End Operator
        Public Shared Widening Operator CType(v As Double) As InputArgument
            Return New InputArgument(CSng(v))
        End Operator
        Public Shared Widening Operator CType(v As Boolean) As InputArgument
            Return New InputArgument(v)
        End Operator
        Public Shared Widening Operator CType(v As String) As InputArgument
            Return New InputArgument(v)
        End Operator
        ''' <summary>
        ''' The entity object itself is kept, and Natives.E later maps it to a live entity, where
        ''' the real InputArgument passes only its handle.
        ''' </summary>
        Public Shared Widening Operator CType(v As Entity) As InputArgument
            Return New InputArgument(v)
        End Operator
        ''' <summary>
        ''' The Player object is kept, and Natives.E answers it with the player's ped, where the
        ''' real InputArgument passes the player's handle.
        ''' </summary>
        Public Shared Widening Operator CType(v As Player) As InputArgument
            Return New InputArgument(v)
        End Operator
        Public Shared Widening Operator CType(v As Model) As InputArgument
            Return New InputArgument(v.Hash)
        End Operator
        Public Shared Widening Operator CType(v As Blip) As InputArgument
            Return New InputArgument(v)
        End Operator
        Public Shared Widening Operator CType(v As Camera) As InputArgument
            Return New InputArgument(v)
        End Operator
        Public Shared Widening Operator CType(v As OutputArgument) As InputArgument
            Return New InputArgument(v)
        End Operator
        Public Overrides Function ToString() As String
            Return If(Value Is Nothing, "", Value.ToString())
        End Function
    End Class

    ' A value that a native writes back.
    Public Partial Class OutputArgument
        Public Value As Object
        ''' <summary>
        ''' Only Natives.Invoke fills Value, so an output that no handled native writes converts
        ''' from Nothing to the default of T; the real class reads the memory that the native wrote.
        ''' </summary>
        Public Function GetResult(Of T)() As T
            Return ScriptHost.Natives.Convert(Of T)(Value)
        End Function
    End Class

    ' The natives called. Where src/ writes a native's number raw and names it elsewhere, the name
    ' carries that number, so both forms dispatch the same; the other numbers are the stand-in's own.
    Public Enum Hash As ULong
        ' named in src/
        SET_ENTITY_MAX_SPEED = &HE46A3FCBDE2A1B1UL
        _SET_ENTITY_MAX_SPEED = SET_ENTITY_MAX_SPEED
        SET_PED_GRAVITY = &H9FF447B6B6AD960AUL
        SET_VEHICLE_GRAVITY = &H89F149B6131E57DAUL
        SET_VEHICLE_DAMAGE = &HA1DD317EA8FD4F29UL
        CLEAR_PED_LAST_DAMAGE_BONE = 1
        GET_PED_LAST_DAMAGE_BONE
        HAS_ENTITY_COLLIDED_WITH_ANYTHING
        SET_ENTITY_RECORDS_COLLISIONS
        SET_PED_DESIRED_HEADING
        SET_PLAYER_LOCKON
        START_SCRIPT_FIRE
        START_VEHICLE_HORN
        ' controls
        IS_CONTROL_PRESSED = 100
        IS_CONTROL_JUST_PRESSED
        IS_DISABLED_CONTROL_PRESSED
        IS_DISABLED_CONTROL_JUST_PRESSED
        GET_CONTROL_NORMAL
        GET_DISABLED_CONTROL_NORMAL
        DISABLE_CONTROL_ACTION
        ' animations
        REQUEST_ANIM_DICT = 200
        HAS_ANIM_DICT_LOADED
        TASK_PLAY_ANIM
        IS_ENTITY_PLAYING_ANIM
        STOP_ANIM_TASK
        GET_ENTITY_ANIM_CURRENT_TIME
        SET_ENTITY_ANIM_CURRENT_TIME
        SET_ENTITY_ANIM_SPEED
        RESET_PED_MOVEMENT_CLIPSET
        ' particle effects
        REQUEST_NAMED_PTFX_ASSET = 300
        HAS_NAMED_PTFX_ASSET_LOADED
        USE_PARTICLE_FX_ASSET
        START_PARTICLE_FX_NON_LOOPED_ON_ENTITY
        START_PARTICLE_FX_NON_LOOPED_ON_PED_BONE
        START_PARTICLE_FX_LOOPED_ON_ENTITY
        START_PARTICLE_FX_LOOPED_ON_PED_BONE
        STOP_PARTICLE_FX_LOOPED
        REMOVE_PARTICLE_FX
        REMOVE_PARTICLE_FX_IN_RANGE
        SET_PARTICLE_FX_LOOPED_COLOUR
        SET_PARTICLE_FX_LOOPED_ALPHA
        SET_PARTICLE_FX_LOOPED_SCALE
        SET_PARTICLE_FX_LOOPED_OFFSETS
        ' sounds
        RELEASE_SOUND_ID = 400
        PLAY_SOUND_FROM_ENTITY
        STOP_SOUND
        ' timecycle
        SET_TIMECYCLE_MODIFIER = 500
        SET_TIMECYCLE_MODIFIER_STRENGTH
        CLEAR_TIMECYCLE_MODIFIER
        ' text and drawing
        SET_TEXT_FONT = 600
        SET_TEXT_SCALE
        SET_TEXT_COLOUR
        SET_TEXT_CENTRE
        SET_TEXT_OUTLINE
        SET_TEXT_DROPSHADOW
        BEGIN_TEXT_COMMAND_DISPLAY_TEXT
        ADD_TEXT_COMPONENT_SUBSTRING_PLAYER_NAME
        END_TEXT_COMMAND_DISPLAY_TEXT
        DRAW_RECT
        GET_SCREEN_COORD_FROM_WORLD_COORD
        ' entities, peds, vehicles
        SET_PED_TO_RAGDOLL = 700
        ATTACH_ENTITY_TO_ENTITY
        SET_ENTITY_COLLISION
        SET_ENTITY_NO_COLLISION_ENTITY
        SET_ENTITY_ROTATION
        SET_ENTITY_PROOFS
        GET_GROUND_Z_FOR_3D_COORD
        GET_PED_BONE_INDEX
        ADD_EXPLOSION
        SHOOT_SINGLE_BULLET_BETWEEN_COORDS
        HAS_ENTITY_CLEAR_LOS_TO_ENTITY
        HAS_ENTITY_BEEN_DAMAGED_BY_ENTITY
        CLEAR_ENTITY_LAST_DAMAGE_ENTITY
        APPLY_DAMAGE_TO_PED
        CREATE_PED_INSIDE_VEHICLE
        ' called by THelper
        GET_ROOM_KEY_FROM_ENTITY = 900
        TASK_VEHICLE_TEMP_ACTION
        SET_PED_CAN_PLAY_AMBIENT_ANIMS
        SET_PED_CAN_PLAY_AMBIENT_BASE_ANIMS
        APPLY_PED_BLOOD_DAMAGE_BY_ZONE
        ATTACH_ENTITY_TO_ENTITY_PHYSICALLY
        SET_PARTICLE_FX_NON_LOOPED_ALPHA
        ADD_DECAL
        REMOVE_DECAL
        ADD_OWNED_EXPLOSION
        PLAY_PAIN
    End Enum

End Namespace
