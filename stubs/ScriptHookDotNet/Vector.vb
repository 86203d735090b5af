' Stand-in for the script hook's vector types and helpers: Vector2, Vector3 with real math, and Helper's angle conversions.
Namespace GTA

    Public Structure Vector2
        Public X As Single
        Public Y As Single
        Public Sub New(x As Single, y As Single)
            Me.X = x : Me.Y = y
        End Sub
        Public Overrides Function ToString() As String
            Return "X:" & X & " Y:" & Y
        End Function
    End Structure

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
        Public Shared ReadOnly Property WorldNorth As Vector3
            Get
                Return New Vector3(0, 1, 0)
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
        Public ReadOnly Property Length As Single
            Get
                Return CSng(System.Math.Sqrt(X * X + Y * Y + Z * Z))
            End Get
        End Property
        Public Shared Function Normalize(v As Vector3) As Vector3
            Dim l = v.Length
            If l = 0 Then Return Zero
            Return New Vector3(v.X / l, v.Y / l, v.Z / l)
        End Function
        Public Function DistanceTo(v As Vector3) As Single
            Return (Me - v).Length
        End Function
        Public Function DistanceTo2D(v As Vector3) As Single
            Return CSng(System.Math.Sqrt((X - v.X) ^ 2 + (Y - v.Y) ^ 2))
        End Function
        ''' <summary>A random point at the given distance around this one, on the same height.</summary>
        Public Function Around(distance As Single) As Vector3
            Dim a = StandIn.Random.NextDouble() * 2 * System.Math.PI
            ' The angle comes from StandIn.Random, which has a fixed seed, so the same sequence of
            ' calls gives the same points on every run.
            Return New Vector3(CSng(X + System.Math.Cos(a) * distance), CSng(Y + System.Math.Sin(a) * distance), Z)
        End Function
        ''' <summary>The point on the ground below (the stand-in's ground is z = 0).</summary>
        Public Function ToGround() As Vector3
            ' The height is the single StandIn.GroundZ for every X and Y, where the real hook
            ' finds the ground under the point in the game world.
            Return New Vector3(X, Y, StandIn.GroundZ)
        End Function
        Public Shared Operator +(a As Vector3, b As Vector3) As Vector3
            Return New Vector3(a.X + b.X, a.Y + b.Y, a.Z + b.Z)
        End Operator
        Public Shared Operator -(a As Vector3, b As Vector3) As Vector3
            Return New Vector3(a.X - b.X, a.Y - b.Y, a.Z - b.Z)
        End Operator
        Public Shared Operator *(a As Vector3, f As Single) As Vector3
            Return New Vector3(a.X * f, a.Y * f, a.Z * f)
        End Operator
        Public Shared Operator =(a As Vector3, b As Vector3) As Boolean
            Return a.X = b.X AndAlso a.Y = b.Y AndAlso a.Z = b.Z
        End Operator
        Public Shared Operator <>(a As Vector3, b As Vector3) As Boolean
            Return Not a = b
        End Operator
        Public Overrides Function ToString() As String
            Return "X:" & X & " Y:" & Y & " Z:" & Z
        End Function
    End Structure

    Public NotInheritable Class Helper
        Public Shared Function DegreeToRadian(d As Single) As Single
            Return CSng(d * System.Math.PI / 180)
        End Function
        Public Shared Function RadianToDegree(r As Single) As Single
            Return CSng(r * 180 / System.Math.PI)
        End Function
        ''' <summary>Heading in degrees of a direction: 0 looks north (+Y), 90 west.</summary>
        Public Shared Function DirectionToHeading(dir As Vector3) As Single
            Dim h = RadianToDegree(CSng(System.Math.Atan2(-dir.X, dir.Y)))
            If h < 0 Then h += 360
            Return h
        End Function
        ''' <summary>Rotation (pitch X, roll Y, heading Z, in degrees) that looks along a direction.</summary>
        Public Shared Function DirectionToRotation(dir As Vector3, roll As Single) As Vector3
            dir = Vector3.Normalize(dir)
            Dim pitch = RadianToDegree(CSng(System.Math.Asin(System.Math.Max(-1, System.Math.Min(1, dir.Z)))))
            Return New Vector3(pitch, roll, DirectionToHeading(dir))
        End Function
        Public Shared Function RotationToDirection(rot As Vector3) As Vector3
            Dim p = DegreeToRadian(rot.X), h = DegreeToRadian(rot.Z)
            Return New Vector3(CSng(-System.Math.Sin(h) * System.Math.Cos(p)), CSng(System.Math.Cos(h) * System.Math.Cos(p)), CSng(System.Math.Sin(p)))
        End Function
        ''' <summary>"1", "true", "on", "yes" give True; "0", "false", "off", "no" give False; anything else the default.</summary>
        Public Shared Function StringToBoolean(s As String, defaultValue As Boolean) As Boolean
            Select Case If(s, "").Trim().ToLower()
                Case "1", "true", "on", "yes" : Return True
                Case "0", "false", "off", "no" : Return False
            End Select
            Return defaultValue
        End Function
    End Class

End Namespace
