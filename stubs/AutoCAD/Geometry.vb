' Stand-in for the CAD host's geometry library (Autodesk.AutoCAD.Geometry): points, vectors,
' matrices, segments and collections with real maths, as the plug-in calls them.
Imports System.Collections.Generic

Namespace Autodesk.AutoCAD.Geometry

    ''' <summary>Tolerances for point and vector comparisons.</summary>
    Public Structure Tolerance
        Private mvarEqualVector As Double
        Private mvarEqualPoint As Double
        Private Shared mvarGlobal As New Tolerance(0.000000000001, 0.0000000001)

        Public Sub New(ByVal equalVector As Double, ByVal equalPoint As Double)
            mvarEqualVector = equalVector
            mvarEqualPoint = equalPoint
        End Sub
        ''' <summary>
        ''' EqualVector is Friend in this stub, so plug-in code cannot read it, whereas the host's
        ''' Tolerance exposes EqualVector publicly alongside EqualPoint.
        ''' </summary>
        Friend ReadOnly Property EqualVector As Double
            Get
                Return mvarEqualVector
            End Get
        End Property
        Public ReadOnly Property EqualPoint As Double
            Get
                Return mvarEqualPoint
            End Get
        End Property
        Public Shared Property [Global] As Tolerance
            Get
                Return mvarGlobal
            End Get
            Set(value As Tolerance)
                mvarGlobal = value
            End Set
        End Property
    End Structure

    Public Structure Point2d
        Private mvarX, mvarY As Double
        Public Sub New(ByVal x As Double, ByVal y As Double)
            mvarX = x : mvarY = y
        End Sub
        Public ReadOnly Property X As Double
            Get
                Return mvarX
            End Get
        End Property
        Public ReadOnly Property Y As Double
            Get
                Return mvarY
            End Get
        End Property
        Public Shared ReadOnly Property Origin As Point2d
            Get
                Return New Point2d(0, 0)
            End Get
        End Property
        Public Function GetDistanceTo(ByVal p As Point2d) As Double
            Return Math.Sqrt((p.X - mvarX) ^ 2 + (p.Y - mvarY) ^ 2)
        End Function
        Public Function GetVectorTo(ByVal p As Point2d) As Vector2d
            Return New Vector2d(p.X - mvarX, p.Y - mvarY)
        End Function
        Public Function IsEqualTo(ByVal p As Point2d) As Boolean
            Return IsEqualTo(p, Tolerance.Global)
        End Function
        Public Function IsEqualTo(ByVal p As Point2d, ByVal tol As Tolerance) As Boolean
            Return GetDistanceTo(p) <= tol.EqualPoint
        End Function
        Public Shared Operator =(ByVal a As Point2d, ByVal b As Point2d) As Boolean
            Return a.IsEqualTo(b)
        End Operator
        Public Shared Operator <>(ByVal a As Point2d, ByVal b As Point2d) As Boolean
            Return Not a.IsEqualTo(b)
        End Operator
        Public Shared Operator +(ByVal p As Point2d, ByVal v As Vector2d) As Point2d
            Return New Point2d(p.X + v.X, p.Y + v.Y)
        End Operator
        Public Shared Operator -(ByVal p As Point2d, ByVal v As Vector2d) As Point2d
            Return New Point2d(p.X - v.X, p.Y - v.Y)
        End Operator
        Public Overrides Function ToString() As String
            Return String.Format(Globalization.CultureInfo.InvariantCulture, "({0},{1})", mvarX, mvarY)
        End Function
    End Structure

    Public Structure Point3d
        Private mvarX, mvarY, mvarZ As Double
        Public Sub New(ByVal x As Double, ByVal y As Double, ByVal z As Double)
            mvarX = x : mvarY = y : mvarZ = z
        End Sub
        Public ReadOnly Property X As Double
            Get
                Return mvarX
            End Get
        End Property
        Public ReadOnly Property Y As Double
            Get
                Return mvarY
            End Get
        End Property
        Public ReadOnly Property Z As Double
            Get
                Return mvarZ
            End Get
        End Property
        Public Shared ReadOnly Property Origin As Point3d
            Get
                Return New Point3d(0, 0, 0)
            End Get
        End Property
        Public Function DistanceTo(ByVal p As Point3d) As Double
            Return GetVectorTo(p).Length
        End Function
        Public Function GetVectorTo(ByVal p As Point3d) As Vector3d
            Return New Vector3d(p.X - mvarX, p.Y - mvarY, p.Z - mvarZ)
        End Function
        Public Function IsEqualTo(ByVal p As Point3d) As Boolean
            Return IsEqualTo(p, Tolerance.Global)
        End Function
        Public Function IsEqualTo(ByVal p As Point3d, ByVal tol As Tolerance) As Boolean
            Return DistanceTo(p) <= tol.EqualPoint
        End Function
        Public Function TransformBy(ByVal m As Matrix3d) As Point3d
            Return m.Apply(Me, 1)
        End Function
        Public Shared Operator =(ByVal a As Point3d, ByVal b As Point3d) As Boolean
            Return a.IsEqualTo(b)
        End Operator
        Public Shared Operator <>(ByVal a As Point3d, ByVal b As Point3d) As Boolean
            Return Not a.IsEqualTo(b)
        End Operator
        Public Shared Operator +(ByVal p As Point3d, ByVal v As Vector3d) As Point3d
            Return New Point3d(p.X + v.X, p.Y + v.Y, p.Z + v.Z)
        End Operator
        Public Shared Operator -(ByVal p As Point3d, ByVal v As Vector3d) As Point3d
            Return New Point3d(p.X - v.X, p.Y - v.Y, p.Z - v.Z)
        End Operator
        Public Shared Operator -(ByVal p As Point3d, ByVal q As Point3d) As Vector3d
            Return q.GetVectorTo(p)
        End Operator
        Public Overrides Function ToString() As String
            Return String.Format(Globalization.CultureInfo.InvariantCulture, "({0},{1},{2})", mvarX, mvarY, mvarZ)
        End Function
    End Structure

    Public Structure Vector2d
        Private mvarX, mvarY As Double
        Public Sub New(ByVal x As Double, ByVal y As Double)
            mvarX = x : mvarY = y
        End Sub
        Public ReadOnly Property X As Double
            Get
                Return mvarX
            End Get
        End Property
        Public ReadOnly Property Y As Double
            Get
                Return mvarY
            End Get
        End Property
        Public Shared ReadOnly Property XAxis As Vector2d
            Get
                Return New Vector2d(1, 0)
            End Get
        End Property
        Public Shared ReadOnly Property YAxis As Vector2d
            Get
                Return New Vector2d(0, 1)
            End Get
        End Property
        Public ReadOnly Property Length As Double
            Get
                Return Math.Sqrt(mvarX * mvarX + mvarY * mvarY)
            End Get
        End Property
        Public Function GetNormal() As Vector2d
            Dim l As Double = Length
            If l = 0 Then Return Me
            Return New Vector2d(mvarX / l, mvarY / l)
        End Function
        Public Function IsParallelTo(ByVal v As Vector2d) As Boolean
            Return IsParallelTo(v, Tolerance.Global)
        End Function
        Public Function IsParallelTo(ByVal v As Vector2d, ByVal tol As Tolerance) As Boolean
            Return New Vector3d(mvarX, mvarY, 0).IsParallelTo(New Vector3d(v.X, v.Y, 0), tol)
        End Function
    End Structure

    Public Structure Vector3d
        Private mvarX, mvarY, mvarZ As Double
        Public Sub New(ByVal x As Double, ByVal y As Double, ByVal z As Double)
            mvarX = x : mvarY = y : mvarZ = z
        End Sub
        Public ReadOnly Property X As Double
            Get
                Return mvarX
            End Get
        End Property
        Public ReadOnly Property Y As Double
            Get
                Return mvarY
            End Get
        End Property
        Public ReadOnly Property Z As Double
            Get
                Return mvarZ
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
        Public Shared ReadOnly Property Zero As Vector3d
            Get
                Return New Vector3d(0, 0, 0)
            End Get
        End Property
        Public ReadOnly Property Length As Double
            Get
                Return Math.Sqrt(mvarX * mvarX + mvarY * mvarY + mvarZ * mvarZ)
            End Get
        End Property
        Public Function GetNormal() As Vector3d
            Dim l As Double = Length
            If l = 0 Then Return Me
            Return MultiplyBy(1 / l)
        End Function
        Public Function MultiplyBy(ByVal s As Double) As Vector3d
            Return New Vector3d(mvarX * s, mvarY * s, mvarZ * s)
        End Function
        Public Function Negate() As Vector3d
            Return MultiplyBy(-1)
        End Function
        ''' <summary>
        ''' DotProduct is Friend in this stub, so only the stub's own geometry code can call it,
        ''' whereas the host's Vector3d.DotProduct is public.
        ''' </summary>
        Friend Function DotProduct(ByVal v As Vector3d) As Double
            Return mvarX * v.X + mvarY * v.Y + mvarZ * v.Z
        End Function
        ''' <summary>
        ''' CrossProduct is likewise Friend in this stub, while the host's Vector3d.CrossProduct is
        ''' public.
        ''' </summary>
        Friend Function CrossProduct(ByVal v As Vector3d) As Vector3d
            Return New Vector3d(mvarY * v.Z - mvarZ * v.Y, mvarZ * v.X - mvarX * v.Z, mvarX * v.Y - mvarY * v.X)
        End Function
        ''' <summary>A vector at right angles to this one (in the XY plane when it can be).</summary>
        Public Function GetPerpendicularVector() As Vector3d
            If Math.Abs(mvarX) < 0.015625 AndAlso Math.Abs(mvarY) < 0.015625 Then
                Return YAxis.CrossProduct(Me).GetNormal()
            End If
            Return ZAxis.CrossProduct(Me).GetNormal()
        End Function
        Public Function IsParallelTo(ByVal v As Vector3d) As Boolean
            Return IsParallelTo(v, Tolerance.Global)
        End Function
        Public Function IsParallelTo(ByVal v As Vector3d, ByVal tol As Tolerance) As Boolean
            If Length <= tol.EqualVector OrElse v.Length <= tol.EqualVector Then Return False
            Return GetNormal().CrossProduct(v.GetNormal()).Length <= tol.EqualVector
        End Function
        Public Function IsPerpendicularTo(ByVal v As Vector3d) As Boolean
            Return IsPerpendicularTo(v, Tolerance.Global)
        End Function
        Public Function IsPerpendicularTo(ByVal v As Vector3d, ByVal tol As Tolerance) As Boolean
            If Length <= tol.EqualVector OrElse v.Length <= tol.EqualVector Then Return False
            Return Math.Abs(GetNormal().DotProduct(v.GetNormal())) <= tol.EqualVector
        End Function
        Public Function IsCodirectionalTo(ByVal v As Vector3d) As Boolean
            Return IsCodirectionalTo(v, Tolerance.Global)
        End Function
        Public Function IsCodirectionalTo(ByVal v As Vector3d, ByVal tol As Tolerance) As Boolean
            Return IsParallelTo(v, tol) AndAlso DotProduct(v) > 0
        End Function
        Public Function IsEqualTo(ByVal v As Vector3d) As Boolean
            Return New Vector3d(v.X - mvarX, v.Y - mvarY, v.Z - mvarZ).Length <= Tolerance.Global.EqualVector
        End Function
        ''' <summary>
        ''' TransformBy on a vector is Friend in this stub, whereas the host's Vector3d.TransformBy
        ''' is public; here it applies the matrix with w = 0, so translation is dropped.
        ''' </summary>
        Friend Function TransformBy(ByVal m As Matrix3d) As Vector3d
            Dim p As Point3d = m.Apply(New Point3d(mvarX, mvarY, mvarZ), 0)
            Return New Vector3d(p.X, p.Y, p.Z)
        End Function
        Public Shared Operator =(ByVal a As Vector3d, ByVal b As Vector3d) As Boolean
            Return a.IsEqualTo(b)
        End Operator
        Public Shared Operator <>(ByVal a As Vector3d, ByVal b As Vector3d) As Boolean
            Return Not a.IsEqualTo(b)
        End Operator
        Public Shared Operator *(ByVal s As Double, ByVal v As Vector3d) As Vector3d
            Return v.MultiplyBy(s)
        End Operator
        Public Shared Operator *(ByVal v As Vector3d, ByVal s As Double) As Vector3d
            Return v.MultiplyBy(s)
        End Operator
        Public Shared Operator +(ByVal a As Vector3d, ByVal b As Vector3d) As Vector3d
            Return New Vector3d(a.X + b.X, a.Y + b.Y, a.Z + b.Z)
        End Operator
        Public Shared Operator -(ByVal a As Vector3d, ByVal b As Vector3d) As Vector3d
            Return New Vector3d(a.X - b.X, a.Y - b.Y, a.Z - b.Z)
        End Operator
        Public Shared Operator -(ByVal a As Vector3d) As Vector3d
            Return a.Negate()
        End Operator
    End Structure

    ''' <summary>An origin and three axes.</summary>
    Public Structure CoordinateSystem3d
        Private mvarOrigin As Point3d
        Private mvarX, mvarY, mvarZ As Vector3d
        Public Sub New(ByVal origin As Point3d, ByVal xAxis As Vector3d, ByVal yAxis As Vector3d)
            mvarOrigin = origin : mvarX = xAxis : mvarY = yAxis : mvarZ = xAxis.CrossProduct(yAxis)
        End Sub
        Public ReadOnly Property Origin As Point3d
            Get
                Return mvarOrigin
            End Get
        End Property
        Public ReadOnly Property Xaxis As Vector3d
            Get
                Return mvarX
            End Get
        End Property
        Public ReadOnly Property Yaxis As Vector3d
            Get
                Return mvarY
            End Get
        End Property
        Public ReadOnly Property Zaxis As Vector3d
            Get
                Return mvarZ
            End Get
        End Property
    End Structure

    ''' <summary>A 4x4 affine transform (row major; points are columns).</summary>
    Public Structure Matrix3d
        Private mvarM As Double(,)

        Private Sub New(ByVal m As Double(,))
            mvarM = m
        End Sub
        Private ReadOnly Property M As Double(,)
            Get
                If mvarM Is Nothing Then mvarM = IdentityArray()
                Return mvarM
            End Get
        End Property
        Private Shared Function IdentityArray() As Double(,)
            Dim a(3, 3) As Double
            For i As Integer = 0 To 3 : a(i, i) = 1 : Next
            Return a
        End Function
        Public Shared ReadOnly Property Identity As Matrix3d
            Get
                Return New Matrix3d(IdentityArray())
            End Get
        End Property
        Public Shared Function Displacement(ByVal v As Vector3d) As Matrix3d
            Dim a As Double(,) = IdentityArray()
            a(0, 3) = v.X : a(1, 3) = v.Y : a(2, 3) = v.Z
            Return New Matrix3d(a)
        End Function
        ''' <summary>Rotation by angle (radians, right hand) about an axis through center.</summary>
        Public Shared Function Rotation(ByVal angle As Double, ByVal axis As Vector3d, ByVal center As Point3d) As Matrix3d
            Dim u As Vector3d = axis.GetNormal()
            Dim c As Double = Math.Cos(angle), s As Double = Math.Sin(angle), t As Double = 1 - c
            Dim a As Double(,) = IdentityArray()
            a(0, 0) = t * u.X * u.X + c : a(0, 1) = t * u.X * u.Y - s * u.Z : a(0, 2) = t * u.X * u.Z + s * u.Y
            a(1, 0) = t * u.X * u.Y + s * u.Z : a(1, 1) = t * u.Y * u.Y + c : a(1, 2) = t * u.Y * u.Z - s * u.X
            a(2, 0) = t * u.X * u.Z - s * u.Y : a(2, 1) = t * u.Y * u.Z + s * u.X : a(2, 2) = t * u.Z * u.Z + c
            Dim r As New Matrix3d(a)
            Dim rc As Point3d = r.Apply(center, 1)
            Return Displacement(rc.GetVectorTo(center)) * r
        End Function
        ''' <summary>Reflection in a line (about the plane through the line that holds the Z axis).</summary>
        Public Shared Function Mirroring(ByVal line As Line3d) As Matrix3d
            Dim d As Vector3d = line.Direction.GetNormal()
            Dim n As Vector3d = d.CrossProduct(Vector3d.ZAxis)
            If n.Length = 0 Then n = d.GetPerpendicularVector()
            n = n.GetNormal()
            Dim a As Double(,) = IdentityArray()
            Dim nv As Double() = {n.X, n.Y, n.Z}
            For i As Integer = 0 To 2
                For j As Integer = 0 To 2
                    a(i, j) -= 2 * nv(i) * nv(j)
                Next
            Next
            Dim r As New Matrix3d(a)
            Dim p As Point3d = line.PointOnLine
            Return Displacement(r.Apply(p, 1).GetVectorTo(p)) * r
        End Function
        Friend Shared Function Scaling3(ByVal sx As Double, ByVal sy As Double, ByVal sz As Double) As Matrix3d
            Dim a As Double(,) = IdentityArray()
            a(0, 0) = sx : a(1, 1) = sy : a(2, 2) = sz
            Return New Matrix3d(a)
        End Function
        Public Shared Operator *(ByVal a As Matrix3d, ByVal b As Matrix3d) As Matrix3d
            Dim r(3, 3) As Double
            For i As Integer = 0 To 3
                For j As Integer = 0 To 3
                    For k As Integer = 0 To 3
                        r(i, j) += a.M(i, k) * b.M(k, j)
                    Next
                Next
            Next
            Return New Matrix3d(r)
        End Operator
        ''' <summary>Applies the matrix to a point (w = 1) or a vector (w = 0).</summary>
        Friend Function Apply(ByVal p As Point3d, ByVal w As Double) As Point3d
            Dim a As Double(,) = M
            Return New Point3d(a(0, 0) * p.X + a(0, 1) * p.Y + a(0, 2) * p.Z + a(0, 3) * w,
                               a(1, 0) * p.X + a(1, 1) * p.Y + a(1, 2) * p.Z + a(1, 3) * w,
                               a(2, 0) * p.X + a(2, 1) * p.Y + a(2, 2) * p.Z + a(2, 3) * w)
        End Function
        ''' <summary>Inverse by Gauss-Jordan elimination.</summary>
        Public Function Inverse() As Matrix3d
            Dim a(3, 7) As Double
            For i As Integer = 0 To 3
                For j As Integer = 0 To 3
                    a(i, j) = M(i, j)
                Next
                a(i, i + 4) = 1
            Next
            For c As Integer = 0 To 3
                Dim p As Integer = c
                For r As Integer = c + 1 To 3
                    If Math.Abs(a(r, c)) > Math.Abs(a(p, c)) Then p = r
                Next
                If Math.Abs(a(p, c)) < 1.0E-300 Then Throw New Autodesk.AutoCAD.Runtime.Exception(Runtime.ErrorStatus.InvalidInput, "Matrix is singular")
                For j As Integer = 0 To 7
                    Dim tmp As Double = a(c, j) : a(c, j) = a(p, j) : a(p, j) = tmp
                Next
                Dim d As Double = a(c, c)
                For j As Integer = 0 To 7 : a(c, j) /= d : Next
                For r As Integer = 0 To 3
                    If r <> c AndAlso a(r, c) <> 0 Then
                        Dim f As Double = a(r, c)
                        For j As Integer = 0 To 7 : a(r, j) -= f * a(c, j) : Next
                    End If
                Next
            Next
            Dim res(3, 3) As Double
            For i As Integer = 0 To 3
                For j As Integer = 0 To 3
                    res(i, j) = a(i, j + 4)
                Next
            Next
            Return New Matrix3d(res)
        End Function
        Public ReadOnly Property CoordinateSystem3d As CoordinateSystem3d
            Get
                Dim o As Point3d = Apply(Point3d.Origin, 1)
                Dim xv As Vector3d = Vector3d.XAxis.TransformBy(Me)
                Dim yv As Vector3d = Vector3d.YAxis.TransformBy(Me)
                Return New CoordinateSystem3d(o, xv, yv)
            End Get
        End Property
    End Structure

    Public Class Line3d
        Private mvarPoint As Point3d
        Private mvarDir As Vector3d
        Public Sub New(ByVal p1 As Point3d, ByVal p2 As Point3d)
            mvarPoint = p1
            mvarDir = p1.GetVectorTo(p2)
        End Sub
        Friend ReadOnly Property PointOnLine As Point3d
            Get
                Return mvarPoint
            End Get
        End Property
        Friend ReadOnly Property Direction As Vector3d
            Get
                Return mvarDir
            End Get
        End Property
    End Class

    Public Class LineSegment3d
        Private mvarStart, mvarEnd As Point3d
        Public Sub New(ByVal startPoint As Point3d, ByVal endPoint As Point3d)
            mvarStart = startPoint : mvarEnd = endPoint
        End Sub
        Public ReadOnly Property StartPoint As Point3d
            Get
                Return mvarStart
            End Get
        End Property
        Public ReadOnly Property EndPoint As Point3d
            Get
                Return mvarEnd
            End Get
        End Property
        Public ReadOnly Property MidPoint As Point3d
            Get
                Return New Point3d((mvarStart.X + mvarEnd.X) / 2, (mvarStart.Y + mvarEnd.Y) / 2, (mvarStart.Z + mvarEnd.Z) / 2)
            End Get
        End Property
        Public ReadOnly Property Length As Double
            Get
                Return mvarStart.DistanceTo(mvarEnd)
            End Get
        End Property
        Friend ReadOnly Property Direction As Vector3d
            Get
                Return mvarStart.GetVectorTo(mvarEnd)
            End Get
        End Property
        ''' <summary>The point of the segment nearest to p.</summary>
        Friend Function GetClosestPointTo(ByVal p As Point3d) As Point3d
            Dim d As Vector3d = Direction
            Dim l2 As Double = d.DotProduct(d)
            If l2 = 0 Then Return mvarStart
            Dim t As Double = Math.Max(0, Math.Min(1, mvarStart.GetVectorTo(p).DotProduct(d) / l2))
            Return mvarStart + d.MultiplyBy(t)
        End Function
        Public Function IsOn(ByVal p As Point3d) As Boolean
            Return GetClosestPointTo(p).IsEqualTo(p)
        End Function
        Public Function IsParallelTo(ByVal other As LineSegment3d) As Boolean
            Return Direction.IsParallelTo(other.Direction)
        End Function
        Public Function IsParallelTo(ByVal other As LineSegment3d, ByVal tol As Tolerance) As Boolean
            Return Direction.IsParallelTo(other.Direction, tol)
        End Function
    End Class

    Public Structure Scale3d
        Private mvarX, mvarY, mvarZ As Double
        Public Sub New(ByVal factor As Double)
            mvarX = factor : mvarY = factor : mvarZ = factor
        End Sub
        Friend Sub New(ByVal x As Double, ByVal y As Double, ByVal z As Double)
            mvarX = x : mvarY = y : mvarZ = z
        End Sub
        Public ReadOnly Property X As Double
            Get
                Return mvarX
            End Get
        End Property
        Public ReadOnly Property Y As Double
            Get
                Return mvarY
            End Get
        End Property
        Public ReadOnly Property Z As Double
            Get
                Return mvarZ
            End Get
        End Property
        Public Function Coordinate(ByVal i As Integer) As Double
            Return If(i = 0, mvarX, If(i = 1, mvarY, mvarZ))
        End Function
    End Structure

    ''' <summary>List-backed collection base for the geometry collections.</summary>
    Public MustInherit Class GeCollection(Of T)
        Implements IEnumerable(Of T), IDisposable
        Protected mvarItems As New List(Of T)
        Public Sub Add(ByVal value As T)
            mvarItems.Add(value)
        End Sub
        Public Sub Remove(ByVal value As T)
            Dim i As Integer = IndexOf(value)
            If i >= 0 Then mvarItems.RemoveAt(i)
        End Sub
        Public Sub RemoveAt(ByVal index As Integer)
            mvarItems.RemoveAt(index)
        End Sub
        Public Sub Clear()
            mvarItems.Clear()
        End Sub
        Public Function Contains(ByVal value As T) As Boolean
            Return IndexOf(value) >= 0
        End Function
        Friend Overridable Function IndexOf(ByVal value As T) As Integer
            Return mvarItems.IndexOf(value)
        End Function
        Public ReadOnly Property Count As Integer
            Get
                Return mvarItems.Count
            End Get
        End Property
        Default Public Property Item(ByVal index As Integer) As T
            Get
                Return mvarItems(index)
            End Get
            Set(value As T)
                mvarItems(index) = value
            End Set
        End Property
        Friend Function ToArray() As T()
            Return mvarItems.ToArray()
        End Function
        ''' <summary>By index, as the host's collections enumerate: items removed during a For Each are not an error.</summary>
        Private Iterator Function GetEnumeratorT() As IEnumerator(Of T) Implements IEnumerable(Of T).GetEnumerator
            Dim i As Integer = 0
            While i < mvarItems.Count
                Yield mvarItems(i)
                i += 1
            End While
        End Function
        Private Function GetEnumeratorO() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumeratorT()
        End Function
        ''' <summary>
        ''' Dispose does nothing in this stub, whereas the host's geometry collections wrap native
        ''' memory that their Dispose releases.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class Point3dCollection
        Inherits GeCollection(Of Point3d)
        Public Sub New()
        End Sub
        Friend Overrides Function IndexOf(ByVal value As Point3d) As Integer
            Return mvarItems.FindIndex(Function(p) p.IsEqualTo(value))
        End Function
    End Class

    Public Class Point2dCollection
        Inherits GeCollection(Of Point2d)
        Public Sub New()
        End Sub
        Friend Overrides Function IndexOf(ByVal value As Point2d) As Integer
            Return mvarItems.FindIndex(Function(p) p.IsEqualTo(value))
        End Function
        Public Shadows Function GetEnumerator() As Point2dCollectionEnumerator
            Return New Point2dCollectionEnumerator(mvarItems)
        End Function
    End Class

    ''' <summary>
    ''' The stand-in's one enumerator, under the host's named ones (Point2dCollectionEnumerator,
    ''' ResultBufferEnumerator, BlockTableRecordEnumerator): walks a list by index.
    ''' </summary>
    Public Class ListEnumerator(Of T)
        Implements IEnumerator(Of T)
        Private mvarItems As IList(Of T)
        Private mvarIndex As Integer = -1
        Friend Sub New(ByVal items As IList(Of T))
            mvarItems = items
        End Sub
        Public ReadOnly Property Current As T Implements IEnumerator(Of T).Current
            Get
                Return mvarItems(mvarIndex)
            End Get
        End Property
        Private ReadOnly Property CurrentO As Object Implements IEnumerator.Current
            Get
                Return Current
            End Get
        End Property
        Public Function MoveNext() As Boolean Implements IEnumerator.MoveNext
            mvarIndex += 1
            Return mvarIndex < mvarItems.Count
        End Function
        Public Sub Reset() Implements IEnumerator.Reset
            mvarIndex = -1
        End Sub
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class Point2dCollectionEnumerator
        Inherits ListEnumerator(Of Point2d)
        Friend Sub New(ByVal items As List(Of Point2d))
            MyBase.New(items)
        End Sub
    End Class

    Public Class IntegerCollection
        Inherits GeCollection(Of Integer)
    End Class

End Namespace
