' Stand-in for the CAD host's managed API (Autodesk.AutoCAD.Geometry): real vector and matrix math, written from the plug-in's calls.
Imports System
Imports System.Globalization

Namespace Autodesk.AutoCAD.Geometry

#Region "Points and vectors"

    ''' <summary>3D point.</summary>
    Public Structure Point3d
        Private ReadOnly _x As Double, _y As Double, _z As Double
        Public Shared ReadOnly Origin As New Point3d(0, 0, 0)

        Public Sub New(x As Double, y As Double, z As Double)
            _x = x : _y = y : _z = z
        End Sub
        Public ReadOnly Property X As Double
            Get
                Return _x
            End Get
        End Property
        Public ReadOnly Property Y As Double
            Get
                Return _y
            End Get
        End Property
        Public ReadOnly Property Z As Double
            Get
                Return _z
            End Get
        End Property

        Public Function DistanceTo(pt As Point3d) As Double
            Return GetVectorTo(pt).Length
        End Function
        Public Function GetVectorTo(pt As Point3d) As Vector3d
            Return New Vector3d(pt._x - _x, pt._y - _y, pt._z - _z)
        End Function
        Public Function Add(v As Vector3d) As Point3d
            Return New Point3d(_x + v.X, _y + v.Y, _z + v.Z)
        End Function
        ''' <summary>Full affine (with homogeneous divide when the last row is not 0,0,0,1).</summary>
        Public Function TransformBy(m As Matrix3d) As Point3d
            Dim nx = m(0, 0) * _x + m(0, 1) * _y + m(0, 2) * _z + m(0, 3)
            Dim ny = m(1, 0) * _x + m(1, 1) * _y + m(1, 2) * _z + m(1, 3)
            Dim nz = m(2, 0) * _x + m(2, 1) * _y + m(2, 2) * _z + m(2, 3)
            Dim w = m(3, 0) * _x + m(3, 1) * _y + m(3, 2) * _z + m(3, 3)
            If w <> 1.0 AndAlso w <> 0.0 Then Return New Point3d(nx / w, ny / w, nz / w)
            Return New Point3d(nx, ny, nz)
        End Function
        Public Function IsEqualTo(pt As Point3d) As Boolean
            Return DistanceTo(pt) <= 0.0000000001
        End Function

        Public Shared Operator +(p As Point3d, v As Vector3d) As Point3d
            Return p.Add(v)
        End Operator
        Public Shared Operator -(p As Point3d, v As Vector3d) As Point3d
            Return New Point3d(p._x - v.X, p._y - v.Y, p._z - v.Z)
        End Operator
        Public Shared Operator -(a As Point3d, b As Point3d) As Vector3d
            Return New Vector3d(a._x - b._x, a._y - b._y, a._z - b._z)
        End Operator
        Public Shared Operator =(a As Point3d, b As Point3d) As Boolean
            Return a._x = b._x AndAlso a._y = b._y AndAlso a._z = b._z
        End Operator
        Public Shared Operator <>(a As Point3d, b As Point3d) As Boolean
            Return Not (a = b)
        End Operator
        Public Overrides Function Equals(obj As Object) As Boolean
            Return TypeOf obj Is Point3d AndAlso Me = DirectCast(obj, Point3d)
        End Function
        Public Overrides Function GetHashCode() As Integer
            Return _x.GetHashCode() Xor (_y.GetHashCode() * 397) Xor (_z.GetHashCode() * 7919)
        End Function
        Public Overrides Function ToString() As String
            Return String.Format(CultureInfo.InvariantCulture, "({0},{1},{2})", _x, _y, _z)
        End Function
    End Structure

    ''' <summary>3D vector.</summary>
    Public Structure Vector3d
        Private ReadOnly _x As Double, _y As Double, _z As Double
        Public Shared ReadOnly XAxis As New Vector3d(1, 0, 0)
        Public Shared ReadOnly YAxis As New Vector3d(0, 1, 0)
        Public Shared ReadOnly ZAxis As New Vector3d(0, 0, 1)

        Public Sub New(x As Double, y As Double, z As Double)
            _x = x : _y = y : _z = z
        End Sub
        Public ReadOnly Property X As Double
            Get
                Return _x
            End Get
        End Property
        Public ReadOnly Property Y As Double
            Get
                Return _y
            End Get
        End Property
        Public ReadOnly Property Z As Double
            Get
                Return _z
            End Get
        End Property
        Public ReadOnly Property Length As Double
            Get
                Return Math.Sqrt(_x * _x + _y * _y + _z * _z)
            End Get
        End Property

        ''' <summary>Unit vector; a zero vector is returned unchanged.</summary>
        Public Function GetNormal() As Vector3d
            Dim l = Length
            If l = 0 Then Return Me
            Return New Vector3d(_x / l, _y / l, _z / l)
        End Function
        Public Function CrossProduct(v As Vector3d) As Vector3d
            Return New Vector3d(_y * v._z - _z * v._y, _z * v._x - _x * v._z, _x * v._y - _y * v._x)
        End Function
        Public Function DotProduct(v As Vector3d) As Double
            Return _x * v._x + _y * v._y + _z * v._z
        End Function
        ''' <summary>Linear part only (no translation).</summary>
        Public Function TransformBy(m As Matrix3d) As Vector3d
            Return New Vector3d(m(0, 0) * _x + m(0, 1) * _y + m(0, 2) * _z,
                                m(1, 0) * _x + m(1, 1) * _y + m(1, 2) * _z,
                                m(2, 0) * _x + m(2, 1) * _y + m(2, 2) * _z)
        End Function
        ''' <summary>Angle in [0, 2pi) from the plane's X axis (arbitrary axis rule) to the projection, CCW about the normal.</summary>
        Public Function AngleOnPlane(pl As Plane) As Double
            Dim n = pl.Normal.GetNormal()
            Dim xa As Vector3d
            If Math.Abs(n._x) < 1.0 / 64 AndAlso Math.Abs(n._y) < 1.0 / 64 Then
                xa = YAxis.CrossProduct(n).GetNormal()
            Else
                xa = ZAxis.CrossProduct(n).GetNormal()
            End If
            Dim ya = n.CrossProduct(xa)
            Dim p = Me - n * DotProduct(n)
            Dim a = Math.Atan2(p.DotProduct(ya), p.DotProduct(xa))
            If a < 0 Then a += 2 * Math.PI
            If a >= 2 * Math.PI Then a -= 2 * Math.PI
            Return a
        End Function

        Public Shared Operator +(a As Vector3d, b As Vector3d) As Vector3d
            Return New Vector3d(a._x + b._x, a._y + b._y, a._z + b._z)
        End Operator
        Public Shared Operator -(a As Vector3d, b As Vector3d) As Vector3d
            Return New Vector3d(a._x - b._x, a._y - b._y, a._z - b._z)
        End Operator
        Public Shared Operator -(a As Vector3d) As Vector3d
            Return New Vector3d(-a._x, -a._y, -a._z)
        End Operator
        Public Shared Operator *(a As Vector3d, d As Double) As Vector3d
            Return New Vector3d(a._x * d, a._y * d, a._z * d)
        End Operator
        Public Shared Operator /(a As Vector3d, d As Double) As Vector3d
            Return New Vector3d(a._x / d, a._y / d, a._z / d)
        End Operator
        Public Shared Operator =(a As Vector3d, b As Vector3d) As Boolean
            Return a._x = b._x AndAlso a._y = b._y AndAlso a._z = b._z
        End Operator
        Public Shared Operator <>(a As Vector3d, b As Vector3d) As Boolean
            Return Not (a = b)
        End Operator
        Public Overrides Function Equals(obj As Object) As Boolean
            Return TypeOf obj Is Vector3d AndAlso Me = DirectCast(obj, Vector3d)
        End Function
        Public Overrides Function GetHashCode() As Integer
            Return _x.GetHashCode() Xor (_y.GetHashCode() * 397) Xor (_z.GetHashCode() * 7919)
        End Function
        Public Overrides Function ToString() As String
            Return String.Format(CultureInfo.InvariantCulture, "({0},{1},{2})", _x, _y, _z)
        End Function
    End Structure

    Public Structure Scale3d
        Private ReadOnly _x As Double, _y As Double, _z As Double
        Public Sub New(x As Double, y As Double, z As Double)
            _x = x : _y = y : _z = z
        End Sub
        Public Sub New(factor As Double)
            Me.New(factor, factor, factor)
        End Sub
        Public ReadOnly Property X As Double
            Get
                Return _x
            End Get
        End Property
        Public ReadOnly Property Y As Double
            Get
                Return _y
            End Get
        End Property
        Public ReadOnly Property Z As Double
            Get
                Return _z
            End Get
        End Property
    End Structure

    Public Structure CoordinateSystem3d
        Private ReadOnly _o As Point3d, _x As Vector3d, _y As Vector3d, _z As Vector3d
        Public Sub New(origin As Point3d, xAxis As Vector3d, yAxis As Vector3d)
            _o = origin : _x = xAxis : _y = yAxis : _z = xAxis.CrossProduct(yAxis)
        End Sub
        Public ReadOnly Property Origin As Point3d
            Get
                Return _o
            End Get
        End Property
        Public ReadOnly Property Xaxis As Vector3d
            Get
                Return _x
            End Get
        End Property
        Public ReadOnly Property Yaxis As Vector3d
            Get
                Return _y
            End Get
        End Property
        Public ReadOnly Property Zaxis As Vector3d
            Get
                Return _z
            End Get
        End Property
    End Structure

#End Region

#Region "Matrix3d"

    ''' <summary>4x4 affine matrix, row-major; the default (unset) value acts as Identity.</summary>
    Public Structure Matrix3d
        Private ReadOnly _m As Double() ' never mutated after construction; Nothing = identity

        Public Shared ReadOnly Identity As New Matrix3d(IdentityArray())

        Public Sub New(values As Double())
            If values Is Nothing OrElse values.Length <> 16 Then Throw New ArgumentException("16 values expected.", NameOf(values))
            _m = DirectCast(values.Clone(), Double())
        End Sub

        Private Shared Function IdentityArray() As Double()
            Return New Double() {1, 0, 0, 0, 0, 1, 0, 0, 0, 0, 1, 0, 0, 0, 0, 1}
        End Function

        Private Function Values() As Double()
            If _m Is Nothing Then Return IdentityArray()
            Return _m
        End Function

        Default Public ReadOnly Property Item(row As Integer, col As Integer) As Double
            Get
                If row < 0 OrElse row > 3 OrElse col < 0 OrElse col > 3 Then Throw New ArgumentOutOfRangeException()
                If _m Is Nothing Then Return If(row = col, 1.0, 0.0)
                Return _m(row * 4 + col)
            End Get
        End Property

        Public Function ToArray() As Double()
            Return DirectCast(Values().Clone(), Double())
        End Function

        Public ReadOnly Property CoordinateSystem3d As CoordinateSystem3d
            Get
                Dim cs As New CoordinateSystem3d(New Point3d(Item(0, 3), Item(1, 3), Item(2, 3)),
                                                 New Vector3d(Item(0, 0), Item(1, 0), Item(2, 0)),
                                                 New Vector3d(Item(0, 1), Item(1, 1), Item(2, 1)))
                Return cs
            End Get
        End Property

        Public Shared Function Displacement(v As Vector3d) As Matrix3d
            Return New Matrix3d(New Double() {1, 0, 0, v.X, 0, 1, 0, v.Y, 0, 0, 1, v.Z, 0, 0, 0, 1})
        End Function

        ''' <summary>Rodrigues rotation by angle (CCW, right-hand rule) about axis through center.</summary>
        Public Shared Function Rotation(angle As Double, axis As Vector3d, center As Point3d) As Matrix3d
            Dim k = axis.GetNormal()
            Dim c = Math.Cos(angle), s = Math.Sin(angle), t = 1 - c
            Dim x = k.X, y = k.Y, z = k.Z
            Dim r = New Double() {
                c + t * x * x, t * x * y - s * z, t * x * z + s * y,
                t * x * y + s * z, c + t * y * y, t * y * z - s * x,
                t * x * z - s * y, t * y * z + s * x, c + t * z * z}
            Return FromLinear(r, center)
        End Function

        Public Shared Function Scaling(scale As Double, center As Point3d) As Matrix3d
            Return FromLinear(New Double() {scale, 0, 0, 0, scale, 0, 0, 0, scale}, center)
        End Function

        ' Linear 3x3 part (row-major) applied about a fixed center: p' = R(p - c) + c.
        Private Shared Function FromLinear(r As Double(), c As Point3d) As Matrix3d
            Dim a(15) As Double
            For i = 0 To 2
                For j = 0 To 2
                    a(i * 4 + j) = r(i * 3 + j)
                Next
                a(i * 4 + 3) = Coord(c, i) - (r(i * 3) * c.X + r(i * 3 + 1) * c.Y + r(i * 3 + 2) * c.Z)
            Next
            a(15) = 1
            Return New Matrix3d(a)
        End Function

        Private Shared Function Coord(p As Point3d, i As Integer) As Double
            Return If(i = 0, p.X, If(i = 1, p.Y, p.Z))
        End Function

        Private Shared Function FromFrame(o As Point3d, x As Vector3d, y As Vector3d, z As Vector3d) As Matrix3d
            Return New Matrix3d(New Double() {x.X, y.X, z.X, o.X, x.Y, y.Y, z.Y, o.Y, x.Z, y.Z, z.Z, o.Z, 0, 0, 0, 1})
        End Function

        ''' <summary>Maps the "from" frame onto the "to" frame.</summary>
        Public Shared Function AlignCoordinateSystem(fromOrigin As Point3d, fromXAxis As Vector3d, fromYAxis As Vector3d, fromZAxis As Vector3d,
                                                     toOrigin As Point3d, toXAxis As Vector3d, toYAxis As Vector3d, toZAxis As Vector3d) As Matrix3d
            Return FromFrame(toOrigin, toXAxis, toYAxis, toZAxis) * FromFrame(fromOrigin, fromXAxis, fromYAxis, fromZAxis).Inverse()
        End Function

        ''' <summary>General 4x4 inverse (Gauss-Jordan, partial pivoting).</summary>
        Public Function Inverse() As Matrix3d
            Dim a = ToArray()
            Dim b = IdentityArray()
            For col = 0 To 3
                Dim piv = col
                For r = col + 1 To 3
                    If Math.Abs(a(r * 4 + col)) > Math.Abs(a(piv * 4 + col)) Then piv = r
                Next
                If Math.Abs(a(piv * 4 + col)) < 1.0E-300 Then Throw New InvalidOperationException("Matrix is singular.")
                If piv <> col Then
                    For j = 0 To 3
                        Dim t = a(col * 4 + j) : a(col * 4 + j) = a(piv * 4 + j) : a(piv * 4 + j) = t
                        t = b(col * 4 + j) : b(col * 4 + j) = b(piv * 4 + j) : b(piv * 4 + j) = t
                    Next
                End If
                Dim d = a(col * 4 + col)
                For j = 0 To 3
                    a(col * 4 + j) /= d : b(col * 4 + j) /= d
                Next
                For r = 0 To 3
                    If r = col Then Continue For
                    Dim f = a(r * 4 + col)
                    If f = 0 Then Continue For
                    For j = 0 To 3
                        a(r * 4 + j) -= f * a(col * 4 + j)
                        b(r * 4 + j) -= f * b(col * 4 + j)
                    Next
                Next
            Next
            Return New Matrix3d(b)
        End Function

        ''' <summary>(a * b) applied to a point equals a(b(p)).</summary>
        Public Shared Operator *(a As Matrix3d, b As Matrix3d) As Matrix3d
            Dim x = a.Values(), y = b.Values()
            Dim r(15) As Double
            For i = 0 To 3
                For j = 0 To 3
                    Dim s = 0.0
                    For k = 0 To 3
                        s += x(i * 4 + k) * y(k * 4 + j)
                    Next
                    r(i * 4 + j) = s
                Next
            Next
            Return New Matrix3d(r)
        End Operator

        Public Function IsEqualTo(m As Matrix3d) As Boolean
            Dim x = Values(), y = m.Values()
            For i = 0 To 15
                If Math.Abs(x(i) - y(i)) > 0.000000001 Then Return False
            Next
            Return True
        End Function
    End Structure

#End Region

#Region "Plane and extents"

    ''' <summary>The world XY plane.</summary>
    Public Class Plane
        ''' <summary>
        ''' The normal is fixed to the world Z axis and there is no constructor that takes an origin
        ''' and a normal, unlike the library's Plane, which can be built for any plane.
        ''' </summary>
        Public ReadOnly Property Normal As Vector3d = Vector3d.ZAxis
    End Class

    ''' <summary>Axis-aligned box; AddPoint/AddExtents grow it in place.</summary>
    Public Structure Extents3d
        Private _min As Point3d, _max As Point3d, _set As Boolean

        Public Sub New(min As Point3d, max As Point3d)
            _min = New Point3d(Math.Min(min.X, max.X), Math.Min(min.Y, max.Y), Math.Min(min.Z, max.Z))
            _max = New Point3d(Math.Max(min.X, max.X), Math.Max(min.Y, max.Y), Math.Max(min.Z, max.Z))
            _set = True
        End Sub
        Public ReadOnly Property MinPoint As Point3d
            Get
                Return _min
            End Get
        End Property
        Public ReadOnly Property MaxPoint As Point3d
            Get
                Return _max
            End Get
        End Property
        Public Sub AddPoint(pt As Point3d)
            If Not _set Then
                _min = pt : _max = pt : _set = True
            Else
                _min = New Point3d(Math.Min(_min.X, pt.X), Math.Min(_min.Y, pt.Y), Math.Min(_min.Z, pt.Z))
                _max = New Point3d(Math.Max(_max.X, pt.X), Math.Max(_max.Y, pt.Y), Math.Max(_max.Z, pt.Z))
            End If
        End Sub
        Public Sub AddExtents(ext As Extents3d)
            If Not ext._set Then Return
            AddPoint(ext._min)
            AddPoint(ext._max)
        End Sub
    End Structure

#End Region

#Region "Curves"

    Public MustInherit Class Curve3d
        Public MustOverride Function GetDistanceTo(other As Curve3d) As Double
    End Class

    Public Class LineSegment3d
        Inherits Curve3d
        Private ReadOnly _s As Point3d, _e As Point3d

        Public Sub New(startPoint As Point3d, endPoint As Point3d)
            _s = startPoint : _e = endPoint
        End Sub
        Public ReadOnly Property StartPoint As Point3d
            Get
                Return _s
            End Get
        End Property
        Public ReadOnly Property EndPoint As Point3d
            Get
                Return _e
            End Get
        End Property

        ''' <summary>True minimum distance between two finite segments (parallel and degenerate cases included).</summary>
        Public Overrides Function GetDistanceTo(other As Curve3d) As Double
            Dim o = TryCast(other, LineSegment3d)
            ' Any curve type other than LineSegment3d throws NotSupportedException in this stub,
            ' unlike the library's Curve3d.GetDistanceTo, which measures the distance between
            ' general curves.
            If o Is Nothing Then Throw New NotSupportedException("GetDistanceTo supports only LineSegment3d.")
            Const eps As Double = 1.0E-24
            Dim d1 = _e - _s, d2 = o._e - o._s, r = _s - o._s
            Dim a = d1.DotProduct(d1), e = d2.DotProduct(d2), f = d2.DotProduct(r)
            Dim s As Double, t As Double
            If a <= eps AndAlso e <= eps Then
                s = 0 : t = 0
            ElseIf a <= eps Then
                s = 0 : t = Clamp01(f / e)
            Else
                Dim c = d1.DotProduct(r)
                If e <= eps Then
                    t = 0 : s = Clamp01(-c / a)
                Else
                    Dim b = d1.DotProduct(d2)
                    Dim den = a * e - b * b
                    s = If(den > 0.000000000001 * a * e, Clamp01((b * f - c * e) / den), 0.0) ' parallel: start from s = 0
                    t = (b * s + f) / e
                    If t < 0 Then
                        t = 0 : s = Clamp01(-c / a)
                    ElseIf t > 1 Then
                        t = 1 : s = Clamp01((b - c) / a)
                    End If
                End If
            End If
            Return (_s + d1 * s).DistanceTo(o._s + d2 * t)
        End Function

        Private Shared Function Clamp01(v As Double) As Double
            Return Math.Max(0.0, Math.Min(1.0, v))
        End Function
    End Class

#End Region

End Namespace
