' Stand-in for the game's script host API: vectors and the helper functions.

Namespace GTA

    Public Structure Vector2
        Public X, Y As Single

        Public Sub New(ByVal x As Single, ByVal y As Single)
            Me.X = x
            Me.Y = y
        End Sub
    End Structure

    Public Structure Vector3
        Public X, Y, Z As Single

        Public Sub New(ByVal x As Single, ByVal y As Single, ByVal z As Single)
            Me.X = x
            Me.Y = y
            Me.Z = z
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

        Public Shared Operator +(ByVal a As Vector3, ByVal b As Vector3) As Vector3
            Return New Vector3(a.X + b.X, a.Y + b.Y, a.Z + b.Z)
        End Operator

        Public Shared Operator -(ByVal a As Vector3, ByVal b As Vector3) As Vector3
            Return New Vector3(a.X - b.X, a.Y - b.Y, a.Z - b.Z)
        End Operator

        Public Shared Operator *(ByVal a As Vector3, ByVal f As Single) As Vector3
            Return New Vector3(a.X * f, a.Y * f, a.Z * f)
        End Operator

        Public Function Length() As Single
            Return CSng(Math.Sqrt(X * X + Y * Y + Z * Z))
        End Function

        Public Function DistanceTo(ByVal v As Vector3) As Single
            Return (v - Me).Length()
        End Function

        Public Function DistanceTo2D(ByVal v As Vector3) As Single
            Return New Vector3(v.X - X, v.Y - Y, 0).Length()
        End Function

        ''' <summary>The ground is the plane z = 0.</summary>
        Public Function ToGround() As Vector3
            Return New Vector3(X, Y, 0)
        End Function
    End Structure

    Public NotInheritable Class Helper
        ''' <summary>The key of that name, case aside; an unknown name gives the fallback.</summary>
        Public Shared Function StringToKey(ByVal name As String, ByVal fallback As Keys) As Keys
            Dim key As Keys
            If [Enum].TryParse(name, True, key) Then Return key
            Return fallback
        End Function

        Public Shared Function DegreeToRadian(ByVal degrees As Single) As Single
            Return CSng(degrees * Math.PI / 180.0)
        End Function

        ''' <summary>Rotation in degrees (X pitch, Z heading; heading 0 faces +Y) to a unit direction.</summary>
        Public Shared Function RotationToDirection(ByVal rotation As Vector3) As Vector3
            Dim pitch As Double = DegreeToRadian(rotation.X), heading As Double = DegreeToRadian(rotation.Z)
            Return New Vector3(CSng(-Math.Sin(heading) * Math.Cos(pitch)), CSng(Math.Cos(heading) * Math.Cos(pitch)), CSng(Math.Sin(pitch)))
        End Function
    End Class

End Namespace
