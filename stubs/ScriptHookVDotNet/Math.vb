' Stand-in for the game's scripting host API: the vector types of GTA.Math.

Namespace GTA.Math

    Public Structure Vector3

        Public X As Single
        Public Y As Single
        Public Z As Single

        Private Shared ReadOnly Rng As New Random()

        Public Sub New(x As Single, y As Single, z As Single)
            Me.X = x
            Me.Y = y
            Me.Z = z
        End Sub

        Public Shared ReadOnly Property Zero As Vector3
            Get
                Return New Vector3(0.0F, 0.0F, 0.0F)
            End Get
        End Property

        Public Shared ReadOnly Property WorldUp As Vector3
            Get
                Return New Vector3(0.0F, 0.0F, 1.0F)
            End Get
        End Property

        Public Shared ReadOnly Property WorldDown As Vector3
            Get
                Return New Vector3(0.0F, 0.0F, -1.0F)
            End Get
        End Property

        Public Shared ReadOnly Property WorldNorth As Vector3
            Get
                Return New Vector3(0.0F, 1.0F, 0.0F)
            End Get
        End Property

        Public Shared ReadOnly Property WorldEast As Vector3
            Get
                Return New Vector3(1.0F, 0.0F, 0.0F)
            End Get
        End Property

        Public Shared ReadOnly Property RelativeFront As Vector3
            Get
                Return New Vector3(0.0F, 1.0F, 0.0F)
            End Get
        End Property

        Public Shared ReadOnly Property RelativeBack As Vector3
            Get
                Return New Vector3(0.0F, -1.0F, 0.0F)
            End Get
        End Property

        Public Shared ReadOnly Property RelativeLeft As Vector3
            Get
                Return New Vector3(-1.0F, 0.0F, 0.0F)
            End Get
        End Property

        Public Shared ReadOnly Property RelativeRight As Vector3
            Get
                Return New Vector3(1.0F, 0.0F, 0.0F)
            End Get
        End Property

        Public Shared ReadOnly Property RelativeTop As Vector3
            Get
                Return New Vector3(0.0F, 0.0F, 1.0F)
            End Get
        End Property

        Public Shared ReadOnly Property RelativeBottom As Vector3
            Get
                Return New Vector3(0.0F, 0.0F, -1.0F)
            End Get
        End Property

        Public Function Length() As Single
            Return CSng(System.Math.Sqrt(X * X + Y * Y + Z * Z))
        End Function

        Public Function DistanceTo(position As Vector3) As Single
            Return (position - Me).Length()
        End Function

        Public Function DistanceTo2D(position As Vector3) As Single
            Dim dx As Single = position.X - X
            Dim dy As Single = position.Y - Y
            Return CSng(System.Math.Sqrt(dx * dx + dy * dy))
        End Function

        ''' <summary>A point at the given distance from this one, in a random direction on the ground plane.</summary>
        Public Function Around(distance As Single) As Vector3
            Dim angle As Double
            SyncLock Rng
                angle = Rng.NextDouble() * 2.0 * System.Math.PI
            End SyncLock
            Return Me + New Vector3(CSng(System.Math.Cos(angle)), CSng(System.Math.Sin(angle)), 0.0F) * distance
        End Function

        Public Sub Normalize()
            Dim l As Single = Length()
            If l = 0.0F Then Return
            X /= l
            Y /= l
            Z /= l
        End Sub

        Public Shared Function Normalize(vector As Vector3) As Vector3
            vector.Normalize()
            Return vector
        End Function

        Public Shared Operator +(a As Vector3, b As Vector3) As Vector3
            Return New Vector3(a.X + b.X, a.Y + b.Y, a.Z + b.Z)
        End Operator

        Public Shared Operator -(a As Vector3, b As Vector3) As Vector3
            Return New Vector3(a.X - b.X, a.Y - b.Y, a.Z - b.Z)
        End Operator

        Public Shared Operator *(a As Vector3, scale As Single) As Vector3
            Return New Vector3(a.X * scale, a.Y * scale, a.Z * scale)
        End Operator

        Public Shared Operator =(a As Vector3, b As Vector3) As Boolean
            Return a.X = b.X AndAlso a.Y = b.Y AndAlso a.Z = b.Z
        End Operator

        Public Shared Operator <>(a As Vector3, b As Vector3) As Boolean
            Return Not a = b
        End Operator

        Public Overrides Function Equals(obj As Object) As Boolean
            Return TypeOf obj Is Vector3 AndAlso DirectCast(obj, Vector3) = Me
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return X.GetHashCode() Xor (Y.GetHashCode() << 2) Xor (Z.GetHashCode() >> 2)
        End Function

        Public Overrides Function ToString() As String
            Return String.Format(Globalization.CultureInfo.InvariantCulture, "({0:0.##}, {1:0.##}, {2:0.##})", X, Y, Z)
        End Function

    End Structure

    Public Structure Vector2

        Public X As Single
        Public Y As Single

        Public Sub New(x As Single, y As Single)
            Me.X = x
            Me.Y = y
        End Sub

        Public Shared Operator +(a As Vector2, b As Vector2) As Vector2
            Return New Vector2(a.X + b.X, a.Y + b.Y)
        End Operator

        Public Shared Operator -(a As Vector2, b As Vector2) As Vector2
            Return New Vector2(a.X - b.X, a.Y - b.Y)
        End Operator

        Public Shared Operator *(a As Vector2, scale As Single) As Vector2
            Return New Vector2(a.X * scale, a.Y * scale)
        End Operator

        Public Shared Operator =(a As Vector2, b As Vector2) As Boolean
            Return a.X = b.X AndAlso a.Y = b.Y
        End Operator

        Public Shared Operator <>(a As Vector2, b As Vector2) As Boolean
            Return Not a = b
        End Operator

        Public Overrides Function Equals(obj As Object) As Boolean
            Return TypeOf obj Is Vector2 AndAlso DirectCast(obj, Vector2) = Me
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return X.GetHashCode() Xor (Y.GetHashCode() << 2)
        End Function

        Public Overrides Function ToString() As String
            Return String.Format(Globalization.CultureInfo.InvariantCulture, "({0:0.##}, {1:0.##})", X, Y)
        End Function

    End Structure

End Namespace
