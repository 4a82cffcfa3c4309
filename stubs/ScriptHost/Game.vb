' Stand-in for the script host's GTA.Game, GTA.Player, GTA.GameplayCamera and GTA.UI: the player,
' time scale, screen fades, key state, the camera, subtitles and notifications.
Imports GTA.Math
Imports ScriptHost

Namespace GTA

    Public Partial Class Game
        Public Shared ReadOnly Property Player As Player
            Get
                Return Host.Player
            End Get
        End Property
        Public Shared Property TimeScale As Single
            Get
                Return Host.TimeScale
            End Get
            Set(value As Single)
                If value <> Host.TimeScale Then Host.Say("time scale " & value.ToString(Globalization.CultureInfo.InvariantCulture))
                Host.TimeScale = value
            End Set
        End Property
        Public Shared ReadOnly Property GameTime As Integer
            Get
                Return CInt(Host.GameTime)
            End Get
        End Property
        ''' <summary>
        ''' The time argument is ignored here, and nothing fades: only a line is printed, while the
        ''' game fades the screen over that many milliseconds.
        ''' </summary>
        Public Shared Sub FadeScreenOut(time As Integer)
            Host.Say("screen fades out")
        End Sub
        Public Shared Sub FadeScreenIn(time As Integer)
            Host.Say("screen fades in")
        End Sub
        Public Shared Function IsKeyPressed(key As Keys) As Boolean
            Return Host.IsKeyDown(key)
        End Function
    End Class

    Public Partial Class Player
        Public ReadOnly Property Handle As Integer
        Friend Sub New(handle As Integer)
            Me.Handle = handle
        End Sub
        Public ReadOnly Property Character As Ped
            Get
                Return Host.PlayerPed
            End Get
        End Property
        Public Property WantedLevel As Integer
        Public Property LockOn As Boolean = True
    End Class

    ' The gameplay camera sits behind the player, looking along its heading or at the point set by
    ' ScriptHost.Host.CameraTarget.
    Public Partial Class GameplayCamera
        Public Shared ReadOnly Property Position As Vector3
            Get
                Return Host.CameraPosition()
            End Get
        End Property
        Public Shared ReadOnly Property Direction As Vector3
            Get
                Return Host.CameraDirection()
            End Get
        End Property
        Public Shared ReadOnly Property Rotation As Vector3
            Get
                Dim d As Vector3 = Direction
                Return New Vector3(CSng(System.Math.Asin(d.Z) * 180 / System.Math.PI), 0, d.ToHeading())
            End Get
        End Property
        ''' <summary>
        ''' Amplitude is ignored in this stub, and the camera does not move.
        ''' </summary>
        Public Shared Sub Shake(shakeType As CameraShake, amplitude As Single)
            Host.Say("camera shake " & shakeType.ToString())
        End Sub
        ''' <summary>
        ''' Empty here, whereas the game stops a running gameplay camera shake.
        ''' </summary>
        Public Shared Sub StopShaking()
        End Sub
    End Class

    Public Enum CameraShake
        MediumExplosion
    End Enum

    Public Partial Class UI
        Public Shared Sub ShowSubtitle(message As String, Optional duration As Integer = 2500)
            Host.ShowSubtitle(message, duration)
        End Sub
        Public Shared Sub Notify(message As String, Optional blinking As Boolean = False)
            Host.Say("notification: " & message)
        End Sub
    End Class

End Namespace
