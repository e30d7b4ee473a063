' Stand-in for the CAD host's entities (Autodesk.AutoCAD.DatabaseServices): Entity and Curve,
' Polyline, Line, Arc, Circle, texts, block references with attributes. Geometry (extents,
' intersections, closest points, transforms) is computed in the XY plane from plain segments.
Imports System.Collections.Generic
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.GraphicsInterface
Imports Autodesk.AutoCAD.Colors
Imports RtException = Autodesk.AutoCAD.Runtime.Exception

Namespace Autodesk.AutoCAD.DatabaseServices

    Public Enum Intersect
        OnBothOperands = 0
        ExtendThis = 1
        ExtendArgument = 2
        ExtendBoth = 3
        ''' <summary>No extension, as OnBothOperands.</summary>
        ExtendNone = 4
    End Enum

    Public Enum AttachmentPoint
        TopLeft = 1
        TopCenter = 2
        TopRight = 3
        MiddleLeft = 4
        MiddleCenter = 5
        MiddleRight = 6
        BottomLeft = 7
        BottomCenter = 8
        BottomRight = 9
    End Enum

    Public Enum LineWeight
        ByLineWeightDefault = -3
        ByBlock = -2
        ByLayer = -1
        LineWeight000 = 0
        LineWeight005 = 5
        LineWeight009 = 9
        LineWeight013 = 13
        LineWeight015 = 15
        LineWeight018 = 18
        LineWeight020 = 20
        LineWeight025 = 25
        LineWeight030 = 30
        LineWeight035 = 35
        LineWeight040 = 40
        LineWeight050 = 50
        LineWeight053 = 53
        LineWeight060 = 60
        LineWeight070 = 70
        LineWeight080 = 80
        LineWeight090 = 90
        LineWeight100 = 100
        LineWeight106 = 106
        LineWeight120 = 120
        LineWeight140 = 140
        LineWeight158 = 158
        LineWeight200 = 200
        LineWeight211 = 211
    End Enum

    ''' <summary>A straight or circular piece of an entity, in the XY plane (z of the first point).</summary>
    Friend Class Seg
        Public IsArc As Boolean
        Public P1, P2 As Point3d
        Public Center As Point3d
        Public Radius, StartAngle, EndAngle As Double
        Public ExtStart, ExtEnd As Boolean

        Public Shared Function Line(ByVal p1 As Point3d, ByVal p2 As Point3d) As Seg
            Return New Seg With {.P1 = p1, .P2 = p2}
        End Function
        ''' <summary>Arc from a1 counter-clockwise to a2; P1/P2 are the points in traversal order.</summary>
        Public Shared Function Arc(ByVal c As Point3d, ByVal r As Double, ByVal a1 As Double, ByVal a2 As Double, ByVal reversed As Boolean) As Seg
            Dim s As New Seg With {.IsArc = True, .Center = c, .Radius = r, .StartAngle = Norm(a1), .EndAngle = Norm(a2)}
            If s.EndAngle <= s.StartAngle Then s.EndAngle += 2 * Math.PI
            s.P1 = s.At(If(reversed, s.EndAngle, s.StartAngle)) : s.P2 = s.At(If(reversed, s.StartAngle, s.EndAngle))
            Return s
        End Function
        ''' <summary>The arc of a polyline segment p1-p2 with the given bulge.</summary>
        Public Shared Function FromBulge(ByVal p1 As Point3d, ByVal p2 As Point3d, ByVal bulge As Double) As Seg
            If Math.Abs(bulge) < 0.000000000001 OrElse p1.IsEqualTo(p2) Then Return Line(p1, p2)
            Dim half As Double = p1.DistanceTo(p2) / 2
            Dim h As Double = bulge * half
            Dim r As Double = (half * half + h * h) / (2 * h)
            Dim d As Vector3d = p1.GetVectorTo(p2).GetNormal()
            Dim leftN As New Vector3d(-d.Y, d.X, 0)
            Dim mid As New Point3d((p1.X + p2.X) / 2, (p1.Y + p2.Y) / 2, p1.Z)
            Dim c As Point3d = mid + leftN.MultiplyBy(r - h)
            If bulge > 0 Then Return Arc(c, Math.Abs(r), Ang(c, p1), Ang(c, p2), False)
            Return Arc(c, Math.Abs(r), Ang(c, p2), Ang(c, p1), True)
        End Function
        Public Shared Function Norm(ByVal a As Double) As Double
            a = a Mod (2 * Math.PI)
            If a < 0 Then a += 2 * Math.PI
            Return a
        End Function
        Public Shared Function Ang(ByVal c As Point3d, ByVal p As Point3d) As Double
            Return Norm(Math.Atan2(p.Y - c.Y, p.X - c.X))
        End Function
        Public Function At(ByVal a As Double) As Point3d
            Return New Point3d(Center.X + Radius * Math.Cos(a), Center.Y + Radius * Math.Sin(a), Center.Z)
        End Function
        Public Function OnArc(ByVal a As Double) As Boolean
            If EndAngle - StartAngle >= 2 * Math.PI - 0.000000001 Then Return True
            a = Norm(a)
            If a < StartAngle - 0.000000001 Then a += 2 * Math.PI
            Return a <= EndAngle + 0.000000001
        End Function
        Public ReadOnly Property Length As Double
            Get
                Return If(IsArc, Radius * (EndAngle - StartAngle), P1.DistanceTo(P2))
            End Get
        End Property
        Public Function Closest(ByVal p As Point3d) As Point3d
            If Not IsArc Then
                Dim d As Vector3d = P1.GetVectorTo(P2)
                Dim l2 As Double = d.DotProduct(d)
                If l2 = 0 Then Return P1
                Dim t As Double = P1.GetVectorTo(p).DotProduct(d) / l2
                If Not ExtStart Then t = Math.Max(0, t)
                If Not ExtEnd Then t = Math.Min(1, t)
                Return P1 + d.MultiplyBy(t)
            End If
            If p.IsEqualTo(Center) Then Return P1
            Dim a As Double = Ang(Center, p)
            If OnArc(a) OrElse ExtStart Then Return At(a)
            Return If(p.DistanceTo(P1) <= p.DistanceTo(P2), P1, P2)
        End Function
        Public Function ExtentPoints() As List(Of Point3d)
            Dim l As New List(Of Point3d) From {P1, P2}
            If IsArc Then
                For k As Integer = 0 To 3
                    If OnArc(k * Math.PI / 2) Then l.Add(At(k * Math.PI / 2))
                Next
            End If
            Return l
        End Function
        Public Function Transformed(ByVal m As Matrix3d) As Seg
            If Not IsArc Then Return New Seg With {.P1 = P1.TransformBy(m), .P2 = P2.TransformBy(m), .ExtStart = ExtStart, .ExtEnd = ExtEnd}
            Dim c As Point3d = Center.TransformBy(m)
            Dim r As Double = Radius * Vector3d.XAxis.TransformBy(m).Length
            Dim mirrored As Boolean = Vector3d.XAxis.TransformBy(m).CrossProduct(Vector3d.YAxis.TransformBy(m)).Z < 0
            Dim s1 As Point3d = At(StartAngle).TransformBy(m), s2 As Point3d = At(EndAngle).TransformBy(m)
            If EndAngle - StartAngle >= 2 * Math.PI - 0.000000001 Then Return Arc(c, r, 0, 2 * Math.PI, False)
            Dim rev As Boolean = Not P1.IsEqualTo(At(StartAngle))
            If mirrored Then Return Arc(c, r, Ang(c, s2), Ang(c, s1), Not rev)
            Return Arc(c, r, Ang(c, s1), Ang(c, s2), rev)
        End Function

        ''' <summary>Intersections of two pieces; extension flags make lines infinite and arcs whole circles.</summary>
        Public Shared Function Intersections(ByVal a As Seg, ByVal b As Seg) As List(Of Point3d)
            Dim res As New List(Of Point3d)
            If Not a.IsArc AndAlso Not b.IsArc Then
                Dim d1 As Vector3d = a.P1.GetVectorTo(a.P2), d2 As Vector3d = b.P1.GetVectorTo(b.P2)
                Dim den As Double = d1.X * d2.Y - d1.Y * d2.X
                If Math.Abs(den) < 0.000000000001 * Math.Max(1, d1.Length * d2.Length) Then
                    ' Collinear overlapping pieces meet at the end points that lie on the other piece.
                    For Each p As Point3d In {a.P1, a.P2}
                        If b.Closest(p).IsEqualTo(p) Then res.Add(p)
                    Next
                    For Each p As Point3d In {b.P1, b.P2}
                        If a.Closest(p).IsEqualTo(p) Then res.Add(p)
                    Next
                    Return res
                End If
                Dim w As Vector3d = a.P1.GetVectorTo(b.P1)
                Dim t As Double = (w.X * d2.Y - w.Y * d2.X) / den
                Dim u As Double = (w.X * d1.Y - w.Y * d1.X) / den
                If a.InRange(t) AndAlso b.InRange(u) Then res.Add(a.P1 + d1.MultiplyBy(t))
                Return res
            End If
            If a.IsArc AndAlso Not b.IsArc Then Return Intersections(b, a)
            Dim cands As New List(Of Point3d)
            If Not a.IsArc Then
                ' Line with circle.
                Dim d As Vector3d = a.P1.GetVectorTo(a.P2)
                Dim f As Vector3d = b.Center.GetVectorTo(a.P1)
                Dim qa As Double = d.DotProduct(d), qb As Double = 2 * f.DotProduct(d), qc As Double = f.DotProduct(f) - b.Radius * b.Radius
                Dim disc As Double = qb * qb - 4 * qa * qc
                If qa = 0 OrElse disc < -0.000000001 * qa Then Return res
                disc = Math.Sqrt(Math.Max(0, disc))
                For Each t As Double In {(-qb - disc) / (2 * qa), (-qb + disc) / (2 * qa)}
                    If a.InRange(t) Then cands.Add(a.P1 + d.MultiplyBy(t))
                Next
            Else
                ' Circle with circle.
                Dim dist As Double = a.Center.DistanceTo(b.Center)
                If dist < 0.000000000001 OrElse dist > a.Radius + b.Radius + 0.000000001 OrElse dist < Math.Abs(a.Radius - b.Radius) - 0.000000001 Then Return res
                Dim x As Double = (dist * dist + a.Radius * a.Radius - b.Radius * b.Radius) / (2 * dist)
                Dim y As Double = Math.Sqrt(Math.Max(0, a.Radius * a.Radius - x * x))
                Dim e As Vector3d = a.Center.GetVectorTo(b.Center).GetNormal()
                Dim n As New Vector3d(-e.Y, e.X, 0)
                cands.Add(a.Center + e.MultiplyBy(x) + n.MultiplyBy(y))
                cands.Add(a.Center + e.MultiplyBy(x) - n.MultiplyBy(y))
            End If
            For Each p As Point3d In cands
                If (Not a.IsArc OrElse a.ExtStart OrElse a.OnArc(Ang(a.Center, p))) AndAlso (b.ExtStart OrElse b.OnArc(Ang(b.Center, p))) Then
                    If Not res.Exists(Function(q) q.IsEqualTo(p)) Then res.Add(p)
                End If
            Next
            Return res
        End Function
        Private Function InRange(ByVal t As Double) As Boolean
            Return (ExtStart OrElse t >= -0.000000001) AndAlso (ExtEnd OrElse t <= 1.000000001)
        End Function
    End Class

    ''' <summary>Base of everything drawn: layer, colour, linetype and the geometry services.</summary>
    Public MustInherit Class Entity
        Inherits DBObject
        Friend mvarLayer As String = "0"
        Friend mvarColor As Color = Color.FromColorIndex(ColorMethod.ByLayer, 256)
        Friend mvarLinetype As String = "ByLayer"
        Friend mvarLtScale As Double = 1
        Friend mvarLineWeight As LineWeight = LineWeight.ByLayer
        Friend mvarVisible As Boolean = True

        ''' <summary>The pieces the entity is made of (empty for entities without curves).</summary>
        Friend Overridable Function Segs() As List(Of Seg)
            Return New List(Of Seg)
        End Function
        ''' <summary>The entity's own transform (overrules are applied by TransformBy).</summary>
        Friend MustOverride Sub SubTransformBy(ByVal m As Matrix3d)
        ''' <summary>Grip points; MoveGrip moves one of them.</summary>
        Friend Overridable Function GripPts() As List(Of Point3d)
            Dim l As New List(Of Point3d)
            For Each s As Seg In Segs()
                If Not l.Exists(Function(p) p.IsEqualTo(s.P1)) Then l.Add(s.P1)
                If Not l.Exists(Function(p) p.IsEqualTo(s.P2)) Then l.Add(s.P2)
            Next
            Return l
        End Function
        Friend Overridable Sub MoveGrip(ByVal index As Integer, ByVal offset As Vector3d)
            SubTransformBy(Matrix3d.Displacement(offset))
        End Sub

        Public Property Color As Color
            Get
                Return mvarColor
            End Get
            Set(value As Color)
                mvarColor = value
            End Set
        End Property
        Public Property ColorIndex As Integer
            Get
                Return mvarColor.ColorIndex
            End Get
            Set(value As Integer)
                mvarColor = Color.FromColorIndex(ColorMethod.ByAci, CShort(value))
            End Set
        End Property
        Public Property Layer As String
            Get
                Return mvarLayer
            End Get
            Set(value As String)
                If mvarDatabase IsNot Nothing AndAlso Not CType(mvarDatabase.LayerTableId.mvarObject, LayerTable).Has(value) Then
                    Throw New RtException(ErrorStatus.KeyNotFound, "eKeyNotFound: layer " & value)
                End If
                mvarLayer = value
            End Set
        End Property
        Public Property LayerId As ObjectId
            Get
                Dim db As Database = If(mvarDatabase, HostApplicationServices.WorkingDatabase)
                Dim t As LayerTable = CType(db.LayerTableId.mvarObject, LayerTable)
                Return If(t.Has(mvarLayer), t.Item(mvarLayer), ObjectId.Null)
            End Get
            Set(value As ObjectId)
                mvarLayer = CType(value.mvarObject, LayerTableRecord).Name
            End Set
        End Property
        Public Property Linetype As String
            Get
                Return mvarLinetype
            End Get
            Set(value As String)
                If mvarDatabase IsNot Nothing AndAlso Not CType(mvarDatabase.LinetypeTableId.mvarObject, LinetypeTable).Has(value) Then
                    Throw New RtException(ErrorStatus.KeyNotFound, "eKeyNotFound: linetype " & value)
                End If
                mvarLinetype = value
            End Set
        End Property
        Public Property LinetypeScale As Double
            Get
                Return mvarLtScale
            End Get
            Set(value As Double)
                mvarLtScale = value
            End Set
        End Property
        Public Property LineWeight As LineWeight
            Get
                Return mvarLineWeight
            End Get
            Set(value As LineWeight)
                mvarLineWeight = value
            End Set
        End Property
        Public Property Visible As Boolean
            Get
                Return mvarVisible
            End Get
            Set(value As Boolean)
                mvarVisible = value
            End Set
        End Property
        Public ReadOnly Property BlockId As ObjectId
            Get
                Return mvarOwnerId
            End Get
        End Property
        Public ReadOnly Property BlockName As String
            Get
                Dim btr As BlockTableRecord = TryCast(mvarOwnerId.mvarObject, BlockTableRecord)
                Return If(btr Is Nothing, "", btr.Name)
            End Get
        End Property

        ''' <summary>Takes layer, colour and linetype from the current settings of the database.</summary>
        Public Sub SetDatabaseDefaults()
            Dim db As Database = If(mvarDatabase, HostApplicationServices.WorkingDatabase)
            If db Is Nothing Then Return
            If Not db.Clayer.IsNull Then mvarLayer = CType(db.Clayer.mvarObject, LayerTableRecord).Name
            mvarColor = db.Cecolor
            ' Linetype, linetype scale and lineweight are always reset to ByLayer, 1 and ByLayer.
            ' AutoCAD's SetDatabaseDefaults takes them from the database's current settings
            ' (CELTYPE, CELTSCALE, CELWEIGHT), just as it does for layer and colour.
            mvarLinetype = "ByLayer" : mvarLtScale = 1 : mvarLineWeight = LineWeight.ByLayer
        End Sub

        Public Overridable ReadOnly Property GeometricExtents As Extents3d
            Get
                Dim pts As New List(Of Point3d)
                For Each s As Seg In Segs() : pts.AddRange(s.ExtentPoints()) : Next
                Return Extents3d.FromPoints(pts)
            End Get
        End Property
        Public Overrides ReadOnly Property Bounds As Extents3d?
            Get
                Try
                    Return GeometricExtents
                Catch ex As RtException
                    Return Nothing
                End Try
            End Get
        End Property
        Public Function GeometryExtentsBestFit() As Extents3d
            Return GeometricExtents
        End Function

        ''' <summary>Points where this entity meets ent (extended as intType says) are added to points.</summary>
        Public Sub IntersectWith(ByVal ent As Entity, ByVal intType As Intersect, ByVal points As Point3dCollection, ByVal thisGraphicSystemMarker As IntPtr, ByVal otherGraphicSystemMarker As IntPtr)
            ' Intersections are computed from the XY-plane pieces, and both graphic system markers
            ' are ignored. AutoCAD intersects the curves in 3D, so entities at different
            ' elevations give no points there but can give points here.
            Dim mine As List(Of Seg) = ExtendedSegs(intType = Intersect.ExtendThis OrElse intType = Intersect.ExtendBoth)
            Dim theirs As List(Of Seg) = ent.ExtendedSegs(intType = Intersect.ExtendArgument OrElse intType = Intersect.ExtendBoth)
            For Each a As Seg In mine
                For Each b As Seg In theirs
                    For Each p As Point3d In Seg.Intersections(a, b)
                        If Not points.Contains(p) Then points.Add(p)
                    Next
                Next
            Next
        End Sub
        ''' <summary>Segs, with the open ends of a curve made unbounded when extend is set.</summary>
        Friend Overridable Function ExtendedSegs(ByVal extend As Boolean) As List(Of Seg)
            Dim l As List(Of Seg) = Segs()
            If extend AndAlso l.Count > 0 AndAlso TypeOf Me Is Curve AndAlso Not CType(Me, Curve).IsClosedCurve Then
                l(0).ExtStart = True
                If l(l.Count - 1).IsArc Then l(l.Count - 1).ExtStart = True Else l(l.Count - 1).ExtEnd = True
            End If
            Return l
        End Function

        ''' <summary>Transforms the entity, through a TransformOverrule when one applies.</summary>
        Public Sub TransformBy(ByVal transform As Matrix3d)
            Dim o As TransformOverrule = Overrule.FindOverrule(Of TransformOverrule)(Me)
            If o IsNot Nothing Then o.TransformBy(Me, transform) Else SubTransformBy(transform)
        End Sub
        Public Function GetTransformedCopy(ByVal transform As Matrix3d) As Entity
            Dim o As TransformOverrule = Overrule.FindOverrule(Of TransformOverrule)(Me)
            If o IsNot Nothing Then Return o.GetTransformedCopy(Me, transform)
            Return OwnTransformedCopy(transform)
        End Function
        Friend Function OwnTransformedCopy(ByVal transform As Matrix3d) As Entity
            Dim c As Entity = CType(Clone(), Entity)
            c.SubTransformBy(transform)
            Return c
        End Function
        ''' <summary>The simpler entities this one breaks into (through a TransformOverrule when one applies).</summary>
        Public Sub Explode(ByVal entitySet As DBObjectCollection)
            Dim o As TransformOverrule = Overrule.FindOverrule(Of TransformOverrule)(Me)
            If o IsNot Nothing Then o.Explode(Me, entitySet) Else SubExplode(entitySet)
        End Sub
        Friend Overridable Sub SubExplode(ByVal entitySet As DBObjectCollection)
            For Each s As Seg In Segs()
                Dim e As Entity
                If s.IsArc Then e = New Arc(s.Center, s.Radius, s.StartAngle, s.EndAngle) Else e = New Line(s.P1, s.P2)
                e.mvarLayer = mvarLayer : e.mvarColor = mvarColor : e.mvarLinetype = mvarLinetype : e.mvarLineWeight = mvarLineWeight
                entitySet.Add(e)
            Next
        End Sub

        ''' <summary>Snap points (end, mid, centre, nearest, perpendicular), through an OsnapOverrule when one applies.</summary>
        Public Sub GetObjectSnapPoints(ByVal snapMode As ObjectSnapModes, ByVal gsSelectionMark As IntPtr, ByVal pickPoint As Point3d, ByVal lastPoint As Point3d, ByVal viewTransform As Matrix3d, ByVal snapPoints As Point3dCollection, ByVal geometryIds As IntegerCollection)
            Dim o As OsnapOverrule = Overrule.FindOverrule(Of OsnapOverrule)(Me)
            If o IsNot Nothing Then
                o.GetObjectSnapPoints(Me, snapMode, gsSelectionMark, pickPoint, lastPoint, viewTransform, snapPoints, geometryIds)
            Else
                SubGetObjectSnapPoints(snapMode, pickPoint, lastPoint, snapPoints)
            End If
        End Sub
        Public Sub GetObjectSnapPoints(ByVal snapMode As ObjectSnapModes, ByVal gsSelectionMark As IntPtr, ByVal pickPoint As Point3d, ByVal lastPoint As Point3d, ByVal viewTransform As Matrix3d, ByVal snapPoints As Point3dCollection, ByVal geometryIds As IntegerCollection, ByVal insertionMat As Matrix3d)
            Dim o As OsnapOverrule = Overrule.FindOverrule(Of OsnapOverrule)(Me)
            If o IsNot Nothing Then
                o.GetObjectSnapPoints(Me, snapMode, gsSelectionMark, pickPoint, lastPoint, viewTransform, snapPoints, geometryIds, insertionMat)
            Else
                Dim c As Entity = OwnTransformedCopy(insertionMat)
                c.SubGetObjectSnapPoints(snapMode, pickPoint, lastPoint, snapPoints)
            End If
        End Sub
        Friend Overridable Sub SubGetObjectSnapPoints(ByVal snapMode As ObjectSnapModes, ByVal pickPoint As Point3d, ByVal lastPoint As Point3d, ByVal snapPoints As Point3dCollection)
            For Each s As Seg In Segs()
                Select Case snapMode
                    Case ObjectSnapModes.ModeEnd
                        snapPoints.Add(s.P1) : snapPoints.Add(s.P2)
                    Case ObjectSnapModes.ModeMid
                        If s.IsArc Then snapPoints.Add(s.At((s.StartAngle + s.EndAngle) / 2)) Else snapPoints.Add(New LineSegment3d(s.P1, s.P2).MidPoint)
                    Case ObjectSnapModes.ModeCenter
                        If s.IsArc Then snapPoints.Add(s.Center)
                    Case ObjectSnapModes.ModeNear
                        snapPoints.Add(s.Closest(pickPoint))
                    Case ObjectSnapModes.ModePerpendicular
                        Dim e As Seg = Seg.Line(s.P1, s.P2)
                        If Not s.IsArc Then e.ExtStart = True : e.ExtEnd = True : snapPoints.Add(e.Closest(lastPoint))
                    Case ObjectSnapModes.ModeIns
                        If TypeOf Me Is BlockReference Then snapPoints.Add(CType(Me, BlockReference).Position)
                End Select
            Next
        End Sub

        ''' <summary>Grip points, through a GripOverrule when one applies.</summary>
        Public Sub GetGripPoints(ByVal gripPoints As Point3dCollection, ByVal snapModes As IntegerCollection, ByVal geometryIds As IntegerCollection)
            Dim o As GripOverrule = Overrule.FindOverrule(Of GripOverrule)(Me)
            If o IsNot Nothing Then o.GetGripPoints(Me, gripPoints, snapModes, geometryIds) Else SubGetGripPoints(gripPoints)
        End Sub
        Public Sub GetGripPoints(ByVal grips As GripDataCollection, ByVal curViewUnitSize As Double, ByVal gripSize As Integer, ByVal curViewDir As Vector3d, ByVal bitFlags As GetGripPointsFlags)
            Dim o As GripOverrule = Overrule.FindOverrule(Of GripOverrule)(Me)
            If o IsNot Nothing Then o.GetGripPoints(Me, grips, curViewUnitSize, gripSize, curViewDir, bitFlags) Else SubGetGripPoints(grips)
        End Sub
        Public Sub GetStretchPoints(ByVal stretchPoints As Point3dCollection)
            Dim o As GripOverrule = Overrule.FindOverrule(Of GripOverrule)(Me)
            If o IsNot Nothing Then o.GetStretchPoints(Me, stretchPoints) Else SubGetGripPoints(stretchPoints)
        End Sub
        Public Sub MoveGripPointsAt(ByVal indices As IntegerCollection, ByVal offset As Vector3d)
            Dim o As GripOverrule = Overrule.FindOverrule(Of GripOverrule)(Me)
            If o IsNot Nothing Then o.MoveGripPointsAt(Me, indices, offset) Else SubMoveGripPointsAt(indices, offset)
        End Sub
        Public Sub MoveGripPointsAt(ByVal grips As GripDataCollection, ByVal offset As Vector3d, ByVal bitFlags As MoveGripPointsFlags)
            Dim o As GripOverrule = Overrule.FindOverrule(Of GripOverrule)(Me)
            If o IsNot Nothing Then o.MoveGripPointsAt(Me, grips, offset, bitFlags) Else SubMoveGripPointsAt(grips, offset)
        End Sub
        Public Sub MoveStretchPointsAt(ByVal indices As IntegerCollection, ByVal offset As Vector3d)
            Dim o As GripOverrule = Overrule.FindOverrule(Of GripOverrule)(Me)
            If o IsNot Nothing Then o.MoveStretchPointsAt(Me, indices, offset) Else SubMoveGripPointsAt(indices, offset)
        End Sub
        Friend Sub SubGetGripPoints(ByVal pts As Point3dCollection)
            For Each p As Point3d In GripPts() : pts.Add(p) : Next
        End Sub
        Friend Sub SubGetGripPoints(ByVal grips As GripDataCollection)
            For Each p As Point3d In GripPts() : grips.Add(New GripData With {.GripPoint = p}) : Next
        End Sub
        Friend Sub SubMoveGripPointsAt(ByVal indices As IntegerCollection, ByVal offset As Vector3d)
            For Each i As Integer In indices : MoveGrip(i, offset) : Next
        End Sub
        Friend Sub SubMoveGripPointsAt(ByVal grips As GripDataCollection, ByVal offset As Vector3d)
            Dim pts As List(Of Point3d) = GripPts()
            For Each g As GripData In grips
                Dim i As Integer = pts.FindIndex(Function(p) p.IsEqualTo(g.GripPoint))
                If i >= 0 Then MoveGrip(i, offset)
            Next
        End Sub

        ''' <summary>The entity's own drawing: its pieces as lines and arcs.</summary>
        Friend Overridable Function SubWorldDraw(ByVal wd As WorldDraw) As Boolean
            Dim prev As Short = wd.SubEntityTraits.Color
            wd.SubEntityTraits.Color = mvarColor.ColorIndex
            For Each s As Seg In Segs()
                If Not s.IsArc Then
                    wd.Geometry.WorldLine(s.P1, s.P2)
                ElseIf s.EndAngle - s.StartAngle >= 2 * Math.PI - 0.000000001 Then
                    wd.Geometry.Circle(s.Center, s.Radius, Vector3d.ZAxis)
                Else
                    wd.Geometry.CircularArc(s.Center, s.Radius, Vector3d.ZAxis, New Vector3d(Math.Cos(s.StartAngle), Math.Sin(s.StartAngle), 0), s.EndAngle - s.StartAngle, ArcType.ArcSimple)
                End If
            Next
            wd.SubEntityTraits.Color = prev
            Return True
        End Function

        Friend Overrides Sub WriteFields(ByVal w As DrawingFileWriter)
            w.Field("layer", mvarLayer) : w.Field("color", mvarColor.ToString()) : w.Field("linetype", mvarLinetype)
            w.Field("ltscale", mvarLtScale) : w.Field("lweight", CInt(mvarLineWeight))
            If Not mvarVisible Then w.Field("invisible", True)
            MyBase.WriteFields(w)
        End Sub
        Friend Overrides Function ReadField(ByVal key As String, ByVal value As String, ByVal r As DrawingFileReader) As Boolean
            Select Case key
                Case "layer" : mvarLayer = value
                Case "color" : mvarColor = Color.Parse(value)
                Case "linetype" : mvarLinetype = value
                Case "ltscale" : mvarLtScale = r.Dbl(value)
                Case "lweight" : mvarLineWeight = CType(CInt(value), LineWeight)
                Case "invisible" : mvarVisible = False
                Case Else : Return MyBase.ReadField(key, value, r)
            End Select
            Return True
        End Function
    End Class

    Public MustInherit Class Curve
        Inherits Entity
        Friend Overridable ReadOnly Property IsClosedCurve As Boolean
            Get
                Return False
            End Get
        End Property
        Public Overridable Property StartPoint As Point3d
            Get
                Return Segs()(0).P1
            End Get
            Set(value As Point3d)
                Throw New RtException(ErrorStatus.NotApplicable, "eNotApplicable")
            End Set
        End Property
        Public Overridable Property EndPoint As Point3d
            Get
                Dim l As List(Of Seg) = Segs()
                Return l(l.Count - 1).P2
            End Get
            Set(value As Point3d)
                Throw New RtException(ErrorStatus.NotApplicable, "eNotApplicable")
            End Set
        End Property
        ''' <summary>The point of the curve (of its extension too, when extend) nearest to p.</summary>
        Public Function GetClosestPointTo(ByVal givenPoint As Point3d, ByVal extend As Boolean) As Point3d
            Dim best As Point3d = givenPoint
            Dim bestD As Double = Double.MaxValue
            For Each s As Seg In ExtendedSegs(extend)
                Dim q As Point3d = s.Closest(givenPoint)
                If q.DistanceTo(givenPoint) < bestD Then bestD = q.DistanceTo(givenPoint) : best = q
            Next
            If bestD = Double.MaxValue Then Throw New RtException(ErrorStatus.InvalidInput, "eDegenerateGeometry")
            Return best
        End Function
        ''' <summary>The point of the curve nearest to p as seen along direction (where the line through p meets it).</summary>
        Public Function GetClosestPointTo(ByVal givenPoint As Point3d, ByVal direction As Vector3d, ByVal extend As Boolean) As Point3d
            Dim ray As Seg = Seg.Line(givenPoint, givenPoint + direction)
            ray.ExtStart = True : ray.ExtEnd = True
            Dim best As Point3d = givenPoint
            Dim bestD As Double = Double.MaxValue
            Dim n As Vector3d = New Vector3d(-direction.Y, direction.X, 0).GetNormal()
            For Each s As Seg In ExtendedSegs(extend)
                Dim hits As List(Of Point3d) = Seg.Intersections(ray, s)
                For Each q As Point3d In hits
                    If q.DistanceTo(givenPoint) < bestD Then bestD = q.DistanceTo(givenPoint) : best = q
                Next
            Next
            If bestD < Double.MaxValue Then Return best
            ' No crossing: the end point nearest to the line through p.
            For Each s As Seg In ExtendedSegs(extend)
                For Each q As Point3d In {s.P1, s.P2}
                    Dim d As Double = Math.Abs(givenPoint.GetVectorTo(q).DotProduct(n))
                    If d < bestD Then bestD = d : best = q
                Next
            Next
            Return best
        End Function
    End Class

    Public Class Line
        Inherits Curve
        Friend mvarStart, mvarEnd As Point3d
        Public Sub New()
        End Sub
        Public Sub New(ByVal pointer1 As Point3d, ByVal pointer2 As Point3d)
            mvarStart = pointer1 : mvarEnd = pointer2
        End Sub
        Friend Overrides Function Segs() As List(Of Seg)
            Return New List(Of Seg) From {Seg.Line(mvarStart, mvarEnd)}
        End Function
        Public Overrides Property StartPoint As Point3d
            Get
                Return mvarStart
            End Get
            Set(value As Point3d)
                mvarStart = value
            End Set
        End Property
        Public Overrides Property EndPoint As Point3d
            Get
                Return mvarEnd
            End Get
            Set(value As Point3d)
                mvarEnd = value
            End Set
        End Property
        Public ReadOnly Property Length As Double
            Get
                Return mvarStart.DistanceTo(mvarEnd)
            End Get
        End Property
        Friend Overrides Sub SubTransformBy(ByVal m As Matrix3d)
            mvarStart = mvarStart.TransformBy(m) : mvarEnd = mvarEnd.TransformBy(m)
        End Sub
        ''' <summary>
        ''' Only the start and end grips exist here, so any index other than 0 moves the end point.
        ''' AutoCAD's Line also has a midpoint grip, which moves the whole line.
        ''' </summary>
        Friend Overrides Sub MoveGrip(ByVal index As Integer, ByVal offset As Vector3d)
            If index = 0 Then mvarStart += offset Else mvarEnd += offset
        End Sub
        Friend Overrides Sub WriteFields(ByVal w As DrawingFileWriter)
            MyBase.WriteFields(w)
            w.Field("start", mvarStart) : w.Field("end", mvarEnd)
        End Sub
        Friend Overrides Function ReadField(ByVal key As String, ByVal value As String, ByVal r As DrawingFileReader) As Boolean
            Select Case key
                Case "start" : mvarStart = r.Pt(value)
                Case "end" : mvarEnd = r.Pt(value)
                Case Else : Return MyBase.ReadField(key, value, r)
            End Select
            Return True
        End Function
    End Class

    Public Class Circle
        Inherits Curve
        Friend mvarCenter As Point3d
        Friend mvarRadius As Double
        Public Sub New()
        End Sub
        Public Sub New(ByVal center As Point3d, ByVal normal As Vector3d, ByVal radius As Double)
            ' The normal argument is ignored, so the circle always lies parallel to the XY plane.
            ' AutoCAD's Circle keeps the normal it is given.
            mvarCenter = center : mvarRadius = radius
        End Sub
        Friend Overrides ReadOnly Property IsClosedCurve As Boolean
            Get
                Return True
            End Get
        End Property
        Friend Overrides Function Segs() As List(Of Seg)
            Return New List(Of Seg) From {Seg.Arc(mvarCenter, mvarRadius, 0, 2 * Math.PI, False)}
        End Function
        Friend Overrides Function GripPts() As List(Of Point3d)
            ' A circle gets only its centre as a grip here. AutoCAD's Circle also has four
            ' quadrant grips, which change the radius.
            Return New List(Of Point3d) From {mvarCenter}
        End Function
        Friend Overrides Sub SubTransformBy(ByVal m As Matrix3d)
            mvarRadius *= Vector3d.XAxis.TransformBy(m).Length
            mvarCenter = mvarCenter.TransformBy(m)
        End Sub
        Friend Overrides Sub WriteFields(ByVal w As DrawingFileWriter)
            MyBase.WriteFields(w)
            w.Field("center", mvarCenter) : w.Field("radius", mvarRadius)
        End Sub
        Friend Overrides Function ReadField(ByVal key As String, ByVal value As String, ByVal r As DrawingFileReader) As Boolean
            Select Case key
                Case "center" : mvarCenter = r.Pt(value)
                Case "radius" : mvarRadius = r.Dbl(value)
                Case Else : Return MyBase.ReadField(key, value, r)
            End Select
            Return True
        End Function
    End Class

    ''' <summary>Arc counter-clockwise from StartAngle to EndAngle.</summary>
    Public Class Arc
        Inherits Curve
        Friend mvarCenter As Point3d
        Friend mvarRadius, mvarStartAngle, mvarEndAngle As Double
        Public Sub New()
        End Sub
        Public Sub New(ByVal center As Point3d, ByVal radius As Double, ByVal startAngle As Double, ByVal endAngle As Double)
            mvarCenter = center : mvarRadius = radius : mvarStartAngle = startAngle : mvarEndAngle = endAngle
        End Sub
        Friend Overrides Function Segs() As List(Of Seg)
            Return New List(Of Seg) From {Seg.Arc(mvarCenter, mvarRadius, mvarStartAngle, mvarEndAngle, False)}
        End Function
        Friend Overrides Sub SubTransformBy(ByVal m As Matrix3d)
            Dim s As Seg = Segs()(0).Transformed(m)
            mvarCenter = s.Center : mvarRadius = s.Radius : mvarStartAngle = s.StartAngle : mvarEndAngle = Seg.Norm(s.EndAngle)
        End Sub
        Friend Overrides Sub WriteFields(ByVal w As DrawingFileWriter)
            MyBase.WriteFields(w)
            w.Field("center", mvarCenter) : w.Field("radius", mvarRadius) : w.Field("startangle", mvarStartAngle) : w.Field("endangle", mvarEndAngle)
        End Sub
        Friend Overrides Function ReadField(ByVal key As String, ByVal value As String, ByVal r As DrawingFileReader) As Boolean
            Select Case key
                Case "center" : mvarCenter = r.Pt(value)
                Case "radius" : mvarRadius = r.Dbl(value)
                Case "startangle" : mvarStartAngle = r.Dbl(value)
                Case "endangle" : mvarEndAngle = r.Dbl(value)
                Case Else : Return MyBase.ReadField(key, value, r)
            End Select
            Return True
        End Function
    End Class

    ''' <summary>An ellipse; the plug-in only tests for the type (balloons), so it carries no geometry here.</summary>
    Public Class Ellipse
        Inherits Curve
        ''' <summary>
        ''' The body is empty, so transforming, moving or scaling an Ellipse leaves it unchanged.
        ''' AutoCAD's Ellipse is transformed like any other curve.
        ''' </summary>
        Friend Overrides Sub SubTransformBy(ByVal m As Matrix3d)
        End Sub
    End Class

    ''' <summary>A heavy 2D polyline; the plug-in only tests for the type (balloons).</summary>
    Public Class Polyline2d
        Inherits Curve
        ''' <summary>
        ''' The body is empty, so a Polyline2d is never moved or scaled here. AutoCAD transforms
        ''' every vertex of a heavy polyline.
        ''' </summary>
        Friend Overrides Sub SubTransformBy(ByVal m As Matrix3d)
        End Sub
    End Class

    ''' <summary>Lightweight polyline: vertices with bulges (bulge = tan(angle/4), positive counter-clockwise).</summary>
    Public Class Polyline
        Inherits Curve
        Friend mvarPts As New List(Of Point2d)
        Friend mvarBulges As New List(Of Double)
        Friend mvarClosed As Boolean
        Friend mvarElevation As Double

        Public Sub New()
        End Sub
        Public Sub New(ByVal vertices As Integer)
        End Sub
        Friend Overrides Sub DeepenCopy()
            MyBase.DeepenCopy()
            mvarPts = New List(Of Point2d)(mvarPts)
            mvarBulges = New List(Of Double)(mvarBulges)
        End Sub
        Friend Overrides ReadOnly Property IsClosedCurve As Boolean
            Get
                Return mvarClosed
            End Get
        End Property
        Public ReadOnly Property NumberOfVertices As Integer
            Get
                Return mvarPts.Count
            End Get
        End Property
        Public Property Closed As Boolean
            Get
                Return mvarClosed
            End Get
            Set(value As Boolean)
                mvarClosed = value
            End Set
        End Property
        Public ReadOnly Property Normal As Vector3d
            Get
                ' The normal is fixed to the Z axis and cannot be set. AutoCAD's Polyline stores
                ' its own normal, and the vertices lie in the plane that normal defines.
                Return Vector3d.ZAxis
            End Get
        End Property
        Private Sub CheckIndex(ByVal index As Integer)
            If index < 0 OrElse index >= mvarPts.Count Then Throw New RtException(ErrorStatus.InvalidInput, "eInvalidIndex")
        End Sub
        Public Sub AddVertexAt(ByVal index As Integer, ByVal pt As Point2d, ByVal bulge As Double, ByVal startWidth As Double, ByVal endWidth As Double)
            If index < 0 OrElse index > mvarPts.Count Then Throw New RtException(ErrorStatus.InvalidInput, "eInvalidIndex")
            ' The start and end widths are ignored, and only the point and bulge are stored.
            ' AutoCAD's Polyline keeps a width pair for each vertex.
            mvarPts.Insert(index, pt) : mvarBulges.Insert(index, bulge)
        End Sub
        Public Sub RemoveVertexAt(ByVal index As Integer)
            CheckIndex(index)
            mvarPts.RemoveAt(index) : mvarBulges.RemoveAt(index)
        End Sub
        Public Function GetPoint2dAt(ByVal index As Integer) As Point2d
            CheckIndex(index)
            Return mvarPts(index)
        End Function
        Public Function GetPoint3dAt(ByVal index As Integer) As Point3d
            CheckIndex(index)
            Return New Point3d(mvarPts(index).X, mvarPts(index).Y, mvarElevation)
        End Function
        Public Sub SetPointAt(ByVal index As Integer, ByVal pt As Point2d)
            CheckIndex(index)
            mvarPts(index) = pt
        End Sub
        Public Function GetBulgeAt(ByVal index As Integer) As Double
            CheckIndex(index)
            Return mvarBulges(index)
        End Function
        Public Sub SetBulgeAt(ByVal index As Integer, ByVal bulge As Double)
            CheckIndex(index)
            mvarBulges(index) = bulge
        End Sub
        ''' <summary>The straight segment from vertex index to the next (the first, for the closing one).</summary>
        Public Function GetLineSegmentAt(ByVal index As Integer) As LineSegment3d
            CheckIndex(index)
            Dim nxt As Integer = index + 1
            If nxt = mvarPts.Count Then
                If Not mvarClosed Then Throw New RtException(ErrorStatus.InvalidInput, "eInvalidIndex")
                nxt = 0
            End If
            Return New LineSegment3d(GetPoint3dAt(index), GetPoint3dAt(nxt))
        End Function
        Friend Overrides Function Segs() As List(Of Seg)
            Dim l As New List(Of Seg)
            Dim n As Integer = mvarPts.Count
            Dim last As Integer = If(mvarClosed, n - 1, n - 2)
            For i As Integer = 0 To last
                l.Add(Seg.FromBulge(GetPoint3dAt(i), GetPoint3dAt((i + 1) Mod n), mvarBulges(i)))
            Next
            If l.Count = 0 AndAlso n = 1 Then l.Add(Seg.Line(GetPoint3dAt(0), GetPoint3dAt(0)))
            Return l
        End Function
        Public Overrides Property StartPoint As Point3d
            Get
                Return GetPoint3dAt(0)
            End Get
            Set(value As Point3d)
                SetPointAt(0, New Point2d(value.X, value.Y))
            End Set
        End Property
        Public Overrides Property EndPoint As Point3d
            Get
                Return If(mvarClosed, GetPoint3dAt(0), GetPoint3dAt(mvarPts.Count - 1))
            End Get
            Set(value As Point3d)
                SetPointAt(If(mvarClosed, 0, mvarPts.Count - 1), New Point2d(value.X, value.Y))
            End Set
        End Property
        Public ReadOnly Property Length As Double
            Get
                Dim t As Double = 0
                For Each s As Seg In Segs() : t += s.Length : Next
                Return t
            End Get
        End Property
        Friend Overrides Function GripPts() As List(Of Point3d)
            Dim l As New List(Of Point3d)
            For i As Integer = 0 To mvarPts.Count - 1 : l.Add(GetPoint3dAt(i)) : Next
            Return l
        End Function
        Friend Overrides Sub MoveGrip(ByVal index As Integer, ByVal offset As Vector3d)
            mvarPts(index) = New Point2d(mvarPts(index).X + offset.X, mvarPts(index).Y + offset.Y)
        End Sub
        Friend Overrides Sub SubTransformBy(ByVal m As Matrix3d)
            Dim mirrored As Boolean = Vector3d.XAxis.TransformBy(m).CrossProduct(Vector3d.YAxis.TransformBy(m)).Z < 0
            For i As Integer = 0 To mvarPts.Count - 1
                Dim p As Point3d = GetPoint3dAt(i).TransformBy(m)
                mvarPts(i) = New Point2d(p.X, p.Y)
                If mirrored Then mvarBulges(i) = -mvarBulges(i)
            Next
            If mvarPts.Count > 0 Then mvarElevation = New Point3d(0, 0, mvarElevation).TransformBy(m).Z
        End Sub
        ''' <summary>Appends a polyline, line or arc that touches this one's start or end.</summary>
        Public Sub JoinEntity(ByVal secondaryEntity As Entity)
            Dim other As New Polyline()
            If TypeOf secondaryEntity Is Polyline Then
                other = CType(secondaryEntity.Clone(), Polyline)
            Else
                For Each s As Seg In secondaryEntity.Segs()
                    If other.NumberOfVertices = 0 Then other.AddVertexAt(0, New Point2d(s.P1.X, s.P1.Y), 0, 0, 0)
                    If s.IsArc Then other.mvarBulges(other.NumberOfVertices - 1) = If(s.P1.IsEqualTo(s.At(s.StartAngle)), 1, -1) * Math.Tan((s.EndAngle - s.StartAngle) / 4)
                    other.AddVertexAt(other.NumberOfVertices, New Point2d(s.P2.X, s.P2.Y), 0, 0, 0)
                Next
            End If
            If mvarClosed OrElse other.mvarClosed OrElse other.NumberOfVertices < 2 OrElse NumberOfVertices < 2 Then Throw New RtException(ErrorStatus.InvalidInput, "eNotApplicable")
            Dim tol As New Tolerance(0.0000001, 0.0000001)
            If other.StartPoint.IsEqualTo(EndPoint, tol) Then
                AppendTail(other)
            ElseIf other.EndPoint.IsEqualTo(EndPoint, tol) Then
                other.Reverse() : AppendTail(other)
            ElseIf other.EndPoint.IsEqualTo(StartPoint, tol) Then
                other.AppendTail(Me) : CopyVertices(other)
            ElseIf other.StartPoint.IsEqualTo(StartPoint, tol) Then
                other.Reverse() : other.AppendTail(Me) : CopyVertices(other)
            Else
                Throw New RtException(ErrorStatus.InvalidInput, "eNotApplicable: entities do not touch")
            End If
        End Sub
        Private Sub AppendTail(ByVal other As Polyline)
            mvarBulges(mvarPts.Count - 1) = other.mvarBulges(0)
            For i As Integer = 1 To other.mvarPts.Count - 1
                mvarPts.Add(other.mvarPts(i)) : mvarBulges.Add(other.mvarBulges(i))
            Next
        End Sub
        Private Sub CopyVertices(ByVal other As Polyline)
            mvarPts = New List(Of Point2d)(other.mvarPts) : mvarBulges = New List(Of Double)(other.mvarBulges)
        End Sub
        Private Sub Reverse()
            mvarPts.Reverse()
            Dim b As New List(Of Double)
            For i As Integer = mvarBulges.Count - 2 To 0 Step -1 : b.Add(-mvarBulges(i)) : Next
            b.Add(0)
            mvarBulges = b
        End Sub
        Friend Overrides Sub WriteFields(ByVal w As DrawingFileWriter)
            MyBase.WriteFields(w)
            If mvarClosed Then w.Field("closed", True)
            If mvarElevation <> 0 Then w.Field("elevation", mvarElevation)
            For i As Integer = 0 To mvarPts.Count - 1
                w.Field("v", New Point3d(mvarPts(i).X, mvarPts(i).Y, mvarBulges(i)))
            Next
        End Sub
        Friend Overrides Function ReadField(ByVal key As String, ByVal value As String, ByVal r As DrawingFileReader) As Boolean
            Select Case key
                Case "closed" : mvarClosed = True
                Case "elevation" : mvarElevation = r.Dbl(value)
                Case "v"
                    ' A vertex is "x,y,bulge".
                    Dim p As Point3d = r.Pt(value)
                    mvarPts.Add(New Point2d(p.X, p.Y)) : mvarBulges.Add(p.Z)
                Case Else : Return MyBase.ReadField(key, value, r)
            End Select
            Return True
        End Function
    End Class

End Namespace
