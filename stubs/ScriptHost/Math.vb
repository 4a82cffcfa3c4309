' Stand-in for the script host's GTA.Math types: vectors and their arithmetic.
Namespace GTA.Math
    Public Partial Structure Vector3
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
        Public Shared ReadOnly Property WorldUp As Vector3
            Get
                Return New Vector3(0, 0, 1)
            End Get
        End Property
        Public Shared ReadOnly Property WorldDown As Vector3
            Get
                Return New Vector3(0, 0, -1)
            End Get
        End Property
        Public Shared ReadOnly Property WorldNorth As Vector3
            Get
                Return New Vector3(0, 1, 0)
            End Get
        End Property
        Public Shared ReadOnly Property WorldSouth As Vector3
            Get
                Return New Vector3(0, -1, 0)
            End Get
        End Property
        Public Shared ReadOnly Property WorldEast As Vector3
            Get
                Return New Vector3(1, 0, 0)
            End Get
        End Property
        Public Shared ReadOnly Property WorldWest As Vector3
            Get
                Return New Vector3(-1, 0, 0)
            End Get
        End Property
        ' Relative directions are in an entity's own frame: +Y front, +X right, +Z top.
        Public Shared ReadOnly Property RelativeFront As Vector3
            Get
                Return New Vector3(0, 1, 0)
            End Get
        End Property
        Public Shared ReadOnly Property RelativeBack As Vector3
            Get
                Return New Vector3(0, -1, 0)
            End Get
        End Property
        Public Shared ReadOnly Property RelativeRight As Vector3
            Get
                Return New Vector3(1, 0, 0)
            End Get
        End Property
        Public Shared ReadOnly Property RelativeLeft As Vector3
            Get
                Return New Vector3(-1, 0, 0)
            End Get
        End Property
        Public Shared ReadOnly Property RelativeTop As Vector3
            Get
                Return New Vector3(0, 0, 1)
            End Get
        End Property
        Public Shared ReadOnly Property RelativeBottom As Vector3
            Get
                Return New Vector3(0, 0, -1)
            End Get
        End Property

        Public Function Length() As Single
            Return CSng(System.Math.Sqrt(X * X + Y * Y + Z * Z))
        End Function
        Public Sub Normalize()
            Dim l As Single = Length()
            If l > 0 Then X /= l : Y /= l : Z /= l
        End Sub
        Public ReadOnly Property Normalized As Vector3
            Get
                Return Normalize(Me)
            End Get
        End Property
        Public Shared Function Normalize(v As Vector3) As Vector3
            v.Normalize()
            Return v
        End Function
        Public Function DistanceTo(v As Vector3) As Single
            Return (Me - v).Length()
        End Function
        Public Function DistanceTo2D(v As Vector3) As Single
            Return CSng(System.Math.Sqrt((X - v.X) ^ 2 + (Y - v.Y) ^ 2))
        End Function
        Public Shared Function Distance(a As Vector3, b As Vector3) As Single
            Return (a - b).Length()
        End Function
        Public Shared Function Dot(a As Vector3, b As Vector3) As Single
            Return a.X * b.X + a.Y * b.Y + a.Z * b.Z
        End Function
        Public Shared Function Cross(a As Vector3, b As Vector3) As Vector3
            Return New Vector3(a.Y * b.Z - a.Z * b.Y, a.Z * b.X - a.X * b.Z, a.X * b.Y - a.Y * b.X)
        End Function
        ' A point at the given distance from this one, in a random direction on the XY plane.
        Public Function Around(distance As Single) As Vector3
            Dim a As Double = Rng.NextDouble() * 2 * System.Math.PI
            Return Me + New Vector3(CSng(System.Math.Cos(a) * distance), CSng(System.Math.Sin(a) * distance), 0)
        End Function
        ''' <summary>
        ''' Seeded with 1, so Around gives the same sequence of directions on every run in this
        ''' stub, unlike the script host, whose shared generator is not seeded with a fixed value.
        ''' </summary>
        Friend Shared Rng As New Random(1)
        ' Heading in degrees, 0 = north (+Y), counter-clockwise.
        Public Function ToHeading() As Single
            Return CSng((System.Math.Atan2(X, Y) * -180 / System.Math.PI + 360) Mod 360)
        End Function

        Public Shared Operator +(a As Vector3, b As Vector3) As Vector3
            Return New Vector3(a.X + b.X, a.Y + b.Y, a.Z + b.Z)
        End Operator
        Public Shared Operator -(a As Vector3, b As Vector3) As Vector3
            Return New Vector3(a.X - b.X, a.Y - b.Y, a.Z - b.Z)
        End Operator
        Public Shared Operator -(a As Vector3) As Vector3
            Return New Vector3(-a.X, -a.Y, -a.Z)
        End Operator
        Public Shared Operator *(a As Vector3, s As Single) As Vector3
            Return New Vector3(a.X * s, a.Y * s, a.Z * s)
        End Operator
        Public Shared Operator *(s As Single, a As Vector3) As Vector3
            Return New Vector3(a.X * s, a.Y * s, a.Z * s)
        End Operator
        Public Shared Operator /(a As Vector3, s As Single) As Vector3
            Return New Vector3(a.X / s, a.Y / s, a.Z / s)
        End Operator
        Public Shared Operator =(a As Vector3, b As Vector3) As Boolean
            Return a.X = b.X AndAlso a.Y = b.Y AndAlso a.Z = b.Z
        End Operator
        Public Shared Operator <>(a As Vector3, b As Vector3) As Boolean
            Return Not a = b
        End Operator
        ''' <summary>
        ''' Prints as "(1.5, 2, 0)", with at most two decimals and the invariant culture; the script
        ''' host's Vector3 prints labelled components such as "X:1.5 Y:2 Z:0" in the current culture
        ''' instead.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return String.Format(Globalization.CultureInfo.InvariantCulture, "({0:0.##}, {1:0.##}, {2:0.##})", X, Y, Z)
        End Function
    End Structure

    Public Partial Structure Vector2
        Public X As Single
        Public Y As Single
        Public Sub New(x As Single, y As Single)
            Me.X = x : Me.Y = y
        End Sub
        Public Shared Operator +(a As Vector2, b As Vector2) As Vector2
            Return New Vector2(a.X + b.X, a.Y + b.Y)
        End Operator
        Public Shared Operator -(a As Vector2, b As Vector2) As Vector2
            Return New Vector2(a.X - b.X, a.Y - b.Y)
        End Operator
        Public Shared Operator *(a As Vector2, s As Single) As Vector2
            Return New Vector2(a.X * s, a.Y * s)
        End Operator
    End Structure
End Namespace
