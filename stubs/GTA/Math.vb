' Stand-in for the game scripting API's GTA.Math namespace (v2 layout): the vector members the scripts call.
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
        Public Shared ReadOnly Property WorldEast As Vector3
            Get
                Return New Vector3(1, 0, 0)
            End Get
        End Property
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
        Public Shared ReadOnly Property RelativeLeft As Vector3
            Get
                Return New Vector3(-1, 0, 0)
            End Get
        End Property
        Public Shared ReadOnly Property RelativeRight As Vector3
            Get
                Return New Vector3(1, 0, 0)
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
            Return CSng(System.Math.Sqrt(LengthSquared()))
        End Function
        Public Function LengthSquared() As Single
            Return X * X + Y * Y + Z * Z
        End Function
        Public Function DistanceTo(p As Vector3) As Single
            Return (p - Me).Length()
        End Function
        Public Function DistanceTo2D(p As Vector3) As Single
            Return CSng(System.Math.Sqrt((p.X - X) ^ 2 + (p.Y - Y) ^ 2))
        End Function
        Public Shared Function Normalize(v As Vector3) As Vector3
            Dim l As Single = v.Length()
            If l = 0 Then Return Zero
            Return v * (1 / l)
        End Function
        ''' <summary>A random point at the given distance, on the horizontal plane.</summary>
        Public Function Around(distance As Single) As Vector3
            Dim a As Double = Rand.NextDouble() * 2 * System.Math.PI
            Return Me + New Vector3(CSng(System.Math.Cos(a) * distance), CSng(System.Math.Sin(a) * distance), 0)
        End Function
        Private Shared ReadOnly Rand As New Random()

        Public Shared Operator +(a As Vector3, b As Vector3) As Vector3
            Return New Vector3(a.X + b.X, a.Y + b.Y, a.Z + b.Z)
        End Operator
        Public Shared Operator -(a As Vector3, b As Vector3) As Vector3
            Return New Vector3(a.X - b.X, a.Y - b.Y, a.Z - b.Z)
        End Operator
        Public Shared Operator *(a As Vector3, s As Single) As Vector3
            Return New Vector3(a.X * s, a.Y * s, a.Z * s)
        End Operator
        Public Shared Operator =(a As Vector3, b As Vector3) As Boolean
            Return a.X = b.X AndAlso a.Y = b.Y AndAlso a.Z = b.Z
        End Operator
        Public Shared Operator <>(a As Vector3, b As Vector3) As Boolean
            Return Not a = b
        End Operator
        Public Overrides Function ToString() As String
            Return String.Format("X:{0:0.###} Y:{1:0.###} Z:{2:0.###}", X, Y, Z)
        End Function
    End Structure

    Public Structure Vector2
        Public X As Single
        Public Y As Single

        Public Sub New(x As Single, y As Single)
            Me.X = x : Me.Y = y
        End Sub
        Public Shared Operator -(a As Vector2, b As Vector2) As Vector2
            Return New Vector2(a.X - b.X, a.Y - b.Y)
        End Operator
        Public Shared Operator *(a As Vector2, s As Single) As Vector2
            Return New Vector2(a.X * s, a.Y * s)
        End Operator
        Public Shared Operator =(a As Vector2, b As Vector2) As Boolean
            Return a.X = b.X AndAlso a.Y = b.Y
        End Operator
        Public Shared Operator <>(a As Vector2, b As Vector2) As Boolean
            Return Not a = b
        End Operator
    End Structure
End Namespace
