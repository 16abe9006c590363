' Stand-in for the CAD host's geometry API (namespace Autodesk.AutoCAD.Geometry, plus Extents3d of
' Autodesk.AutoCAD.DatabaseServices), written from its callers in the plug-ins: points, vectors, scale,
' 4x4 matrices, lines, planes, tolerance and point collections, all computed for real. GeometryMath at
' the end intersects 2D segments, arcs and circles for the entities' IntersectWith.

Namespace Autodesk.AutoCAD.Geometry

    ''' <summary>Equality tolerances: vectors within EqualVector, points within EqualPoint.</summary>
    Partial Public Structure Tolerance
        Private ReadOnly mEqualVector As Double
        Private ReadOnly mEqualPoint As Double

        Public Sub New(equalVector As Double, equalPoint As Double)
            mEqualVector = equalVector
            mEqualPoint = equalPoint
        End Sub

        Public ReadOnly Property EqualVector As Double
            Get
                Return mEqualVector
            End Get
        End Property

        Public ReadOnly Property EqualPoint As Double
            Get
                Return mEqualPoint
            End Get
        End Property

        Public Shared ReadOnly Property [Global] As Tolerance
            Get
                Return New Tolerance(0.000000000001, 0.0000000001)
            End Get
        End Property
    End Structure

    Partial Public Structure Point2d
        Private ReadOnly mX As Double
        Private ReadOnly mY As Double

        Public Sub New(x As Double, y As Double)
            mX = x
            mY = y
        End Sub

        Public ReadOnly Property X As Double
            Get
                Return mX
            End Get
        End Property

        Public ReadOnly Property Y As Double
            Get
                Return mY
            End Get
        End Property

        Public Shared ReadOnly Property Origin As Point2d
            Get
                Return New Point2d(0, 0)
            End Get
        End Property

        Public Function GetDistanceTo(other As Point2d) As Double
            Return System.Math.Sqrt((other.X - mX) ^ 2 + (other.Y - mY) ^ 2)
        End Function

        Public Function GetVectorTo(other As Point2d) As Vector2d
            Return New Vector2d(other.X - mX, other.Y - mY)
        End Function

        Public Function IsEqualTo(other As Point2d) As Boolean
            Return IsEqualTo(other, Tolerance.Global)
        End Function

        Public Function IsEqualTo(other As Point2d, tol As Tolerance) As Boolean
            Return GetDistanceTo(other) <= tol.EqualPoint
        End Function

        Public Shared Operator +(p As Point2d, v As Vector2d) As Point2d
            Return New Point2d(p.X + v.X, p.Y + v.Y)
        End Operator

        Public Shared Operator -(p As Point2d, v As Vector2d) As Point2d
            Return New Point2d(p.X - v.X, p.Y - v.Y)
        End Operator

        Public Shared Operator -(a As Point2d, b As Point2d) As Vector2d
            Return New Vector2d(a.X - b.X, a.Y - b.Y)
        End Operator

        Public Shared Operator =(a As Point2d, b As Point2d) As Boolean
            Return a.X = b.X AndAlso a.Y = b.Y
        End Operator

        Public Shared Operator <>(a As Point2d, b As Point2d) As Boolean
            Return Not a = b
        End Operator

        Public Overrides Function Equals(obj As Object) As Boolean
            Return TypeOf obj Is Point2d AndAlso Me = DirectCast(obj, Point2d)
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return mX.GetHashCode() Xor (mY.GetHashCode() << 1)
        End Function

        Public Overrides Function ToString() As String
            Return String.Format(System.Globalization.CultureInfo.InvariantCulture, "({0},{1})", mX, mY)
        End Function
    End Structure

    Partial Public Structure Vector2d
        Private ReadOnly mX As Double
        Private ReadOnly mY As Double

        Public Sub New(x As Double, y As Double)
            mX = x
            mY = y
        End Sub

        Public ReadOnly Property X As Double
            Get
                Return mX
            End Get
        End Property

        Public ReadOnly Property Y As Double
            Get
                Return mY
            End Get
        End Property

        Public ReadOnly Property Length As Double
            Get
                Return System.Math.Sqrt(mX * mX + mY * mY)
            End Get
        End Property

        ''' <summary>Angle from the X axis, counter-clockwise, in [0, 2π).</summary>
        Public ReadOnly Property Angle As Double
            Get
                Dim a As Double = System.Math.Atan2(mY, mX)
                If a < 0 Then a += 2 * System.Math.PI
                Return a
            End Get
        End Property

        Public Function GetNormal() As Vector2d
            Dim l As Double = Length
            If l = 0 Then Return Me
            Return New Vector2d(mX / l, mY / l)
        End Function

        Public Shared Operator +(a As Vector2d, b As Vector2d) As Vector2d
            Return New Vector2d(a.X + b.X, a.Y + b.Y)
        End Operator

        Public Shared Operator -(a As Vector2d, b As Vector2d) As Vector2d
            Return New Vector2d(a.X - b.X, a.Y - b.Y)
        End Operator

        Public Shared Operator *(v As Vector2d, s As Double) As Vector2d
            Return New Vector2d(v.X * s, v.Y * s)
        End Operator

        Public Shared Operator *(s As Double, v As Vector2d) As Vector2d
            Return v * s
        End Operator
    End Structure

    Partial Public Structure Vector3d
        Private ReadOnly mX As Double
        Private ReadOnly mY As Double
        Private ReadOnly mZ As Double

        Public Sub New(x As Double, y As Double, z As Double)
            mX = x
            mY = y
            mZ = z
        End Sub

        Public ReadOnly Property X As Double
            Get
                Return mX
            End Get
        End Property

        Public ReadOnly Property Y As Double
            Get
                Return mY
            End Get
        End Property

        Public ReadOnly Property Z As Double
            Get
                Return mZ
            End Get
        End Property

        Public Shared ReadOnly Property XAxis As Vector3d
            Get
                Return New Vector3d(1, 0, 0)
            End Get
        End Property

        Public Shared ReadOnly Property YAxis As Vector3d
            Get
                Return New Vector3d(0, 1, 0)
            End Get
        End Property

        Public Shared ReadOnly Property ZAxis As Vector3d
            Get
                Return New Vector3d(0, 0, 1)
            End Get
        End Property

        Public ReadOnly Property Length As Double
            Get
                Return System.Math.Sqrt(mX * mX + mY * mY + mZ * mZ)
            End Get
        End Property

        Public Function IsZeroLength() As Boolean
            Return Length <= Tolerance.Global.EqualVector
        End Function

        Public Function GetNormal() As Vector3d
            Dim l As Double = Length
            If l = 0 Then Return Me
            Return New Vector3d(mX / l, mY / l, mZ / l)
        End Function

        Public Function Negate() As Vector3d
            Return New Vector3d(-mX, -mY, -mZ)
        End Function

        Public Function Add(v As Vector3d) As Vector3d
            Return Me + v
        End Function

        Public Function Subtract(v As Vector3d) As Vector3d
            Return Me - v
        End Function

        Public Function MultiplyBy(s As Double) As Vector3d
            Return Me * s
        End Function

        Public Function DotProduct(v As Vector3d) As Double
            Return mX * v.X + mY * v.Y + mZ * v.Z
        End Function

        Public Function CrossProduct(v As Vector3d) As Vector3d
            Return New Vector3d(mY * v.Z - mZ * v.Y, mZ * v.X - mX * v.Z, mX * v.Y - mY * v.X)
        End Function

        ''' <summary>Unsigned angle between the two vectors, in [0, π].</summary>
        Public Function GetAngleTo(v As Vector3d) As Double
            Dim l As Double = Length * v.Length
            If l = 0 Then Return 0
            Return System.Math.Acos(System.Math.Max(-1.0, System.Math.Min(1.0, DotProduct(v) / l)))
        End Function

        ''' <summary>Angle from this vector to v, counter-clockwise seen from the tip of reference, in [0, 2π).</summary>
        Public Function GetAngleTo(v As Vector3d, reference As Vector3d) As Double
            Dim a As Double = GetAngleTo(v)
            If CrossProduct(v).DotProduct(reference) < 0 Then a = 2 * System.Math.PI - a
            Return a
        End Function

        Public Function TransformBy(m As Matrix3d) As Vector3d
            Return New Vector3d(m(0, 0) * mX + m(0, 1) * mY + m(0, 2) * mZ,
                                m(1, 0) * mX + m(1, 1) * mY + m(1, 2) * mZ,
                                m(2, 0) * mX + m(2, 1) * mY + m(2, 2) * mZ)
        End Function

        Public Function RotateBy(angle As Double, axis As Vector3d) As Vector3d
            Return TransformBy(Matrix3d.Rotation(angle, axis, Point3d.Origin))
        End Function

        Public Function IsEqualTo(v As Vector3d) As Boolean
            Return IsEqualTo(v, Tolerance.Global)
        End Function

        Public Function IsEqualTo(v As Vector3d, tol As Tolerance) As Boolean
            Return (Me - v).Length <= tol.EqualVector
        End Function

        Public Function IsParallelTo(v As Vector3d) As Boolean
            Dim l As Double = Length * v.Length
            Return l > 0 AndAlso CrossProduct(v).Length <= Tolerance.Global.EqualVector * l
        End Function

        Public Shared Operator +(a As Vector3d, b As Vector3d) As Vector3d
            Return New Vector3d(a.X + b.X, a.Y + b.Y, a.Z + b.Z)
        End Operator

        Public Shared Operator -(a As Vector3d, b As Vector3d) As Vector3d
            Return New Vector3d(a.X - b.X, a.Y - b.Y, a.Z - b.Z)
        End Operator

        Public Shared Operator -(a As Vector3d) As Vector3d
            Return a.Negate()
        End Operator

        Public Shared Operator *(v As Vector3d, s As Double) As Vector3d
            Return New Vector3d(v.X * s, v.Y * s, v.Z * s)
        End Operator

        Public Shared Operator *(s As Double, v As Vector3d) As Vector3d
            Return v * s
        End Operator

        Public Shared Operator /(v As Vector3d, s As Double) As Vector3d
            Return New Vector3d(v.X / s, v.Y / s, v.Z / s)
        End Operator

        Public Shared Operator =(a As Vector3d, b As Vector3d) As Boolean
            Return a.X = b.X AndAlso a.Y = b.Y AndAlso a.Z = b.Z
        End Operator

        Public Shared Operator <>(a As Vector3d, b As Vector3d) As Boolean
            Return Not a = b
        End Operator

        Public Overrides Function Equals(obj As Object) As Boolean
            Return TypeOf obj Is Vector3d AndAlso Me = DirectCast(obj, Vector3d)
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return mX.GetHashCode() Xor (mY.GetHashCode() << 1) Xor (mZ.GetHashCode() << 2)
        End Function

        Public Overrides Function ToString() As String
            Return String.Format(System.Globalization.CultureInfo.InvariantCulture, "({0},{1},{2})", mX, mY, mZ)
        End Function
    End Structure

    Partial Public Structure Point3d
        Private ReadOnly mX As Double
        Private ReadOnly mY As Double
        Private ReadOnly mZ As Double

        Public Sub New(x As Double, y As Double, z As Double)
            mX = x
            mY = y
            mZ = z
        End Sub

        Public ReadOnly Property X As Double
            Get
                Return mX
            End Get
        End Property

        Public ReadOnly Property Y As Double
            Get
                Return mY
            End Get
        End Property

        Public ReadOnly Property Z As Double
            Get
                Return mZ
            End Get
        End Property

        Public Shared ReadOnly Property Origin As Point3d
            Get
                Return New Point3d(0, 0, 0)
            End Get
        End Property

        Public Function DistanceTo(p As Point3d) As Double
            Return GetVectorTo(p).Length
        End Function

        Public Function GetVectorTo(p As Point3d) As Vector3d
            Return New Vector3d(p.X - mX, p.Y - mY, p.Z - mZ)
        End Function

        Public Function GetAsVector() As Vector3d
            Return New Vector3d(mX, mY, mZ)
        End Function

        Public Function Add(v As Vector3d) As Point3d
            Return Me + v
        End Function

        Public Function Subtract(v As Vector3d) As Point3d
            Return Me - v
        End Function

        Public Function TransformBy(m As Matrix3d) As Point3d
            Return New Point3d(m(0, 0) * mX + m(0, 1) * mY + m(0, 2) * mZ + m(0, 3),
                               m(1, 0) * mX + m(1, 1) * mY + m(1, 2) * mZ + m(1, 3),
                               m(2, 0) * mX + m(2, 1) * mY + m(2, 2) * mZ + m(2, 3))
        End Function

        Public Function RotateBy(angle As Double, axis As Vector3d, center As Point3d) As Point3d
            Return TransformBy(Matrix3d.Rotation(angle, axis, center))
        End Function

        Public Function IsEqualTo(p As Point3d) As Boolean
            Return IsEqualTo(p, Tolerance.Global)
        End Function

        Public Function IsEqualTo(p As Point3d, tol As Tolerance) As Boolean
            Return DistanceTo(p) <= tol.EqualPoint
        End Function

        Public Shared Operator +(p As Point3d, v As Vector3d) As Point3d
            Return New Point3d(p.X + v.X, p.Y + v.Y, p.Z + v.Z)
        End Operator

        Public Shared Operator -(p As Point3d, v As Vector3d) As Point3d
            Return New Point3d(p.X - v.X, p.Y - v.Y, p.Z - v.Z)
        End Operator

        Public Shared Operator -(a As Point3d, b As Point3d) As Vector3d
            Return New Vector3d(a.X - b.X, a.Y - b.Y, a.Z - b.Z)
        End Operator

        Public Shared Operator *(m As Matrix3d, p As Point3d) As Point3d
            Return p.TransformBy(m)
        End Operator

        Public Shared Operator =(a As Point3d, b As Point3d) As Boolean
            Return a.X = b.X AndAlso a.Y = b.Y AndAlso a.Z = b.Z
        End Operator

        Public Shared Operator <>(a As Point3d, b As Point3d) As Boolean
            Return Not a = b
        End Operator

        Public Overrides Function Equals(obj As Object) As Boolean
            Return TypeOf obj Is Point3d AndAlso Me = DirectCast(obj, Point3d)
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return mX.GetHashCode() Xor (mY.GetHashCode() << 1) Xor (mZ.GetHashCode() << 2)
        End Function

        Public Overrides Function ToString() As String
            Return String.Format(System.Globalization.CultureInfo.InvariantCulture, "({0},{1},{2})", mX, mY, mZ)
        End Function
    End Structure

    ''' <summary>Scale factors along X, Y and Z, as a block reference carries them.</summary>
    Partial Public Structure Scale3d
        Private ReadOnly mX As Double
        Private ReadOnly mY As Double
        Private ReadOnly mZ As Double

        Public Sub New(factor As Double)
            Me.New(factor, factor, factor)
        End Sub

        Public Sub New(xFactor As Double, yFactor As Double, zFactor As Double)
            mX = xFactor
            mY = yFactor
            mZ = zFactor
        End Sub

        Public ReadOnly Property XFactor As Double
            Get
                Return mX
            End Get
        End Property

        Public ReadOnly Property YFactor As Double
            Get
                Return mY
            End Get
        End Property

        Public ReadOnly Property ZFactor As Double
            Get
                Return mZ
            End Get
        End Property

        Public Overrides Function ToString() As String
            Return String.Format(System.Globalization.CultureInfo.InvariantCulture, "({0},{1},{2})", mX, mY, mZ)
        End Function
    End Structure

    ''' <summary>A coordinate system: origin and three axes.</summary>
    Partial Public Structure CoordinateSystem3d
        Private ReadOnly mOrigin As Point3d
        Private ReadOnly mXaxis As Vector3d
        Private ReadOnly mYaxis As Vector3d
        Private ReadOnly mZaxis As Vector3d

        Public Sub New(origin As Point3d, xAxis As Vector3d, yAxis As Vector3d)
            Me.New(origin, xAxis, yAxis, xAxis.CrossProduct(yAxis))
        End Sub

        Friend Sub New(origin As Point3d, xAxis As Vector3d, yAxis As Vector3d, zAxis As Vector3d)
            mOrigin = origin
            mXaxis = xAxis
            mYaxis = yAxis
            mZaxis = zAxis
        End Sub

        Public ReadOnly Property Origin As Point3d
            Get
                Return mOrigin
            End Get
        End Property

        Public ReadOnly Property Xaxis As Vector3d
            Get
                Return mXaxis
            End Get
        End Property

        Public ReadOnly Property Yaxis As Vector3d
            Get
                Return mYaxis
            End Get
        End Property

        Public ReadOnly Property Zaxis As Vector3d
            Get
                Return mZaxis
            End Get
        End Property
    End Structure

    ''' <summary>An unbounded line through a point along a direction.</summary>
    Partial Public Class Line3d
        Private ReadOnly mPoint As Point3d
        Private ReadOnly mDirection As Vector3d

        Public Sub New(point1 As Point3d, point2 As Point3d)
            Me.New(point1, point1.GetVectorTo(point2))
        End Sub

        Public Sub New(point As Point3d, direction As Vector3d)
            If direction.IsZeroLength() Then Throw New System.ArgumentException("A line needs two distinct points.")
            mPoint = point
            mDirection = direction
        End Sub

        Public ReadOnly Property PointOnLine As Point3d
            Get
                Return mPoint
            End Get
        End Property

        Public ReadOnly Property Direction As Vector3d
            Get
                Return mDirection
            End Get
        End Property
    End Class

    ''' <summary>A plane through a point with a normal.</summary>
    Partial Public Class Plane
        Private ReadOnly mPoint As Point3d
        Private ReadOnly mNormal As Vector3d

        Public Sub New()
            Me.New(Point3d.Origin, Vector3d.ZAxis)
        End Sub

        Public Sub New(origin As Point3d, normal As Vector3d)
            If normal.IsZeroLength() Then Throw New System.ArgumentException("A plane needs a normal.")
            mPoint = origin
            mNormal = normal.GetNormal()
        End Sub

        Public ReadOnly Property PointOnPlane As Point3d
            Get
                Return mPoint
            End Get
        End Property

        Public ReadOnly Property Normal As Vector3d
            Get
                Return mNormal
            End Get
        End Property
    End Class

    ''' <summary>
    ''' A 4x4 matrix acting on column points (p' = M·p, translation in the last column). A default
    ''' (never assigned) matrix acts as the identity. A * B applies B first, then A.
    ''' </summary>
    Partial Public Structure Matrix3d
        Private ReadOnly mValues As Double()

        ''' <summary>Sixteen values, row by row.</summary>
        Public Sub New(values As Double())
            If values Is Nothing OrElse values.Length <> 16 Then Throw New System.ArgumentException("A matrix needs 16 values.")
            mValues = CType(values.Clone(), Double())
        End Sub

        Default Public ReadOnly Property Item(row As Integer, column As Integer) As Double
            Get
                If mValues Is Nothing Then Return If(row = column, 1.0, 0.0)
                Return mValues(row * 4 + column)
            End Get
        End Property

        Public Function ToArray() As Double()
            Dim a(15) As Double
            For i As Integer = 0 To 15
                a(i) = Item(i \ 4, i Mod 4)
            Next
            Return a
        End Function

        Public Shared ReadOnly Property Identity As Matrix3d
            Get
                Return New Matrix3d(New Double() {1, 0, 0, 0, 0, 1, 0, 0, 0, 0, 1, 0, 0, 0, 0, 1})
            End Get
        End Property

        Public Shared Function Displacement(v As Vector3d) As Matrix3d
            Return New Matrix3d(New Double() {1, 0, 0, v.X, 0, 1, 0, v.Y, 0, 0, 1, v.Z, 0, 0, 0, 1})
        End Function

        ''' <summary>Uniform scaling about center.</summary>
        Public Shared Function Scaling(scale As Double, center As Point3d) As Matrix3d
            Return FromLinear(scale, 0, 0, 0, scale, 0, 0, 0, scale, center)
        End Function

        ''' <summary>Rotation by angle (radians, right-handed about axis) around center.</summary>
        Public Shared Function Rotation(angle As Double, axis As Vector3d, center As Point3d) As Matrix3d
            If axis.IsZeroLength() Then Throw New System.ArgumentException("A rotation needs an axis.")
            Dim u As Vector3d = axis.GetNormal()
            Dim c As Double = System.Math.Cos(angle)
            Dim s As Double = System.Math.Sin(angle)
            Dim t As Double = 1 - c
            Return FromLinear(t * u.X * u.X + c, t * u.X * u.Y - s * u.Z, t * u.X * u.Z + s * u.Y,
                              t * u.X * u.Y + s * u.Z, t * u.Y * u.Y + c, t * u.Y * u.Z - s * u.X,
                              t * u.X * u.Z - s * u.Y, t * u.Y * u.Z + s * u.X, t * u.Z * u.Z + c, center)
        End Function

        ''' <summary>Mirror image relative to a line: each point goes to the far side of its foot on the line (a half turn about it).</summary>
        Public Shared Function Mirroring(line As Line3d) As Matrix3d
            Dim d As Vector3d = line.Direction.GetNormal()
            Return FromLinear(2 * d.X * d.X - 1, 2 * d.X * d.Y, 2 * d.X * d.Z,
                              2 * d.Y * d.X, 2 * d.Y * d.Y - 1, 2 * d.Y * d.Z,
                              2 * d.Z * d.X, 2 * d.Z * d.Y, 2 * d.Z * d.Z - 1, line.PointOnLine)
        End Function

        ''' <summary>Mirror image relative to a plane.</summary>
        Public Shared Function Mirroring(plane As Plane) As Matrix3d
            Dim n As Vector3d = plane.Normal
            Return FromLinear(1 - 2 * n.X * n.X, -2 * n.X * n.Y, -2 * n.X * n.Z,
                              -2 * n.Y * n.X, 1 - 2 * n.Y * n.Y, -2 * n.Y * n.Z,
                              -2 * n.Z * n.X, -2 * n.Z * n.Y, 1 - 2 * n.Z * n.Z, plane.PointOnPlane)
        End Function

        ''' <summary>Maps the world system onto the given one (origin and axes as columns).</summary>
        Public Shared Function AlignCoordinateSystem(cs As CoordinateSystem3d) As Matrix3d
            Return New Matrix3d(New Double() {cs.Xaxis.X, cs.Yaxis.X, cs.Zaxis.X, cs.Origin.X,
                                              cs.Xaxis.Y, cs.Yaxis.Y, cs.Zaxis.Y, cs.Origin.Y,
                                              cs.Xaxis.Z, cs.Yaxis.Z, cs.Zaxis.Z, cs.Origin.Z,
                                              0, 0, 0, 1})
        End Function

        ' The linear part L acting about a fixed point c: p' = c + L·(p - c).
        Private Shared Function FromLinear(a00 As Double, a01 As Double, a02 As Double,
                                           a10 As Double, a11 As Double, a12 As Double,
                                           a20 As Double, a21 As Double, a22 As Double, c As Point3d) As Matrix3d
            Return New Matrix3d(New Double() {
                a00, a01, a02, c.X - (a00 * c.X + a01 * c.Y + a02 * c.Z),
                a10, a11, a12, c.Y - (a10 * c.X + a11 * c.Y + a12 * c.Z),
                a20, a21, a22, c.Z - (a20 * c.X + a21 * c.Y + a22 * c.Z),
                0, 0, 0, 1})
        End Function

        Public Shared Operator *(a As Matrix3d, b As Matrix3d) As Matrix3d
            Dim r(15) As Double
            For i As Integer = 0 To 3
                For j As Integer = 0 To 3
                    Dim sum As Double = 0
                    For k As Integer = 0 To 3
                        sum += a(i, k) * b(k, j)
                    Next
                    r(i * 4 + j) = sum
                Next
            Next
            Return New Matrix3d(r)
        End Operator

        ''' <summary>Me * right: right is applied first.</summary>
        Public Function PostMultiplyBy(right As Matrix3d) As Matrix3d
            Return Me * right
        End Function

        ''' <summary>left * Me: Me is applied first.</summary>
        Public Function PreMultiplyBy(left As Matrix3d) As Matrix3d
            Return left * Me
        End Function

        Public ReadOnly Property Translation As Vector3d
            Get
                Return New Vector3d(Item(0, 3), Item(1, 3), Item(2, 3))
            End Get
        End Property

        ''' <summary>Determinant of the 3x3 linear part; negative for a mirroring.</summary>
        Public ReadOnly Property Determinant As Double
            Get
                Return Item(0, 0) * (Item(1, 1) * Item(2, 2) - Item(1, 2) * Item(2, 1)) -
                       Item(0, 1) * (Item(1, 0) * Item(2, 2) - Item(1, 2) * Item(2, 0)) +
                       Item(0, 2) * (Item(1, 0) * Item(2, 1) - Item(1, 1) * Item(2, 0))
            End Get
        End Property

        Public ReadOnly Property CoordinateSystem3d As CoordinateSystem3d
            Get
                Return New CoordinateSystem3d(New Point3d(Item(0, 3), Item(1, 3), Item(2, 3)),
                                              New Vector3d(Item(0, 0), Item(1, 0), Item(2, 0)),
                                              New Vector3d(Item(0, 1), Item(1, 1), Item(2, 1)),
                                              New Vector3d(Item(0, 2), Item(1, 2), Item(2, 2)))
            End Get
        End Property

        ''' <summary>Gauss-Jordan inverse with partial pivoting; throws for a singular matrix.</summary>
        Public Function Inverse() As Matrix3d
            Dim a(,) As Double = New Double(3, 7) {}
            For i As Integer = 0 To 3
                For j As Integer = 0 To 3
                    a(i, j) = Item(i, j)
                Next
                a(i, 4 + i) = 1
            Next
            For col As Integer = 0 To 3
                Dim pivot As Integer = col
                For r As Integer = col + 1 To 3
                    If System.Math.Abs(a(r, col)) > System.Math.Abs(a(pivot, col)) Then pivot = r
                Next
                If System.Math.Abs(a(pivot, col)) < 0.000000000001 Then Throw New System.InvalidOperationException("The matrix is singular.")
                If pivot <> col Then
                    For j As Integer = 0 To 7
                        Dim tmp As Double = a(col, j)
                        a(col, j) = a(pivot, j)
                        a(pivot, j) = tmp
                    Next
                End If
                Dim p As Double = a(col, col)
                For j As Integer = 0 To 7
                    a(col, j) /= p
                Next
                For r As Integer = 0 To 3
                    If r <> col AndAlso a(r, col) <> 0 Then
                        Dim f As Double = a(r, col)
                        For j As Integer = 0 To 7
                            a(r, j) -= f * a(col, j)
                        Next
                    End If
                Next
            Next
            Dim v(15) As Double
            For i As Integer = 0 To 3
                For j As Integer = 0 To 3
                    v(i * 4 + j) = a(i, 4 + j)
                Next
            Next
            Return New Matrix3d(v)
        End Function

        Public Function IsEqualTo(m As Matrix3d) As Boolean
            For i As Integer = 0 To 3
                For j As Integer = 0 To 3
                    If System.Math.Abs(Item(i, j) - m(i, j)) > Tolerance.Global.EqualVector Then Return False
                Next
            Next
            Return True
        End Function

        Public Overrides Function ToString() As String
            Return "(" & String.Join(",", System.Array.ConvertAll(ToArray(), Function(d) d.ToString(System.Globalization.CultureInfo.InvariantCulture))) & ")"
        End Function
    End Structure

    ''' <summary>An ordered list of points; IntersectWith appends what it finds to one.</summary>
    Partial Public Class Point3dCollection
        Inherits System.Collections.ObjectModel.Collection(Of Point3d)

        ''' <summary>
        ''' Unlike the host's Point3dCollection, which derives from DisposableWrapper and wraps
        ''' native memory, this one is a plain managed Collection(Of Point3d), so it has no Dispose
        ''' and nothing to release.
        ''' </summary>
        Public Sub New()
        End Sub

        Public Sub New(points As Point3d())
            For Each p As Point3d In points
                Add(p)
            Next
        End Sub
    End Class

    ''' <summary>
    ''' Plane geometry (XY, Z of the first operand) for the entities' IntersectWith. A piece is a
    ''' segment or a counter-clockwise arc (a full circle spans 2π); extending turns a segment into
    ''' its unbounded line and an arc into its whole circle.
    ''' </summary>
    Friend Class CurvePiece
        Public IsArc As Boolean
        Public StartPoint As Point3d
        Public EndPoint As Point3d
        Public Center As Point3d
        Public Radius As Double
        Public StartAngle As Double
        Public EndAngle As Double

        Public Shared Function Segment(p1 As Point3d, p2 As Point3d) As CurvePiece
            Return New CurvePiece With {.StartPoint = p1, .EndPoint = p2}
        End Function

        Public Shared Function Arc(center As Point3d, radius As Double, startAngle As Double, endAngle As Double) As CurvePiece
            Dim sa As Double = GeometryMath.NormalizeAngle(startAngle)
            Dim ea As Double = GeometryMath.NormalizeAngle(endAngle)
            If ea <= sa Then ea += 2 * System.Math.PI
            Return New CurvePiece With {.IsArc = True, .Center = center, .Radius = radius, .StartAngle = sa, .EndAngle = ea}
        End Function

        Public Shared Function Circle(center As Point3d, radius As Double) As CurvePiece
            Return New CurvePiece With {.IsArc = True, .Center = center, .Radius = radius, .StartAngle = 0, .EndAngle = 2 * System.Math.PI}
        End Function

        ''' <summary>A polyline segment from p1 to p2 with the given bulge (tan of a quarter of the arc's angle, positive counter-clockwise).</summary>
        Public Shared Function FromBulge(p1 As Point3d, p2 As Point3d, bulge As Double) As CurvePiece
            If System.Math.Abs(bulge) < 0.000000001 OrElse p1.IsEqualTo(p2) Then Return Segment(p1, p2)
            Dim chord As Double = System.Math.Sqrt((p2.X - p1.X) ^ 2 + (p2.Y - p1.Y) ^ 2)
            Dim theta As Double = 4 * System.Math.Atan(bulge)
            Dim radius As Double = chord / (2 * System.Math.Sin(System.Math.Abs(theta) / 2))
            ' Signed distance from the chord's midpoint to the centre, to the left of p1->p2.
            Dim h As Double = chord / 2 * (1 - bulge * bulge) / (2 * bulge)
            Dim mx As Double = (p1.X + p2.X) / 2, my As Double = (p1.Y + p2.Y) / 2
            Dim nx As Double = -(p2.Y - p1.Y) / chord, ny As Double = (p2.X - p1.X) / chord
            Dim c As New Point3d(mx + nx * h, my + ny * h, p1.Z)
            Dim a1 As Double = System.Math.Atan2(p1.Y - c.Y, p1.X - c.X)
            Dim a2 As Double = System.Math.Atan2(p2.Y - c.Y, p2.X - c.X)
            If bulge > 0 Then Return Arc(c, radius, a1, a2)
            Return Arc(c, radius, a2, a1)
        End Function

        Public ReadOnly Property IsFullCircle As Boolean
            Get
                Return IsArc AndAlso EndAngle - StartAngle >= 2 * System.Math.PI - 0.000000001
            End Get
        End Property
    End Class

    Friend Module GeometryMath
        Private Const Eps As Double = 0.000000001

        Public Function NormalizeAngle(a As Double) As Double
            Dim t As Double = 2 * System.Math.PI
            a = a Mod t
            If a < 0 Then a += t
            Return a
        End Function

        ''' <summary>Points common to both pieces (each extended when asked), without duplicates.</summary>
        Public Function Intersect(a As CurvePiece, b As CurvePiece, extendA As Boolean, extendB As Boolean) As System.Collections.Generic.List(Of Point3d)
            Dim z As Double = If(a.IsArc, a.Center.Z, a.StartPoint.Z)
            Dim candidates As New System.Collections.Generic.List(Of Point3d)
            If Not a.IsArc AndAlso Not b.IsArc Then
                candidates = LineLine(a, b, z)
            ElseIf Not a.IsArc Then
                candidates = LineCircle(a, b, z)
            ElseIf Not b.IsArc Then
                candidates = LineCircle(b, a, z)
            Else
                candidates = CircleCircle(a, b, z)
            End If
            Dim result As New System.Collections.Generic.List(Of Point3d)
            For Each p As Point3d In candidates
                If (extendA OrElse IsOnPiece(a, p)) AndAlso (extendB OrElse IsOnPiece(b, p)) Then
                    If Not result.Exists(Function(q) q.IsEqualTo(p, New Tolerance(Eps, 0.0000001))) Then result.Add(p)
                End If
            Next
            Return result
        End Function

        ''' <summary>True when p (taken in XY) lies on the bounded piece.</summary>
        Public Function IsOnPiece(piece As CurvePiece, p As Point3d) As Boolean
            If piece.IsArc Then
                Dim d As Double = System.Math.Sqrt((p.X - piece.Center.X) ^ 2 + (p.Y - piece.Center.Y) ^ 2)
                If System.Math.Abs(d - piece.Radius) > 0.000001 * System.Math.Max(1.0, piece.Radius) Then Return False
                If piece.IsFullCircle Then Return True
                Dim ang As Double = NormalizeAngle(System.Math.Atan2(p.Y - piece.Center.Y, p.X - piece.Center.X))
                If ang < piece.StartAngle - 0.0000001 Then ang += 2 * System.Math.PI
                Return ang <= piece.EndAngle + 0.0000001
            End If
            Dim dx As Double = piece.EndPoint.X - piece.StartPoint.X, dy As Double = piece.EndPoint.Y - piece.StartPoint.Y
            Dim len2 As Double = dx * dx + dy * dy
            If len2 = 0 Then Return System.Math.Abs(p.X - piece.StartPoint.X) < 0.0000001 AndAlso System.Math.Abs(p.Y - piece.StartPoint.Y) < 0.0000001
            Dim t As Double = ((p.X - piece.StartPoint.X) * dx + (p.Y - piece.StartPoint.Y) * dy) / len2
            Dim tolT As Double = 0.0000001 / System.Math.Sqrt(len2)
            Return t >= -tolT AndAlso t <= 1 + tolT
        End Function

        Private Function LineLine(a As CurvePiece, b As CurvePiece, z As Double) As System.Collections.Generic.List(Of Point3d)
            Dim r As New System.Collections.Generic.List(Of Point3d)
            Dim d1x As Double = a.EndPoint.X - a.StartPoint.X, d1y As Double = a.EndPoint.Y - a.StartPoint.Y
            Dim d2x As Double = b.EndPoint.X - b.StartPoint.X, d2y As Double = b.EndPoint.Y - b.StartPoint.Y
            Dim den As Double = d1x * d2y - d1y * d2x
            Dim ex As Double = b.StartPoint.X - a.StartPoint.X, ey As Double = b.StartPoint.Y - a.StartPoint.Y
            Dim scale As Double = System.Math.Sqrt(d1x * d1x + d1y * d1y) * System.Math.Sqrt(d2x * d2x + d2y * d2y)
            If scale = 0 Then Return r
            If System.Math.Abs(den) <= Eps * scale Then
                ' Parallel: collinear overlapping segments meet at the ends that lie on the other one.
                If System.Math.Abs(ex * d1y - ey * d1x) <= 0.0000001 * System.Math.Sqrt(d1x * d1x + d1y * d1y) Then
                    For Each p As Point3d In New Point3d() {a.StartPoint, a.EndPoint, b.StartPoint, b.EndPoint}
                        r.Add(New Point3d(p.X, p.Y, z))
                    Next
                End If
                Return r
            End If
            Dim t As Double = (ex * d2y - ey * d2x) / den
            r.Add(New Point3d(a.StartPoint.X + t * d1x, a.StartPoint.Y + t * d1y, z))
            Return r
        End Function

        Private Function LineCircle(l As CurvePiece, c As CurvePiece, z As Double) As System.Collections.Generic.List(Of Point3d)
            Dim r As New System.Collections.Generic.List(Of Point3d)
            Dim dx As Double = l.EndPoint.X - l.StartPoint.X, dy As Double = l.EndPoint.Y - l.StartPoint.Y
            Dim len As Double = System.Math.Sqrt(dx * dx + dy * dy)
            If len = 0 Then Return r
            Dim ux As Double = dx / len, uy As Double = dy / len
            ' Foot of the perpendicular from the centre onto the line.
            Dim s As Double = (c.Center.X - l.StartPoint.X) * ux + (c.Center.Y - l.StartPoint.Y) * uy
            Dim fx As Double = l.StartPoint.X + s * ux, fy As Double = l.StartPoint.Y + s * uy
            Dim dist As Double = System.Math.Sqrt((fx - c.Center.X) ^ 2 + (fy - c.Center.Y) ^ 2)
            Dim tol As Double = 0.000001 * System.Math.Max(1.0, c.Radius)
            If dist > c.Radius + tol Then Return r
            If System.Math.Abs(dist - c.Radius) <= tol Then
                r.Add(New Point3d(fx, fy, z))
                Return r
            End If
            Dim h As Double = System.Math.Sqrt(c.Radius * c.Radius - dist * dist)
            r.Add(New Point3d(fx - h * ux, fy - h * uy, z))
            r.Add(New Point3d(fx + h * ux, fy + h * uy, z))
            Return r
        End Function

        Private Function CircleCircle(a As CurvePiece, b As CurvePiece, z As Double) As System.Collections.Generic.List(Of Point3d)
            Dim r As New System.Collections.Generic.List(Of Point3d)
            Dim dx As Double = b.Center.X - a.Center.X, dy As Double = b.Center.Y - a.Center.Y
            Dim d As Double = System.Math.Sqrt(dx * dx + dy * dy)
            Dim tol As Double = 0.000001 * System.Math.Max(1.0, System.Math.Max(a.Radius, b.Radius))
            If d <= tol Then Return r ' concentric: none, or the same circle with no single point
            If d > a.Radius + b.Radius + tol OrElse d < System.Math.Abs(a.Radius - b.Radius) - tol Then Return r
            Dim along As Double = (a.Radius * a.Radius - b.Radius * b.Radius + d * d) / (2 * d)
            Dim h2 As Double = a.Radius * a.Radius - along * along
            Dim mx As Double = a.Center.X + along * dx / d, my As Double = a.Center.Y + along * dy / d
            If h2 <= tol * tol OrElse System.Math.Abs(d - (a.Radius + b.Radius)) <= tol OrElse System.Math.Abs(d - System.Math.Abs(a.Radius - b.Radius)) <= tol Then
                r.Add(New Point3d(mx, my, z))
                Return r
            End If
            Dim h As Double = System.Math.Sqrt(h2)
            r.Add(New Point3d(mx - h * dy / d, my + h * dx / d, z))
            r.Add(New Point3d(mx + h * dy / d, my - h * dx / d, z))
            Return r
        End Function

        ''' <summary>
        ''' The matrix of a block insertion: scale (per axis), then rotate about the normal, then move
        ''' to position. For an XY insertion the normal is the Z axis.
        ''' </summary>
        Public Function InsertionTransform(position As Point3d, rotation As Double, scale As Scale3d, normal As Vector3d) As Matrix3d
            Dim s As New Matrix3d(New Double() {scale.XFactor, 0, 0, 0, 0, scale.YFactor, 0, 0, 0, 0, scale.ZFactor, 0, 0, 0, 0, 1})
            Dim rot As Matrix3d = Matrix3d.Rotation(rotation, Vector3d.ZAxis, Point3d.Origin)
            Dim ocs As Matrix3d = Matrix3d.Identity
            If Not normal.IsZeroLength() AndAlso Not normal.GetNormal().IsEqualTo(Vector3d.ZAxis, New Tolerance(0.000000001, 0.000000001)) Then
                ocs = Matrix3d.Rotation(Vector3d.ZAxis.GetAngleTo(normal), Vector3d.ZAxis.CrossProduct(normal), Point3d.Origin)
            End If
            Return Matrix3d.Displacement(position.GetAsVector()) * ocs * rot * s
        End Function

        ''' <summary>
        ''' Splits the XY part of a transform into the rotation of the X axis and the scale factors
        ''' it applies; a mirroring (negative determinant) shows as a negative Y factor.
        ''' </summary>
        Public Sub DecomposeXY(m As Matrix3d, ByRef rotation As Double, ByRef xFactor As Double, ByRef yFactor As Double, ByRef zFactor As Double)
            Dim xa As Vector3d = New Vector3d(1, 0, 0).TransformBy(m)
            Dim ya As Vector3d = New Vector3d(0, 1, 0).TransformBy(m)
            Dim za As Vector3d = New Vector3d(0, 0, 1).TransformBy(m)
            rotation = NormalizeAngle(System.Math.Atan2(xa.Y, xa.X))
            xFactor = System.Math.Sqrt(xa.X * xa.X + xa.Y * xa.Y)
            yFactor = System.Math.Sqrt(ya.X * ya.X + ya.Y * ya.Y)
            zFactor = za.Length
            If xa.X * ya.Y - xa.Y * ya.X < 0 Then
                ' A mirrored insertion is kept as the host keeps it: a negative X factor.
                xFactor = -xFactor
                rotation = NormalizeAngle(System.Math.Atan2(-xa.Y, -xa.X))
            End If
        End Sub
    End Module

End Namespace

Namespace Autodesk.AutoCAD.DatabaseServices

    ''' <summary>
    ''' An axis-aligned box. A new (empty) one reads as two origin points; the first AddPoint or
    ''' AddExtents sets it, later ones grow it.
    ''' </summary>
    Partial Public Structure Extents3d
        Private mMin As Autodesk.AutoCAD.Geometry.Point3d
        Private mMax As Autodesk.AutoCAD.Geometry.Point3d
        Private mIsSet As Boolean

        Public Sub New(min As Autodesk.AutoCAD.Geometry.Point3d, max As Autodesk.AutoCAD.Geometry.Point3d)
            mMin = min
            mMax = max
            mIsSet = True
        End Sub

        Public ReadOnly Property MinPoint As Autodesk.AutoCAD.Geometry.Point3d
            Get
                Return mMin
            End Get
        End Property

        Public ReadOnly Property MaxPoint As Autodesk.AutoCAD.Geometry.Point3d
            Get
                Return mMax
            End Get
        End Property

        Public Sub AddPoint(p As Autodesk.AutoCAD.Geometry.Point3d)
            If Not mIsSet Then
                mMin = p
                mMax = p
                mIsSet = True
                Return
            End If
            mMin = New Autodesk.AutoCAD.Geometry.Point3d(System.Math.Min(mMin.X, p.X), System.Math.Min(mMin.Y, p.Y), System.Math.Min(mMin.Z, p.Z))
            mMax = New Autodesk.AutoCAD.Geometry.Point3d(System.Math.Max(mMax.X, p.X), System.Math.Max(mMax.Y, p.Y), System.Math.Max(mMax.Z, p.Z))
        End Sub

        Public Sub AddExtents(other As Extents3d)
            If Not other.mIsSet Then Return
            AddPoint(other.MinPoint)
            AddPoint(other.MaxPoint)
        End Sub

        ''' <summary>Replaces the box by the bounds of its eight corners transformed by m.</summary>
        Public Sub TransformBy(m As Autodesk.AutoCAD.Geometry.Matrix3d)
            If Not mIsSet Then Return
            Dim a As Autodesk.AutoCAD.Geometry.Point3d = mMin, b As Autodesk.AutoCAD.Geometry.Point3d = mMax
            mIsSet = False
            For i As Integer = 0 To 7
                Dim corner As New Autodesk.AutoCAD.Geometry.Point3d(If((i And 1) = 0, a.X, b.X), If((i And 2) = 0, a.Y, b.Y), If((i And 4) = 0, a.Z, b.Z))
                AddPoint(corner.TransformBy(m))
            Next
        End Sub

        Public Overrides Function ToString() As String
            Return "(" & mMin.ToString() & "," & mMax.ToString() & ")"
        End Function
    End Structure

End Namespace
