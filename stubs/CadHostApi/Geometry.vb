' Stand-in for the CAD host's API (Teigha.Geometry): plain 2D/3D geometry with real math.
Namespace Teigha.Geometry

    <Serializable>
    Public Class Tolerance
        Public Property EqualPoint As Double = 0.0000000001
        Public Shared ReadOnly Property [Global] As New Tolerance
    End Class

    <Serializable>
    Public Structure Point2d
        Public ReadOnly Property X As Double
        Public ReadOnly Property Y As Double
        Public Sub New(x As Double, y As Double)
            Me.X = x : Me.Y = y
        End Sub
        Public Shared ReadOnly Property Origin As Point2d
            Get
                Return New Point2d(0, 0)
            End Get
        End Property
        Public Function IsEqualTo(other As Point2d) As Boolean
            Return Math.Sqrt((X - other.X) ^ 2 + (Y - other.Y) ^ 2) <= Tolerance.Global.EqualPoint
        End Function
        Public Overrides Function ToString() As String
            Return "(" & X.ToString(Globalization.CultureInfo.InvariantCulture) & "," & Y.ToString(Globalization.CultureInfo.InvariantCulture) & ")"
        End Function
    End Structure

    <Serializable>
    Public Structure Point3d
        Public ReadOnly Property X As Double
        Public ReadOnly Property Y As Double
        Public ReadOnly Property Z As Double
        Public Sub New(x As Double, y As Double, z As Double)
            Me.X = x : Me.Y = y : Me.Z = z
        End Sub
        Public Shared ReadOnly Property Origin As Point3d
            Get
                Return New Point3d(0, 0, 0)
            End Get
        End Property
        Public Function IsEqualTo(other As Point3d) As Boolean
            Return (Me - other).Length <= Tolerance.Global.EqualPoint
        End Function
        Public Function Convert2d(plane As Plane) As Point2d
            Return New Point2d(X - plane.Origin.X, Y - plane.Origin.Y)
        End Function
        Public Function TransformBy(m As Matrix3d) As Point3d
            Return m.Apply(X, Y, Z, 1)
        End Function
        Public Shared Operator -(a As Point3d, b As Point3d) As Vector3d
            Return New Vector3d(a.X - b.X, a.Y - b.Y, a.Z - b.Z)
        End Operator
        Public Shared Operator +(a As Point3d, v As Vector3d) As Point3d
            Return New Point3d(a.X + v.X, a.Y + v.Y, a.Z + v.Z)
        End Operator
        Public Shared Operator =(a As Point3d, b As Point3d) As Boolean
            Return a.IsEqualTo(b)
        End Operator
        Public Shared Operator <>(a As Point3d, b As Point3d) As Boolean
            Return Not a.IsEqualTo(b)
        End Operator
        Public Overrides Function Equals(obj As Object) As Boolean
            Return TypeOf obj Is Point3d AndAlso IsEqualTo(CType(obj, Point3d))
        End Function
        Public Overrides Function GetHashCode() As Integer
            Return 0
        End Function
        Public Overrides Function ToString() As String
            Dim c = Globalization.CultureInfo.InvariantCulture
            Return "(" & X.ToString(c) & "," & Y.ToString(c) & "," & Z.ToString(c) & ")"
        End Function
    End Structure

    <Serializable>
    Public Structure Vector2d
        Public ReadOnly Property X As Double
        Public ReadOnly Property Y As Double
        Public Sub New(x As Double, y As Double)
            Me.X = x : Me.Y = y
        End Sub
        Public Function RotateBy(angle As Double) As Vector2d
            Return New Vector2d(X * Math.Cos(angle) - Y * Math.Sin(angle), X * Math.Sin(angle) + Y * Math.Cos(angle))
        End Function
    End Structure

    <Serializable>
    Public Structure Vector3d
        Public ReadOnly Property X As Double
        Public ReadOnly Property Y As Double
        Public ReadOnly Property Z As Double
        Public Sub New(x As Double, y As Double, z As Double)
            Me.X = x : Me.Y = y : Me.Z = z
        End Sub
        Public ReadOnly Property Length As Double
            Get
                Return Math.Sqrt(X * X + Y * Y + Z * Z)
            End Get
        End Property
        Public Shared ReadOnly Property ZAxis As Vector3d
            Get
                Return New Vector3d(0, 0, 1)
            End Get
        End Property
        Public Function TransformBy(m As Matrix3d) As Vector3d
            Dim p = m.Apply(X, Y, Z, 0)
            Return New Vector3d(p.X, p.Y, p.Z)
        End Function
    End Structure

    ''' <summary>A 4x4 affine transform, row-major, applied to column vectors.</summary>
    <Serializable>
    Public Structure Matrix3d
        Private ReadOnly pM As Double(,)
        Private Sub New(m As Double(,))
            pM = m
        End Sub
        Private ReadOnly Property M As Double(,)
            Get
                Return If(pM, New Double(,) {{1, 0, 0, 0}, {0, 1, 0, 0}, {0, 0, 1, 0}, {0, 0, 0, 1}})
            End Get
        End Property
        Public Shared ReadOnly Property Identity As Matrix3d
            Get
                Return New Matrix3d(Nothing)
            End Get
        End Property
        Public Shared Function Displacement(v As Vector3d) As Matrix3d
            Return New Matrix3d(New Double(,) {{1, 0, 0, v.X}, {0, 1, 0, v.Y}, {0, 0, 1, v.Z}, {0, 0, 0, 1}})
        End Function
        ''' <summary>Rotation about an axis parallel to Z through center (the plan view's rotations).</summary>
        Public Shared Function Rotation(angle As Double, axis As Vector3d, center As Point3d) As Matrix3d
            Dim c = Math.Cos(angle), s = Math.Sin(angle)
            ' Only the sign of axis.Z is used here, so every rotation in this stub turns about a
            ' line parallel to Z through center, reversed when Z is negative; Teigha's
            ' Matrix3d.Rotation turns about the axis as given, whatever its direction.
            If axis.Z < 0 Then s = -s
            Dim r As New Matrix3d(New Double(,) {{c, -s, 0, 0}, {s, c, 0, 0}, {0, 0, 1, 0}, {0, 0, 0, 1}})
            Return Displacement(center - Point3d.Origin) * r * Displacement(Point3d.Origin - center)
        End Function
        Public Shared Function Scaling(s As Scale3d) As Matrix3d
            Return New Matrix3d(New Double(,) {{s.X, 0, 0, 0}, {0, s.Y, 0, 0}, {0, 0, s.Z, 0}, {0, 0, 0, 1}})
        End Function
        Public Shared Operator *(a As Matrix3d, b As Matrix3d) As Matrix3d
            Dim r(3, 3) As Double
            For i = 0 To 3
                For j = 0 To 3
                    For k = 0 To 3
                        r(i, j) += a.M(i, k) * b.M(k, j)
                    Next
                Next
            Next
            Return New Matrix3d(r)
        End Operator
        Friend Function Apply(x As Double, y As Double, z As Double, w As Double) As Point3d
            Dim m = Me.M
            Return New Point3d(m(0, 0) * x + m(0, 1) * y + m(0, 2) * z + m(0, 3) * w,
                               m(1, 0) * x + m(1, 1) * y + m(1, 2) * z + m(1, 3) * w,
                               m(2, 0) * x + m(2, 1) * y + m(2, 2) * z + m(2, 3) * w)
        End Function
        ''' <summary>Gauss-Jordan inverse; throws for a singular matrix.</summary>
        Public ReadOnly Property Inverse As Matrix3d
            Get
                Dim a = CType(M.Clone, Double(,))
                Dim r = CType(Identity.M.Clone, Double(,))
                For col = 0 To 3
                    Dim piv = col
                    For row = col + 1 To 3
                        If Math.Abs(a(row, col)) > Math.Abs(a(piv, col)) Then piv = row
                    Next
                    If Math.Abs(a(piv, col)) < 1.0E-300 Then Throw New InvalidOperationException("Matrix is singular")
                    For k = 0 To 3
                        Dim t = a(col, k) : a(col, k) = a(piv, k) : a(piv, k) = t
                        t = r(col, k) : r(col, k) = r(piv, k) : r(piv, k) = t
                    Next
                    Dim d = a(col, col)
                    For k = 0 To 3
                        a(col, k) /= d : r(col, k) /= d
                    Next
                    For row = 0 To 3
                        If row <> col AndAlso a(row, col) <> 0 Then
                            Dim f = a(row, col)
                            For k = 0 To 3
                                a(row, k) -= f * a(col, k) : r(row, k) -= f * r(col, k)
                            Next
                        End If
                    Next
                Next
                Return New Matrix3d(r)
            End Get
        End Property
    End Structure

    <Serializable>
    Public Structure Extents3d
        Private pMin, pMax As Point3d
        Public Sub New(min As Point3d, max As Point3d)
            pMin = min : pMax = max
        End Sub
        Public ReadOnly Property MinPoint As Point3d
            Get
                Return pMin
            End Get
        End Property
        Public ReadOnly Property MaxPoint As Point3d
            Get
                Return pMax
            End Get
        End Property
        Public Sub AddPoint(p As Point3d)
            pMin = New Point3d(Math.Min(pMin.X, p.X), Math.Min(pMin.Y, p.Y), Math.Min(pMin.Z, p.Z))
            pMax = New Point3d(Math.Max(pMax.X, p.X), Math.Max(pMax.Y, p.Y), Math.Max(pMax.Z, p.Z))
        End Sub
        Public Sub AddExtents(e As Extents3d)
            AddPoint(e.MinPoint) : AddPoint(e.MaxPoint)
        End Sub
    End Structure

    <Serializable>
    Public Structure Scale3d
        Public ReadOnly Property X As Double
        Public ReadOnly Property Y As Double
        Public ReadOnly Property Z As Double
        Public Sub New(x As Double, y As Double, z As Double)
            Me.X = x : Me.Y = y : Me.Z = z
        End Sub
    End Structure

    ''' <summary>The XY plane through Origin (the only plane the callers use).</summary>
    <Serializable>
    Public Class Plane
        ''' <summary>
        ''' The origin is fixed at (0,0,0) and there is no normal, so every Plane in this stub is
        ''' the XY plane; Teigha's Plane can be built from any origin and normal.
        ''' </summary>
        Public ReadOnly Property Origin As Point3d = Point3d.Origin
    End Class

End Namespace
