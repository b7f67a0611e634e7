' Stand-in for RhinoCommon (the CAD host is not available here): only the members GumballGH calls, with plain behaviour.
' This file: Rhino.Runtime.CommonObject and the Rhino.Geometry value types (points, vectors, intervals,
' planes, bounding boxes, boxes, transforms, lines, polylines), with real math.

Namespace Rhino.Runtime

    ''' <summary>Base of the host's geometry objects.</summary>
    Public MustInherit Class CommonObject
        Implements IDisposable

        Private _disposed As Boolean

        Public Overridable ReadOnly Property IsValid As Boolean
            Get
                Return Not _disposed
            End Get
        End Property

        Public Sub Dispose() Implements IDisposable.Dispose
            _disposed = True
        End Sub
    End Class

End Namespace

Namespace Rhino.Geometry

    Friend Module GeomMath
        Friend Const UnsetValue As Double = -1.23432101234321E+308
        Friend Const ZeroTolerance As Double = 2.3283064365386963E-10

        Friend Function IsValidDouble(ByVal v As Double) As Boolean
            Return v <> UnsetValue AndAlso Not Double.IsNaN(v) AndAlso Not Double.IsInfinity(v)
        End Function
    End Module

    Public Structure Point3d
        Public Property X As Double
        Public Property Y As Double
        Public Property Z As Double

        Public Sub New(ByVal x As Double, ByVal y As Double, ByVal z As Double)
            Me.X = x
            Me.Y = y
            Me.Z = z
        End Sub

        Public Shared ReadOnly Property Origin As Point3d
            Get
                Return New Point3d(0, 0, 0)
            End Get
        End Property

        Public Shared ReadOnly Property Unset As Point3d
            Get
                Return New Point3d(UnsetValue, UnsetValue, UnsetValue)
            End Get
        End Property

        Public ReadOnly Property IsValid As Boolean
            Get
                Return IsValidDouble(X) AndAlso IsValidDouble(Y) AndAlso IsValidDouble(Z)
            End Get
        End Property

        Public Function DistanceTo(ByVal other As Point3d) As Double
            Return (other - Me).Length
        End Function

        Public Sub Transform(ByVal xform As Transform)
            Dim p As Point3d = xform * Me
            X = p.X
            Y = p.Y
            Z = p.Z
        End Sub

        Public Shared Operator +(ByVal a As Point3d, ByVal b As Vector3d) As Point3d
            Return New Point3d(a.X + b.X, a.Y + b.Y, a.Z + b.Z)
        End Operator

        Public Shared Operator -(ByVal a As Point3d, ByVal b As Point3d) As Vector3d
            Return New Vector3d(a.X - b.X, a.Y - b.Y, a.Z - b.Z)
        End Operator

        Public Shared Operator -(ByVal a As Point3d, ByVal b As Vector3d) As Point3d
            Return New Point3d(a.X - b.X, a.Y - b.Y, a.Z - b.Z)
        End Operator

        Public Shared Widening Operator CType(ByVal p As Point3f) As Point3d
            Return New Point3d(p.X, p.Y, p.Z)
        End Operator

        ''' <summary>
        ''' ToString rounds each coordinate to at most three decimals and drops trailing zeros in
        ''' this stub, so 1.23456 prints as 1.235. RhinoCommon's Point3d.ToString writes the full
        ''' invariant-culture values, so text built or compared from this output loses precision
        ''' only here.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return FormatXyz(X, Y, Z)
        End Function

        Friend Shared Function FormatXyz(ByVal x As Double, ByVal y As Double, ByVal z As Double) As String
            Dim ci = Globalization.CultureInfo.InvariantCulture
            Return x.ToString("0.###", ci) & "," & y.ToString("0.###", ci) & "," & z.ToString("0.###", ci)
        End Function
    End Structure

    Public Structure Point3f
        Public Property X As Single
        Public Property Y As Single
        Public Property Z As Single

        Public Sub New(ByVal x As Single, ByVal y As Single, ByVal z As Single)
            Me.X = x
            Me.Y = y
            Me.Z = z
        End Sub

    End Structure

    Public Structure Point2d
        Public Property X As Double
        Public Property Y As Double

        Public Sub New(ByVal x As Double, ByVal y As Double)
            Me.X = x
            Me.Y = y
        End Sub

    End Structure

    Public Structure Vector3d
        Public Property X As Double
        Public Property Y As Double
        Public Property Z As Double

        Public Sub New(ByVal x As Double, ByVal y As Double, ByVal z As Double)
            Me.X = x
            Me.Y = y
            Me.Z = z
        End Sub

        Public Sub New(ByVal v As Vector3d)
            Me.New(v.X, v.Y, v.Z)
        End Sub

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

        ''' <summary>
        ''' Zero and Unset are Friend in this stub, whereas RhinoCommon exposes Vector3d.Zero and
        ''' Vector3d.Unset publicly, so only code compiled alongside this stub can reach them.
        ''' </summary>
        Friend Shared ReadOnly Property Zero As Vector3d
            Get
                Return New Vector3d(0, 0, 0)
            End Get
        End Property

        Friend Shared ReadOnly Property Unset As Vector3d
            Get
                Return New Vector3d(UnsetValue, UnsetValue, UnsetValue)
            End Get
        End Property

        Public ReadOnly Property Length As Double
            Get
                Return Math.Sqrt(X * X + Y * Y + Z * Z)
            End Get
        End Property

        Public ReadOnly Property IsValid As Boolean
            Get
                Return IsValidDouble(X) AndAlso IsValidDouble(Y) AndAlso IsValidDouble(Z)
            End Get
        End Property

        Public Function IsTiny() As Boolean
            Return Math.Abs(X) <= ZeroTolerance AndAlso Math.Abs(Y) <= ZeroTolerance AndAlso Math.Abs(Z) <= ZeroTolerance
        End Function

        ''' <summary>Scales to length 1; False (unchanged) for a zero or invalid vector.</summary>
        Public Function Unitize() As Boolean
            Dim len As Double = Length
            If Not IsValid OrElse len <= 0 OrElse Double.IsNaN(len) Then Return False
            X /= len
            Y /= len
            Z /= len
            Return True
        End Function

        Public Shared Function CrossProduct(ByVal a As Vector3d, ByVal b As Vector3d) As Vector3d
            Return New Vector3d(a.Y * b.Z - a.Z * b.Y, a.Z * b.X - a.X * b.Z, a.X * b.Y - a.Y * b.X)
        End Function

        Public Shared Operator +(ByVal a As Vector3d, ByVal b As Vector3d) As Vector3d
            Return New Vector3d(a.X + b.X, a.Y + b.Y, a.Z + b.Z)
        End Operator

        Public Shared Operator -(ByVal a As Vector3d, ByVal b As Vector3d) As Vector3d
            Return New Vector3d(a.X - b.X, a.Y - b.Y, a.Z - b.Z)
        End Operator

        Public Shared Operator -(ByVal a As Vector3d) As Vector3d
            Return New Vector3d(-a.X, -a.Y, -a.Z)
        End Operator

        ''' <summary>Dot product.</summary>
        Public Shared Operator *(ByVal a As Vector3d, ByVal b As Vector3d) As Double
            Return a.X * b.X + a.Y * b.Y + a.Z * b.Z
        End Operator

        Public Shared Operator *(ByVal a As Vector3d, ByVal s As Double) As Vector3d
            Return New Vector3d(a.X * s, a.Y * s, a.Z * s)
        End Operator

        ''' <summary>
        ''' Vector3d.ToString also rounds to three decimals here through the same helper, unlike
        ''' RhinoCommon, which prints the full values.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return Point3d.FormatXyz(X, Y, Z)
        End Function
    End Structure

    Public Structure Interval
        Public Property T0 As Double
        Public Property T1 As Double

        Public Sub New(ByVal t0 As Double, ByVal t1 As Double)
            Me.T0 = t0
            Me.T1 = t1
        End Sub

        Public ReadOnly Property Min As Double
            Get
                Return Math.Min(T0, T1)
            End Get
        End Property

        Public ReadOnly Property Max As Double
            Get
                Return Math.Max(T0, T1)
            End Get
        End Property

        Public ReadOnly Property Mid As Double
            Get
                Return (T0 + T1) * 0.5
            End Get
        End Property

        ''' <summary>T1 - T0 (negative for a decreasing interval).</summary>
        Public ReadOnly Property Length As Double
            Get
                Return T1 - T0
            End Get
        End Property

        Public ReadOnly Property IsValid As Boolean
            Get
                Return IsValidDouble(T0) AndAlso IsValidDouble(T1)
            End Get
        End Property

        Public Overrides Function ToString() As String
            Dim ci = Globalization.CultureInfo.InvariantCulture
            Return T0.ToString("0.###", ci) & " To " & T1.ToString("0.###", ci)
        End Function
    End Structure

    ''' <summary>Origin and three orthonormal axes.</summary>
    Public Structure Plane
        Public Property Origin As Point3d
        Public Property XAxis As Vector3d
        Public Property YAxis As Vector3d
        Public Property ZAxis As Vector3d

        ''' <summary>Plane through origin with the given normal; X axis is horizontal where possible.</summary>
        Public Sub New(ByVal origin As Point3d, ByVal normal As Vector3d)
            Dim z As Vector3d = normal
            Dim x As Vector3d
            If Not z.Unitize() Then
                Me.Origin = origin
                XAxis = Vector3d.Zero
                YAxis = Vector3d.Zero
                ZAxis = Vector3d.Zero
                Return
            End If
            If Math.Abs(z.Z) > 0.9999999 Then
                x = Vector3d.XAxis
            Else
                x = Vector3d.CrossProduct(Vector3d.ZAxis, z)
            End If
            x = x - z * (x * z)
            x.Unitize()
            Me.Origin = origin
            XAxis = x
            YAxis = Vector3d.CrossProduct(z, x)
            ZAxis = z
        End Sub

        ''' <summary>Plane with X along xDirection and Y in the xDirection/yDirection plane (orthonormalised).</summary>
        Public Sub New(ByVal origin As Point3d, ByVal xDirection As Vector3d, ByVal yDirection As Vector3d)
            Dim x As Vector3d = xDirection
            Dim z As Vector3d = Vector3d.CrossProduct(xDirection, yDirection)
            Me.Origin = origin
            If Not x.Unitize() OrElse Not z.Unitize() Then
                XAxis = Vector3d.Zero
                YAxis = Vector3d.Zero
                ZAxis = Vector3d.Zero
                Return
            End If
            XAxis = x
            YAxis = Vector3d.CrossProduct(z, x)
            ZAxis = z
        End Sub

        Public Shared ReadOnly Property WorldXY As Plane
            Get
                Return New Plane(Point3d.Origin, Vector3d.XAxis, Vector3d.YAxis)
            End Get
        End Property

        Public Shared ReadOnly Property Unset As Plane
            Get
                Dim p As New Plane()
                p.Origin = Point3d.Unset
                p.XAxis = Vector3d.Unset
                p.YAxis = Vector3d.Unset
                p.ZAxis = Vector3d.Unset
                Return p
            End Get
        End Property

        Public ReadOnly Property Normal As Vector3d
            Get
                Return ZAxis
            End Get
        End Property

        ''' <summary>Valid when the origin is valid and the axes are unit length and mutually perpendicular.</summary>
        Public ReadOnly Property IsValid As Boolean
            Get
                If Not Origin.IsValid OrElse Not XAxis.IsValid OrElse Not YAxis.IsValid OrElse Not ZAxis.IsValid Then Return False
                Const tol As Double = 0.000001
                If Math.Abs(XAxis.Length - 1) > tol OrElse Math.Abs(YAxis.Length - 1) > tol OrElse Math.Abs(ZAxis.Length - 1) > tol Then Return False
                Return Math.Abs(XAxis * YAxis) <= tol AndAlso Math.Abs(YAxis * ZAxis) <= tol AndAlso Math.Abs(ZAxis * XAxis) <= tol
            End Get
        End Property

        Public Function PointAt(ByVal u As Double, ByVal v As Double, ByVal w As Double) As Point3d
            Return Origin + XAxis * u + YAxis * v + ZAxis * w
        End Function

        ''' <summary>Local (x, y, z) coordinates of a world point.</summary>
        Public Function RemapToPlaneSpace(ByVal ptSample As Point3d, ByRef ptPlane As Point3d) As Boolean
            Dim d As Vector3d = ptSample - Origin
            ptPlane = New Point3d(d * XAxis, d * YAxis, d * ZAxis)
            Return True
        End Function

        Public Overrides Function ToString() As String
            Return "Origin=" & Origin.ToString() & " XAxis=" & XAxis.ToString() & " YAxis=" & YAxis.ToString() & " ZAxis=" & ZAxis.ToString()
        End Function
    End Structure

    ''' <summary>World-aligned box between Min and Max.</summary>
    Public Structure BoundingBox
        Public Property Min As Point3d
        Public Property Max As Point3d

        Public Sub New(ByVal min As Point3d, ByVal max As Point3d)
            Me.Min = min
            Me.Max = max
        End Sub

        Public Sub New(ByVal minX As Double, ByVal minY As Double, ByVal minZ As Double, ByVal maxX As Double, ByVal maxY As Double, ByVal maxZ As Double)
            Me.New(New Point3d(minX, minY, minZ), New Point3d(maxX, maxY, maxZ))
        End Sub

        ''' <summary>
        ''' This constructor is Friend here, while RhinoCommon's BoundingBox constructor from a
        ''' point collection is public.
        ''' </summary>
        Friend Sub New(ByVal points As IEnumerable(Of Point3d))
            Min = Empty.Min
            Max = Empty.Max
            If points Is Nothing Then Return
            For Each p In points
                Union(p)
            Next
        End Sub

        ''' <summary>The empty (invalid) box: Min (1,0,0) above Max (-1,0,0).</summary>
        Public Shared ReadOnly Property Empty As BoundingBox
            Get
                Return New BoundingBox(New Point3d(1, 0, 0), New Point3d(-1, 0, 0))
            End Get
        End Property

        Public Shared ReadOnly Property Unset As BoundingBox
            Get
                Return New BoundingBox(Point3d.Unset, Point3d.Unset)
            End Get
        End Property

        Public ReadOnly Property IsValid As Boolean
            Get
                Return Min.IsValid AndAlso Max.IsValid AndAlso Min.X <= Max.X AndAlso Min.Y <= Max.Y AndAlso Min.Z <= Max.Z
            End Get
        End Property

        Public ReadOnly Property Center As Point3d
            Get
                Return New Point3d((Min.X + Max.X) * 0.5, (Min.Y + Max.Y) * 0.5, (Min.Z + Max.Z) * 0.5)
            End Get
        End Property

        Public ReadOnly Property Diagonal As Vector3d
            Get
                Return Max - Min
            End Get
        End Property

        ''' <summary>Grows to hold other; an invalid box takes no part.</summary>
        Public Sub Union(ByVal other As BoundingBox)
            If Not other.IsValid Then Return
            If Not IsValid Then
                Min = other.Min
                Max = other.Max
                Return
            End If
            Min = New Point3d(Math.Min(Min.X, other.Min.X), Math.Min(Min.Y, other.Min.Y), Math.Min(Min.Z, other.Min.Z))
            Max = New Point3d(Math.Max(Max.X, other.Max.X), Math.Max(Max.Y, other.Max.Y), Math.Max(Max.Z, other.Max.Z))
        End Sub

        Public Sub Union(ByVal point As Point3d)
            Union(New BoundingBox(point, point))
        End Sub

        Public Sub Inflate(ByVal amount As Double)
            If Not IsValid Then Return
            Min = New Point3d(Min.X - amount, Min.Y - amount, Min.Z - amount)
            Max = New Point3d(Max.X + amount, Max.Y + amount, Max.Z + amount)
        End Sub

        ''' <summary>Eight corners: 0-3 at Min.Z counter-clockwise from Min, 4-7 the same at Max.Z.</summary>
        Public Function GetCorners() As Point3d()
            Return New Point3d() {
                New Point3d(Min.X, Min.Y, Min.Z), New Point3d(Max.X, Min.Y, Min.Z),
                New Point3d(Max.X, Max.Y, Min.Z), New Point3d(Min.X, Max.Y, Min.Z),
                New Point3d(Min.X, Min.Y, Max.Z), New Point3d(Max.X, Min.Y, Max.Z),
                New Point3d(Max.X, Max.Y, Max.Z), New Point3d(Min.X, Max.Y, Max.Z)}
        End Function
    End Structure

    ''' <summary>Oriented box: a plane and three intervals along its axes.</summary>
    Public Structure Box
        Public Property Plane As Plane
        Public Property X As Interval
        Public Property Y As Interval
        Public Property Z As Interval

        Public Sub New(ByVal basePlane As Plane, ByVal xSize As Interval, ByVal ySize As Interval, ByVal zSize As Interval)
            Plane = basePlane
            X = xSize
            Y = ySize
            Z = zSize
        End Sub

        ''' <summary>
        ''' This constructor is Friend here, while RhinoCommon's Box constructor from a BoundingBox
        ''' is public and likewise places the box on the world XY plane.
        ''' </summary>
        Friend Sub New(ByVal bbox As BoundingBox)
            Me.New(Plane.WorldXY, New Interval(bbox.Min.X, bbox.Max.X), New Interval(bbox.Min.Y, bbox.Max.Y), New Interval(bbox.Min.Z, bbox.Max.Z))
        End Sub

        Public Shared ReadOnly Property Empty As Box
            Get
                Return New Box(Plane.WorldXY, New Interval(0, 0), New Interval(0, 0), New Interval(0, 0))
            End Get
        End Property

        ''' <summary>Valid when the plane and intervals are valid and each interval is increasing.</summary>
        Public ReadOnly Property IsValid As Boolean
            Get
                Return Plane.IsValid AndAlso X.IsValid AndAlso Y.IsValid AndAlso Z.IsValid AndAlso
                       X.T0 < X.T1 AndAlso Y.T0 < Y.T1 AndAlso Z.T0 < Z.T1
            End Get
        End Property

        Public ReadOnly Property BoundingBox As BoundingBox
            Get
                Return New BoundingBox(GetCorners())
            End Get
        End Property

        ''' <summary>Eight corners in the order of BoundingBox.GetCorners, in the box plane.</summary>
        Friend Function GetCorners() As Point3d()
            Return New Point3d() {
                Plane.PointAt(X.Min, Y.Min, Z.Min), Plane.PointAt(X.Max, Y.Min, Z.Min),
                Plane.PointAt(X.Max, Y.Max, Z.Min), Plane.PointAt(X.Min, Y.Max, Z.Min),
                Plane.PointAt(X.Min, Y.Min, Z.Max), Plane.PointAt(X.Max, Y.Min, Z.Max),
                Plane.PointAt(X.Max, Y.Max, Z.Max), Plane.PointAt(X.Min, Y.Max, Z.Max)}
        End Function

        Public Overrides Function ToString() As String
            Return "Box(" & Plane.Origin.ToString() & "; X " & X.ToString() & ", Y " & Y.ToString() & ", Z " & Z.ToString() & ")"
        End Function
    End Structure

    ''' <summary>4x4 matrix acting on points as column vectors.</summary>
    Public Structure Transform
        Public Property M00 As Double
        Public Property M01 As Double
        Public Property M02 As Double
        Public Property M03 As Double
        Public Property M10 As Double
        Public Property M11 As Double
        Public Property M12 As Double
        Public Property M13 As Double
        Public Property M20 As Double
        Public Property M21 As Double
        Public Property M22 As Double
        Public Property M23 As Double
        Public Property M30 As Double
        Public Property M31 As Double
        Public Property M32 As Double
        Public Property M33 As Double

        Public Shared ReadOnly Property Identity As Transform
            Get
                Dim t As New Transform()
                t.M00 = 1
                t.M11 = 1
                t.M22 = 1
                t.M33 = 1
                Return t
            End Get
        End Property

        Public Shared Function Translation(ByVal motion As Vector3d) As Transform
            Dim t As Transform = Identity
            t.M03 = motion.X
            t.M13 = motion.Y
            t.M23 = motion.Z
            Return t
        End Function

        ''' <summary>Valid when every entry is a finite number.</summary>
        Public ReadOnly Property IsValid As Boolean
            Get
                For Each v In ToArray()
                    If Not IsValidDouble(v) Then Return False
                Next
                Return True
            End Get
        End Property

        Private Function ToArray() As Double(,)
            Return New Double(,) {{M00, M01, M02, M03}, {M10, M11, M12, M13}, {M20, M21, M22, M23}, {M30, M31, M32, M33}}
        End Function

        Public Shared Operator *(ByVal a As Transform, ByVal b As Transform) As Transform
            Dim x = a.ToArray()
            Dim y = b.ToArray()
            Dim m(3, 3) As Double
            For i As Integer = 0 To 3
                For j As Integer = 0 To 3
                    For k As Integer = 0 To 3
                        m(i, j) += x(i, k) * y(k, j)
                    Next
                Next
            Next
            Dim r As New Transform()
            r.M00 = m(0, 0) : r.M01 = m(0, 1) : r.M02 = m(0, 2) : r.M03 = m(0, 3)
            r.M10 = m(1, 0) : r.M11 = m(1, 1) : r.M12 = m(1, 2) : r.M13 = m(1, 3)
            r.M20 = m(2, 0) : r.M21 = m(2, 1) : r.M22 = m(2, 2) : r.M23 = m(2, 3)
            r.M30 = m(3, 0) : r.M31 = m(3, 1) : r.M32 = m(3, 2) : r.M33 = m(3, 3)
            Return r
        End Operator

        Public Shared Operator *(ByVal m As Transform, ByVal p As Point3d) As Point3d
            Dim x As Double = m.M00 * p.X + m.M01 * p.Y + m.M02 * p.Z + m.M03
            Dim y As Double = m.M10 * p.X + m.M11 * p.Y + m.M12 * p.Z + m.M13
            Dim z As Double = m.M20 * p.X + m.M21 * p.Y + m.M22 * p.Z + m.M23
            Dim w As Double = m.M30 * p.X + m.M31 * p.Y + m.M32 * p.Z + m.M33
            If w <> 0 AndAlso w <> 1 Then Return New Point3d(x / w, y / w, z / w)
            Return New Point3d(x, y, z)
        End Operator
    End Structure

    Public Structure Line
        Public Property From As Point3d
        Public Property [To] As Point3d

        Public Sub New(ByVal from As Point3d, ByVal [to] As Point3d)
            Me.From = from
            Me.To = [to]
        End Sub

        Public ReadOnly Property IsValid As Boolean
            Get
                Return From.IsValid AndAlso [To].IsValid AndAlso From.DistanceTo([To]) > 0
            End Get
        End Property
    End Structure

    ''' <summary>An ordered list of points.</summary>
    Public Class Polyline
        Inherits List(Of Point3d)

        ''' <summary>
        ''' In this stub Polyline derives straight from List(Of Point3d) and has only this
        ''' constructor. RhinoCommon's Polyline derives from Point3dList and adds members such as
        ''' Length and IsValid.
        ''' </summary>
        Public Sub New(ByVal points As IEnumerable(Of Point3d))
            MyBase.New(points)
        End Sub
    End Class

End Namespace
