' Stand-in for the members of the script host's API that only THelper (src/THelper.vb) calls: the
' scripted camera, texture drawing and the screen's size, the input mode (keyboard or controller),
' name hashes, entities by handle, a ped's ragdoll switch and its fight task.
Imports GTA.Math
Imports ScriptHost

Namespace GTA

    Public Enum InputMode
        MouseAndKeyboard
        GamePad
    End Enum

    Partial Public Class Game
        ' Set by the runner or a test to play as with a controller.
        Public Shared Property CurrentInputMode As InputMode = InputMode.MouseAndKeyboard

        Public Shared Function GenerateHash(name As String) As Integer
            Return Host.HashName(name)
        End Function
    End Class

    Partial Public Class GameplayCamera
        Public Shared ReadOnly Property FieldOfView As Single
            Get
                Return 50
            End Get
        End Property
    End Class

    Partial Public Class UI
        ' The screen that texture positions and sizes are given in, in pixels.
        Public Const WIDTH As Integer = 1280
        Public Const HEIGHT As Integer = 720

        ' A texture file drawn for this frame; a missing file draws a blank placeholder.
        Public Shared Sub DrawTexture(filename As String, index As Integer, level As Integer, time As Integer, pos As Point, center As PointF, size As Size, rotation As Single, color As Color)
            Host.Drawn("texture " & filename & " at " & pos.X & "," & pos.Y & " " & Host.Colour(color))
        End Sub
    End Class

    Partial Public Class World
        ' The scripted camera the screen shows, or Nothing for the gameplay camera.
        Public Shared Property RenderingCamera As Camera
            Get
                Return _renderingCamera
            End Get
            Set(value As Camera)
                If value IsNot _renderingCamera Then Host.Say(If(value Is Nothing, "gameplay camera", "scripted camera"))
                _renderingCamera = value
            End Set
        End Property
        Private Shared _renderingCamera As Camera

        Public Shared Function CreateCamera(position As Vector3, rotation As Vector3, fov As Single) As Camera
            Return New Camera With {.Position = position, .Rotation = rotation, .FieldOfView = fov}
        End Function
    End Class

    Partial Public Class Camera
        Public Property FieldOfView As Single
        ' The way it looks, from its rotation (pitch X, yaw Z, in degrees).
        Friend ReadOnly Property Direction As Vector3
            Get
                Dim x As Double = Rotation.X * System.Math.PI / 180, z As Double = Rotation.Z * System.Math.PI / 180
                Return New Vector3(CSng(-System.Math.Sin(z) * System.Math.Cos(x)), CSng(System.Math.Cos(z) * System.Math.Cos(x)), CSng(System.Math.Sin(x)))
            End Get
        End Property
        Public Sub Destroy()
            If World.RenderingCamera Is Me Then World.RenderingCamera = Nothing
        End Sub
    End Class

    Partial Public Class Entity
        Public Shared Function FromHandle(handle As Integer) As Entity
            Return Host.GetEntity(handle)
        End Function
    End Class

    Partial Public Class Ped
        Public Property CanRagdoll As Boolean = True
    End Class

    Partial Public Class Tasks
        ' The ped runs at its target.
        Public Sub FightAgainst(target As Ped, Optional duration As Integer = -1)
            If target Is Nothing Then Return
            _ped.IsInCombat = True
            _ped._taskTarget = target.Position
            _ped._taskSpeed = 5.0F
        End Sub
    End Class

End Namespace
