' Stand-in for the script host's GTA.Math types: vectors and their arithmetic.
Namespace GTA.Math
    Public Structure Vector3
        Public X As Single
        Public Y As Single
        Public Z As Single
        Public Sub New(x As Single, y As Single, z As Single)
            Me.X = x : Me.Y = y : Me.Z = z
        End Sub
        Public Shared ReadOnly Property Zero As Vector3
            Get
                Return New Vector3(0, 0, 0)
            End Get
        End Property
    End Structure
End Namespace
