' Stand-in for ZWCAD's ZwSoft.ZwCAD.Geometry (not ZWCAD itself): the points, vectors and
' matrices that JWWImport uses, doing the plain arithmetic.
Namespace ZwSoft.ZwCAD.Geometry

    Public Structure Point3d
        Public ReadOnly Property X As Double
        Public ReadOnly Property Y As Double
        Public ReadOnly Property Z As Double

        Public Sub New(x As Double, y As Double, z As Double)
            Me.X = x
            Me.Y = y
            Me.Z = z
        End Sub

        Public Overrides Function ToString() As String
            Return "(" & Num(X) & ", " & Num(Y) & ", " & Num(Z) & ")"
        End Function

        Friend Shared Function Num(value As Double) As String
            Return value.ToString("0.####", Globalization.CultureInfo.InvariantCulture)
        End Function
    End Structure

    Public Structure Vector3d
        Public ReadOnly Property X As Double
        Public ReadOnly Property Y As Double
        Public ReadOnly Property Z As Double

        Public Sub New(x As Double, y As Double, z As Double)
            Me.X = x
            Me.Y = y
            Me.Z = z
        End Sub

        Public Function CrossProduct(v As Vector3d) As Vector3d
            Return New Vector3d(Y * v.Z - Z * v.Y, Z * v.X - X * v.Z, X * v.Y - Y * v.X)
        End Function

        Public Function GetNormal() As Vector3d
            Return Me / Math.Sqrt(X * X + Y * Y + Z * Z)
        End Function

        Public Shared Operator /(v As Vector3d, d As Double) As Vector3d
            Return New Vector3d(v.X / d, v.Y / d, v.Z / d)
        End Operator

        Public Overrides Function ToString() As String
            Return New Point3d(X, Y, Z).ToString()
        End Function
    End Structure

    Public Structure Scale3d
        Public ReadOnly Property X As Double
        Public ReadOnly Property Y As Double
        Public ReadOnly Property Z As Double

        Public Sub New(x As Double, y As Double, z As Double)
            Me.X = x
            Me.Y = y
            Me.Z = z
        End Sub

        Public Overrides Function ToString() As String
            Return New Point3d(X, Y, Z).ToString()
        End Function
    End Structure

    Public Structure CoordinateSystem3d
        Public ReadOnly Property Origin As Point3d
        Public ReadOnly Property Xaxis As Vector3d
        Public ReadOnly Property Yaxis As Vector3d

        Public Sub New(origin As Point3d, xAxis As Vector3d, yAxis As Vector3d)
            Me.Origin = origin
            Me.Xaxis = xAxis
            Me.Yaxis = yAxis
        End Sub

        Public ReadOnly Property Zaxis As Vector3d
            Get
                Return Xaxis.CrossProduct(Yaxis).GetNormal()
            End Get
        End Property
    End Structure

    ''' <summary>A rigid transform: p' = R p + T, with R the 3 x 3 rotation.</summary>
    Public Structure Matrix3d
        ''' <summary>
        ''' Only a rotation and a translation are held, unlike the host's full 4 x 4 matrix, so
        ''' scaling or mirroring transforms have no counterpart here.
        ''' </summary>
        Private R(,) As Double
        Private T As Vector3d

        Public Shared ReadOnly Property Identity As Matrix3d
            Get
                Return New Matrix3d With {.R = New Double(,) {{1, 0, 0}, {0, 1, 0}, {0, 0, 1}}}
            End Get
        End Property

        ''' <summary>Rotation by angle (radians, counter-clockwise) about axis through center.</summary>
        Public Shared Function Rotation(angle As Double, axis As Vector3d, center As Point3d) As Matrix3d
            Dim u = axis.GetNormal(), c = Math.Cos(angle), s = Math.Sin(angle), k = 1 - c
            Dim m As New Matrix3d With {.R = New Double(,) {
                {c + u.X * u.X * k, u.X * u.Y * k - u.Z * s, u.X * u.Z * k + u.Y * s},
                {u.Y * u.X * k + u.Z * s, c + u.Y * u.Y * k, u.Y * u.Z * k - u.X * s},
                {u.Z * u.X * k - u.Y * s, u.Z * u.Y * k + u.X * s, c + u.Z * u.Z * k}}}
            Dim turned = m.Apply(New Vector3d(center.X, center.Y, center.Z))
            m.T = New Vector3d(center.X - turned.X, center.Y - turned.Y, center.Z - turned.Z)
            Return m
        End Function

        Public ReadOnly Property CoordinateSystem3d As CoordinateSystem3d
            Get
                Return New CoordinateSystem3d(New Point3d(T.X, T.Y, T.Z), Apply(New Vector3d(1, 0, 0)), Apply(New Vector3d(0, 1, 0)))
            End Get
        End Property

        Friend Function Apply(v As Vector3d) As Vector3d
            Return New Vector3d(R(0, 0) * v.X + R(0, 1) * v.Y + R(0, 2) * v.Z,
                                R(1, 0) * v.X + R(1, 1) * v.Y + R(1, 2) * v.Z,
                                R(2, 0) * v.X + R(2, 1) * v.Y + R(2, 2) * v.Z)
        End Function

        Friend Function Apply(p As Point3d) As Point3d
            Dim v = Apply(New Vector3d(p.X, p.Y, p.Z))
            Return New Point3d(v.X + T.X, v.Y + T.Y, v.Z + T.Z)
        End Function
    End Structure

End Namespace
