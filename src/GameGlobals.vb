''' <summary>
''' Script-wide values. Initialize sets the clock snapshot's mode back to ModeFlag.Default on every
''' call.
''' </summary>
Public Module GameGlobals
    Public ReadOnly ClockSnapshot As New TClockSnapshot()

    Public Class TClockSnapshot
        Public Mode As ModeFlag
    End Class
End Module
