' Reroutes a connection polyline when the end attached to a block symbol moves to NewLocation.
' UpdateConnectionToSymbol drives it: it picks a pivot vertex, pushes that pivot out past the
' symbol's best-fit extents with IsOverlappingWithSymbol and GetPointAwayFromBoundingBox, and may
' adjust a junction with another connection polyline. It then hands the rest to
' RerouteConnectionLine. A doubled vertex at either end is removed before rerouting and put back
' afterwards. The other helpers edit the polyline in place or test geometry against ports,
' vertices and segment ends, so the caller must have the polyline open for write.
Imports Acd = Autodesk.AutoCAD.DatabaseServices
Imports Acg = Autodesk.AutoCAD.Geometry
Imports System.Collections.Generic

Partial Public Class Connections


    'Function to check if line is crossing port or not
    'added to resolve issue with port driven flow
    Private Function IsLineSegmentConnectedToPort(ByVal BlkRef As Acd.BlockReference, ByVal ConLine As Acd.Line) As Boolean
        ' Searches one level into the block's definition for nested block references named PORT,
        ' in any letter case. For a dynamic block it uses the name of the dynamic definition, so
        ' anonymous copies still match. It returns True at the first such port whose geometry
        ' meets ConLine on both operands.
        Dim isCrossing As Boolean = False

        ' Opens its own transaction on acDocument. Any exception aborts it and leaves isCrossing
        ' False, so a failure reads as "not crossing" and does not propagate.
        Dim acTrans As Acd.Transaction = acDocument.TransactionManager.StartTransaction
        Dim IntersectionPoint As New Acg.Point3dCollection
        Dim IntersectionNumber As IntPtr = Nothing

        Try
            Dim acBlkTableRecord As Acd.BlockTableRecord = acTrans.GetObject(BlkRef.BlockTableRecord, Acd.OpenMode.ForRead)
            For Each BlkId As Acd.ObjectId In acBlkTableRecord
                Dim ent As Acd.DBObject = acTrans.GetObject(BlkId, Acd.OpenMode.ForRead)
                If TypeOf ent Is Acd.BlockReference Then
                    Dim Blk As Acd.BlockReference = ent
                    Dim blkName As String = ""
                    If Blk.IsDynamicBlock Then
                        Dim acBlkTableRec As Acd.BlockTableRecord = acTrans.GetObject(Blk.DynamicBlockTableRecord, Acd.OpenMode.ForRead)
                        blkName = acBlkTableRec.Name
                    Else
                        blkName = Blk.Name
                    End If

                    If blkName.ToUpperInvariant.Equals("PORT") Then
                        'find intersection with component
                        Blk.IntersectWith(ConLine, Acd.Intersect.OnBothOperands, IntersectionPoint, IntersectionNumber, IntersectionNumber)
                        ' IntersectWith adds to a collection that is reused across ports, but the
                        ' loop exits at the first non-empty result.
                        If IntersectionPoint.Count > 0 Then
                            isCrossing = True
                            Exit For
                        End If
                    End If
                End If
            Next
            acTrans.Commit()
        Catch ex As System.Exception
            acTrans.Abort()
        Finally
            acTrans.Dispose()
        End Try

        Return isCrossing
    End Function
    ''' <summary>
    ''' Acts only when the end point moves. The loop stops at the third-to-last vertex so that ctr +
    ''' 2 exists.
    ''' </summary>
    Private Sub CheckHarmonicMovement(ByVal NewLocation As Acg.Point3d, ByVal Conline As Acd.Polyline, ByVal isStartPoint As Boolean)
        Dim SegmentLine As New Acd.Line
        Dim SegmentStartsAt As Integer = 0

        If Not isStartPoint Then
            For ctr As Integer = 0 To Conline.NumberOfVertices - 3
                SegmentLine = New Acd.Line(Conline.GetPoint3dAt(ctr), Conline.GetPoint3dAt(ctr + 1))
                ' The point is clamped to the segment, not to its extension. A match needs
                ' NewLocation level with the clamped point across the segment (within 0.001) and
                ' at most 2.0 away from it along the other axis.
                Dim CrossingPoint As Acg.Point3d = SegmentLine.GetClosestPointTo(NewLocation, False)
                ' On a vertical segment, vertex ctr+1 moves to the closest point and vertex ctr+2
                ' moves to NewLocation, which leaves a short horizontal stub. Example: segment
                ' (0,0)-(0,10) and NewLocation (1.5,4) give closest point (0,4), dx 1.5 and dy 0,
                ' so the vertices become (0,4) and (1.5,4).
                If Math.Abs(SegmentLine.StartPoint.X - SegmentLine.EndPoint.X) < 0.001 Then
                    If Math.Abs(CrossingPoint.X - NewLocation.X) <= 2.0 And Math.Abs(CrossingPoint.Y - NewLocation.Y) < 0.001 Then
                        Conline.SetPointAt(ctr + 1, New Acg.Point2d(CrossingPoint.X, NewLocation.Y))
                        Conline.SetPointAt(ctr + 2, New Acg.Point2d(NewLocation.X, NewLocation.Y))
                        SegmentStartsAt = ctr + 2
                        Exit For
                    End If

                Else
                    ' The same rule applied to a horizontal or other non-vertical segment, with
                    ' the roles of X and Y swapped.
                    If Math.Abs(CrossingPoint.Y - NewLocation.Y) <= 2.0 And Math.Abs(CrossingPoint.X - NewLocation.X) < 0.001 Then
                        Conline.SetPointAt(ctr + 1, New Acg.Point2d(NewLocation.X, CrossingPoint.Y))
                        Conline.SetPointAt(ctr + 2, New Acg.Point2d(NewLocation.X, NewLocation.Y))
                        SegmentStartsAt = ctr + 2
                        Exit For
                    End If
                End If
            Next
            ' SegmentStartsAt stays 0 when nothing matched; any match sets it to at least 2.
            ' Vertices after the new end are deleted from the last one backwards so the indexes
            ' still to be visited do not shift.
            If SegmentStartsAt > 0 Then
                'remove rest of segments as they will go inside the switch so segment
                'created after switch will be a harmonic line.
                For ctr As Integer = Conline.NumberOfVertices - 1 To SegmentStartsAt + 1 Step -1
                    Conline.RemoveVertexAt(ctr)
                Next
            End If
        End If

    End Sub
    ''' <summary>
    ''' Projects PortPoint onto the face of Bound that Direction points at, then moves it Clearance
    ''' further along Direction. Example: Direction +X, Bound.MaxPoint.X = 10 and PortPoint (8,3)
    ''' give (10,3,0), then (10 + Clearance, 3, 0). A direction not parallel to an axis skips the
    ''' projection and only adds the displacement.
    ''' </summary>
    Private Function GetPointAwayFromBoundingBox(ByVal Bound As Acd.Extents3d, ByVal PortPoint As Acg.Point3d, ByVal Direction As Acg.Vector3d) As Acg.Point3d
        Dim ptChosen As Acg.Point3d = PortPoint
        If (Direction.IsCodirectionalTo(Acg.Vector3d.XAxis)) Then
            ptChosen = New Acg.Point3d(Bound.MaxPoint.X, PortPoint.Y, 0)
        ElseIf (Direction.IsCodirectionalTo(Acg.Vector3d.XAxis.Negate)) Then
            ptChosen = New Acg.Point3d(Bound.MinPoint.X, PortPoint.Y, 0)
        ElseIf (Direction.IsCodirectionalTo(Acg.Vector3d.YAxis)) Then
            ptChosen = New Acg.Point3d(PortPoint.X, Bound.MaxPoint.Y, 0)
        ElseIf (Direction.IsCodirectionalTo(Acg.Vector3d.YAxis.Negate)) Then
            ptChosen = New Acg.Point3d(PortPoint.X, Bound.MinPoint.Y, 0)
        End If
        ptChosen = ptChosen.TransformBy(Acg.Matrix3d.Displacement(Direction.MultiplyBy(Clearance)))
        Return ptChosen
    End Function
    ''' <summary>
    ''' Starting at PivotPointVertex, walks toward the fixed end: forward for the start end,
    ''' backward for the end end. The first segment for which LineIntersectsBox returns True is
    ''' used. Because CrossingPoints(0) and (1) are both read, a True result needs at least two
    ''' points in the collection. If no segment hits the box, PivotPoint and PivotPointVertex are
    ''' left unchanged.
    ''' </summary>
    Private Sub IsOverlappingWithSymbol(ByVal Extents As Acd.Extents3d, ByVal conline As Acd.Polyline, ByVal isStartPoint As Boolean, ByRef PivotPoint As Acg.Point3d, ByRef PivotPointVertex As Integer)
        Dim CrossingPoints As New Acg.Point3dCollection
        If isStartPoint Then
            For Ctr As Integer = PivotPointVertex To conline.NumberOfVertices - 2
                If LineIntersectsBox(Extents, conline.GetPoint3dAt(Ctr), conline.GetPoint3dAt(Ctr + 1), CrossingPoints) Then
                    Dim PtNext As Acg.Point3d = conline.GetPoint3dAt(Ctr + 1)
                    ' Keeps the crossing nearer the segment's far vertex, which is the point where
                    ' the line leaves the box on its way to the fixed end.
                    If CrossingPoints(0).DistanceTo(PtNext) < CrossingPoints(1).DistanceTo(PtNext) Then
                        PivotPoint = CrossingPoints(0)
                    Else
                        PivotPoint = CrossingPoints(1)
                    End If
                    Dim Direction As Acg.Vector3d = PublicFunctions.GetDirectionWrToSymbol(PivotPoint, Extents)
                    PivotPoint = GetPointAwayFromBoundingBox(Extents, PivotPoint, Direction)
                    PivotPointVertex = Ctr + 1
                    ' Snapping to the far vertex when it lies within Clearance avoids leaving a
                    ' segment shorter than the clearance.
                    If PivotPoint.DistanceTo(PtNext) <= Clearance Then
                        PivotPoint = PtNext
                    End If
                    Exit For
                End If
            Next
        Else
            ' Mirror of the forward case. Here the far vertex is ctr - 1, and that index becomes
            ' the new PivotPointVertex.
            For ctr As Integer = PivotPointVertex To 1 Step -1
                If LineIntersectsBox(Extents, conline.GetPoint3dAt(ctr), conline.GetPoint3dAt(ctr - 1), CrossingPoints) Then
                    Dim PtPrevious As Acg.Point3d = conline.GetPoint3dAt(ctr - 1)
                    If CrossingPoints(0).DistanceTo(PtPrevious) < CrossingPoints(1).DistanceTo(PtPrevious) Then
                        PivotPoint = CrossingPoints(0)
                    Else
                        PivotPoint = CrossingPoints(1)
                    End If
                    Dim Direction As Acg.Vector3d = PublicFunctions.GetDirectionWrToSymbol(PivotPoint, Extents)
                    PivotPoint = GetPointAwayFromBoundingBox(Extents, PivotPoint, Direction)
                    PivotPointVertex = ctr - 1
                    If PivotPoint.DistanceTo(PtPrevious) <= Clearance Then
                        PivotPoint = PtPrevious
                    End If
                    Exit For
                End If
            Next
        End If

    End Sub
    ''' <summary>
    ''' Looks for a spot on a segment between the moved end and PivotPointVertex where a new vertex
    ''' can clear the symbol. When ConnectedFrom is a block reference, the segment touching the
    ''' moved end is skipped. On success it inserts the vertex, makes it the pivot and returns True.
    ''' It returns False when no segment qualifies or when a candidate falls behind the pivot along
    ''' PivotPointDirection.
    ''' </summary>
    Private Function CanOverlapWithSymbol(ByVal Extents As Acd.Extents3d, ByVal conLine As Acd.Polyline, ByVal isStartPoint As Boolean, ByRef PivotPoint As Acg.Point3d, ByRef PivotPointVertex As Integer, ByVal ConnectedFrom As Acd.Entity, Optional ByVal PivotPointDirection As Acg.Vector3d = Nothing) As Boolean
        Dim CrossingPoints As New Acg.Point3dCollection
        Dim ClosestPt1 As New Acg.Point3d
        Dim VertexPtPrev As New Acg.Point3d
        Dim VertexPtNext As New Acg.Point3d
        Dim Tolerance As New Acg.Tolerance(0.01, 0.01)
        Dim Startvertex As Integer = 0
        If isStartPoint Then
            Startvertex = 0
            If Not ConnectedFrom Is Nothing AndAlso TypeOf ConnectedFrom Is Acd.BlockReference Then Startvertex = 1
            For Ctr As Integer = Startvertex To PivotPointVertex
                VertexPtPrev = conLine.GetPoint3dAt(Ctr)
                VertexPtNext = conLine.GetPoint3dAt(Ctr + 1)
                Dim segment As New Acd.Line(VertexPtPrev, VertexPtNext)
                If segment.Length > 0 Then
                    Dim SegmentDirection As Acg.Vector3d = VertexPtPrev.GetVectorTo(VertexPtNext)
                    ' GetNormal returns the segment's own unit direction here, not a
                    ' perpendicular. Reassigning SegmentDirection to the X axis only serves the -X
                    ' test that follows.
                    Dim NormalToLine As Acg.Vector3d = SegmentDirection.GetNormal
                    SegmentDirection = Acg.Vector3d.XAxis
                    ' Segments running -X or -Y take the nearest point on their infinite line to
                    ' the extents' min corner, and +X or +Y segments use the max corner. A
                    ' diagonal segment matches neither, so ClosestPt1 keeps its previous value,
                    ' starting at the origin.
                    If NormalToLine.IsCodirectionalTo(SegmentDirection.Negate, Tolerance) Or NormalToLine.IsCodirectionalTo(Acg.Vector3d.YAxis.Negate, Tolerance) Then
                        ClosestPt1 = segment.GetClosestPointTo(Extents.MinPoint, True)
                    ElseIf NormalToLine.IsCodirectionalTo(Acg.Vector3d.XAxis, Tolerance) Or NormalToLine.IsCodirectionalTo(Acg.Vector3d.YAxis, Tolerance) Then
                        ClosestPt1 = segment.GetClosestPointTo(Extents.MaxPoint, True)
                    End If
                    segment.Dispose()
                    ' Moves the candidate one Clearance further along the segment's direction,
                    ' past the symbol's edge.
                    ClosestPt1 = ClosestPt1.TransformBy(Acg.Matrix3d.Displacement(NormalToLine.MultiplyBy(Clearance)))

                    ' The optional parameter defaults to Nothing, which for a Vector3d is the zero
                    ' vector, so this test only runs when a direction was passed.
                    If PivotPointDirection <> Nothing Then
                        If PivotPointDirection.IsCodirectionalTo(Acg.Vector3d.XAxis, Tolerance) Then
                            If PivotPoint.X > ClosestPt1.X Then Return False
                        ElseIf PivotPointDirection.IsCodirectionalTo(Acg.Vector3d.XAxis.Negate, Tolerance) Then
                            If ClosestPt1.X > PivotPoint.X Then Return False
                        ElseIf PivotPointDirection.IsCodirectionalTo(Acg.Vector3d.YAxis, Tolerance) Then
                            If PivotPoint.Y > ClosestPt1.Y Then Return False
                        ElseIf PivotPointDirection.IsCodirectionalTo(Acg.Vector3d.YAxis.Negate, Tolerance) Then
                            If ClosestPt1.Y > PivotPoint.Y Then Return False
                        End If
                    End If

                    ' A candidate equal to either segment end would add a duplicate vertex, so the
                    ' next segment is tried instead.
                    If ClosestPt1.IsEqualTo(VertexPtPrev) Or ClosestPt1.IsEqualTo(VertexPtNext) Then
                        Continue For
                    End If

                    ' Inserting at Ctr + 1 shifts the segment end and all later vertices up by one index.
                    conLine.AddVertexAt(Ctr + 1, New Acg.Point2d(ClosestPt1.X, ClosestPt1.Y), 0, 0, 0)
                    PivotPoint = ClosestPt1
                    PivotPointVertex = Ctr + 1
                    Return True
                End If
                segment.Dispose()
            Next
        Else
            ' In the end-point case the loop runs from the last vertex, or the second-to-last when
            ' ConnectedFrom is a block, down to PivotPointVertex + 1.
            Startvertex = conLine.NumberOfVertices - 1
            If Not ConnectedFrom Is Nothing AndAlso TypeOf ConnectedFrom Is Acd.BlockReference Then Startvertex = conLine.NumberOfVertices - 2
            For Ctr As Integer = Startvertex To PivotPointVertex + 1 Step -1
                VertexPtPrev = conLine.GetPoint3dAt(Ctr)
                VertexPtNext = conLine.GetPoint3dAt(Ctr - 1)
                Dim segment As New Acd.Line(VertexPtPrev, VertexPtNext)
                If segment.Length > 0 Then
                    Dim SegmentDirection As Acg.Vector3d = VertexPtPrev.GetVectorTo(VertexPtNext)
                    Dim NormalToLine As Acg.Vector3d = SegmentDirection.GetNormal
                    SegmentDirection = Acg.Vector3d.XAxis
                    If NormalToLine.IsCodirectionalTo(SegmentDirection.Negate, Tolerance) Or NormalToLine.IsCodirectionalTo(Acg.Vector3d.YAxis.Negate, Tolerance) Then
                        ClosestPt1 = segment.GetClosestPointTo(Extents.MinPoint, True)
                    ElseIf NormalToLine.IsCodirectionalTo(Acg.Vector3d.XAxis, Tolerance) Or NormalToLine.IsCodirectionalTo(Acg.Vector3d.YAxis, Tolerance) Then
                        ClosestPt1 = segment.GetClosestPointTo(Extents.MaxPoint, True)
                    End If
                    segment.Dispose()
                    ClosestPt1 = ClosestPt1.TransformBy(Acg.Matrix3d.Displacement(NormalToLine.MultiplyBy(Clearance)))

                    If PivotPointDirection <> Nothing Then
                        If PivotPointDirection.IsCodirectionalTo(Acg.Vector3d.XAxis, Tolerance) Then
                            If PivotPoint.X > ClosestPt1.X Then Return False
                        ElseIf PivotPointDirection.IsCodirectionalTo(Acg.Vector3d.XAxis.Negate, Tolerance) Then
                            If ClosestPt1.X > PivotPoint.X Then Return False
                        ElseIf PivotPointDirection.IsCodirectionalTo(Acg.Vector3d.YAxis, Tolerance) Then
                            If PivotPoint.Y > ClosestPt1.Y Then Return False
                        ElseIf PivotPointDirection.IsCodirectionalTo(Acg.Vector3d.YAxis.Negate, Tolerance) Then
                            If ClosestPt1.Y > PivotPoint.Y Then Return False
                        End If
                    End If

                    If ClosestPt1.IsEqualTo(VertexPtPrev) Or ClosestPt1.IsEqualTo(VertexPtNext) Then
                        Continue For
                    End If

                    ' Inserting at Ctr places the point between vertices Ctr - 1 and the old Ctr,
                    ' so the new vertex's index is Ctr.
                    conLine.AddVertexAt(Ctr, New Acg.Point2d(ClosestPt1.X, ClosestPt1.Y), 0, 0, 0)
                    PivotPoint = ClosestPt1
                    PivotPointVertex = Ctr
                    Return True
                End If
                segment.Dispose()

            Next
        End If
        Return False
    End Function
    ''' <summary>
    ''' Returns False when the polyline has fewer than two vertices or when the moved end already
    ''' sits at NewLocation within 0.001. An exception is caught and the function falls through,
    ''' which returns the default False. Otherwise it returns True after rerouting.
    ''' </summary>
    Private Function UpdateConnectionToSymbol(ByVal ConLine As Acd.Polyline, ByVal NewLocation As Acg.Point3d, ByVal isStartPoint As Boolean, ByVal StartConnectedTo As Acd.BlockReference, ByVal EndConnectedToSymID As Acd.ObjectId, ByVal acTrans As Acd.Transaction, ByVal SymProp As HyDrawCAD_InsertSymbol.SymbolProperty) As Boolean
        Try
            If Not ConLine.NumberOfVertices > 1 Then Return False
            Dim EndConnectedTo As Acd.Entity = Nothing
            If Not EndConnectedToSymID.IsNull Then EndConnectedTo = acTrans.GetObject(EndConnectedToSymID, Acd.OpenMode.ForRead)

            Dim Tolerance As New Acg.Tolerance(0.001, 0.001)
            Dim PivotPoint As New Acg.Point3d
            Dim PointOnVertex As Boolean = False
            Dim PivotPointDirection As New Acg.Vector3d
            Dim PivotPointVertex As Integer = 0
            Dim ExtentsOfBlock As Acd.Extents3d = StartConnectedTo.GeometryExtentsBestFit
            ' These flags record an end vertex exactly repeated by its neighbour. It is removed
            ' before pivot selection, and the end of the method re-adds it if rerouting left the
            ' two ends distinct.
            Dim endVertexCoincides As Boolean = ConLine.GetPoint3dAt(ConLine.NumberOfVertices - 1).Equals(ConLine.GetPoint3dAt(ConLine.NumberOfVertices - 2))
            Dim startVertexCoincides As Boolean = ConLine.GetPoint3dAt(0).Equals(ConLine.GetPoint3dAt(1))

            If isStartPoint Then
                If ConLine.StartPoint.IsEqualTo(NewLocation, Tolerance) Then Return False
                If startVertexCoincides Then ConLine.RemoveVertexAt(0)
                PivotPointVertex = GetSeg(ConLine, NewLocation, isStartPoint)
                PivotPoint = ConLine.GetPoint3dAt(PivotPointVertex)
                ' And binds tighter than Or, so the retract check runs when the end is
                ' unconnected, or when it is connected and the pivot is not the last vertex.
                If Not PivotPointVertex.Equals(ConLine.NumberOfVertices - 1) And Not EndConnectedToSymID.IsNull Or EndConnectedToSymID.IsNull Then
                    ' For the start end, PointOnVertex is set when the check returns False. For
                    ' the end end it is set when the check returns True.
                    If Not ConnectionsCollection(ConLine.ObjectId).IsPivotPointBeforeRetractPoint(ConLine, True, Clearance, PivotPointVertex, PivotPoint) Then
                        PointOnVertex = True
                    End If
                End If
            Else
                If ConLine.EndPoint.IsEqualTo(NewLocation, Tolerance) Then Return False
                If endVertexCoincides Then ConLine.RemoveVertexAt(ConLine.NumberOfVertices - 1)
                PivotPointVertex = GetSeg(ConLine, NewLocation, isStartPoint)
                PivotPoint = ConLine.GetPoint3dAt(PivotPointVertex)
                If Not PivotPointVertex.Equals(0) Then
                    If ConnectionsCollection(ConLine.ObjectId).IsPivotPointBeforeRetractPoint(ConLine, False, Clearance, PivotPointVertex, PivotPoint) Then
                        PointOnVertex = True
                    End If
                End If
            End If

            Dim conLineIsHarmonicSymBol As Boolean = False
            'check the case when symbol is connected by port and connection line is 
            'originating from port symbol and terminating at another symbol port
            If Not EndConnectedTo Is Nothing And ConLine.NumberOfVertices = 3 And SymProp.IsPortSymbol(StartConnectedTo) Then

                If TypeOf EndConnectedTo Is Acd.Polyline Then
                    conLineIsHarmonicSymBol = True
                End If
            End If


            ' Runs after the retract checks, so the pivot they chose can still be pushed outside
            ' the symbol's extents.
            IsOverlappingWithSymbol(ExtentsOfBlock, ConLine, isStartPoint, PivotPoint, PivotPointVertex)

            'it was required if harmonic moves line to align with symbol so there is no space in between symbol and pivot point
            If Math.Abs(PivotPoint.X - NewLocation.X) < 0.001 Or Math.Abs(PivotPoint.Y - NewLocation.Y) < 0.001 Then
                PointOnVertex = True
            End If
            '------------------------------------------
            If Not EndConnectedTo Is Nothing Then
                If TypeOf EndConnectedTo Is Acd.Polyline Then
                    If Not conLineIsHarmonicSymBol Then
                        ' When the junction with the other polyline is adjusted, rerouting
                        ' restarts from vertex 0 as a plain, not on-vertex, pivot.
                        If UpdateConConnectedToOtherCon(ConLine, EndConnectedTo, NewLocation, PivotPoint, isStartPoint) Then
                            PointOnVertex = False
                            PivotPointVertex = 0
                        End If
                    End If
                End If
            End If

            RerouteConnectionLine(isStartPoint, PivotPointVertex, PivotPoint, ConLine, NewLocation, StartConnectedTo, EndConnectedTo, PointOnVertex)
            If endVertexCoincides Then
                ' Re-adds a copy of the last vertex to restore the doubled end, unless rerouting
                ' already left the two ends equal.
                If Not ConLine.GetPoint3dAt(ConLine.NumberOfVertices - 1).Equals(ConLine.GetPoint3dAt(ConLine.NumberOfVertices - 2)) Then
                    ConLine.AddVertexAt(ConLine.NumberOfVertices, ConLine.GetPoint2dAt(ConLine.NumberOfVertices - 1), 0, 0, 0)
                End If
            End If
            If startVertexCoincides Then
                If Not ConLine.GetPoint3dAt(0).Equals(ConLine.GetPoint3dAt(1)) Then
                    ' Same restoration for a doubled start vertex, inserted at index 0.
                    ConLine.AddVertexAt(0, ConLine.GetPoint2dAt(0), 0, 0, 0)
                End If
            End If
            Return True
        Catch ex As System.Exception

        End Try
    End Function

    ''' <summary>
    ''' If the fixed end (the last vertex when the start moves, vertex 0 when the end moves) shares
    ''' X or Y with NewLocation within 0.001, every other vertex is dropped. The route is then
    ''' rebuilt from that single fixed vertex. Example: the last vertex is (20,5) and NewLocation is
    ''' (3,5). Their Y values match, so vertices 0 through n-2 go, leaving (20,5) at index 0 as the
    ''' pivot.
    ''' </summary>
    Private Function UpdateConForAlignedSymbols(ByVal ConLine As Acd.Polyline, ByVal NewLocation As Acg.Point3d, ByVal StartConnectedTo As Acd.BlockReference, ByVal EndConnectedTo As Acd.BlockReference, ByVal isStartPoint As Boolean, ByVal PointOnVertex As Boolean) As Boolean
        Dim CanAlign As Boolean = False
        If isStartPoint Then
            If Math.Abs(ConLine.GetPoint3dAt(ConLine.NumberOfVertices - 1).X - NewLocation.X) < 0.001 Or Math.Abs(ConLine.GetPoint3dAt(ConLine.NumberOfVertices - 1).Y - NewLocation.Y) < 0.001 Then
                ' Deleting from the highest index down keeps the indexes still to be removed
                ' valid.
                For ctr As Integer = ConLine.NumberOfVertices - 2 To 0 Step -1
                    ConLine.RemoveVertexAt(ctr)
                Next
                ' At this point the polyline holds only one vertex, so NumberOfVertices - 1 is 0.
                RerouteConnectionLine(isStartPoint, ConLine.NumberOfVertices - 1, ConLine.GetPoint3dAt(ConLine.NumberOfVertices - 1), ConLine, NewLocation, StartConnectedTo, EndConnectedTo, PointOnVertex)
                CanAlign = True
            End If
        Else
            If Math.Abs(ConLine.GetPoint3dAt(0).X - NewLocation.X) < 0.001 Or Math.Abs(ConLine.GetPoint3dAt(0).Y - NewLocation.Y) < 0.001 Then
                For ctr As Integer = ConLine.NumberOfVertices - 1 To 1 Step -1
                    ConLine.RemoveVertexAt(ctr)
                Next
                RerouteConnectionLine(isStartPoint, 0, ConLine.GetPoint3dAt(0), ConLine, NewLocation, StartConnectedTo, EndConnectedTo, PointOnVertex)
                CanAlign = True
            End If
        End If
        Return CanAlign
    End Function

    ''' <summary>
    ''' True when any vertex of ConnectedTo matches either point within 0.01. A polyline with no
    ''' vertices gives False.
    ''' </summary>
    Private Function IsPointAtVertex(ByVal ConnectedTo As Acd.Polyline, ByVal stpoint As Acg.Point3d, ByVal endpoint As Acg.Point3d) As Boolean
        Dim Tolerance As New Acg.Tolerance(0.01, 0.01)
        Dim VertextPt As New Acg.Point3d
        For Ctr As Integer = 0 To ConnectedTo.NumberOfVertices - 1
            VertextPt = ConnectedTo.GetPoint3dAt(Ctr)
            If VertextPt.IsEqualTo(stpoint, Tolerance) Or VertextPt.IsEqualTo(endpoint, Tolerance) Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Compares only one coordinate: Y when the segment is vertical within 0.01, otherwise X, even
    ''' for diagonal segments. It returns False when NewLocation lies past stPoint toward endPoint,
    ''' and True when it is level with stPoint or behind it. Example: st (0,0) and end (0,10) give
    ''' False for (3,4) and True for (3,-2). Any exception also yields True.
    ''' </summary>
    Private Function PointLiesOnLineViscinity(ByVal stPoint As Acg.Point3d, ByVal endPoint As Acg.Point3d, ByVal NewLocation As Acg.Point3d) As Boolean
        Try
            Dim ConLine As New Acd.Line(stPoint, endPoint)
            If Math.Abs(ConLine.StartPoint.X - ConLine.EndPoint.X) < 0.01 Then
                If ConLine.StartPoint.Y < ConLine.EndPoint.Y Then
                    If NewLocation.Y > ConLine.StartPoint.Y Then Return False
                Else
                    If NewLocation.Y < ConLine.StartPoint.Y Then Return False
                End If
            Else
                If ConLine.StartPoint.X < ConLine.EndPoint.X Then
                    If NewLocation.X > ConLine.StartPoint.X Then Return False
                Else
                    If NewLocation.X < ConLine.StartPoint.X Then Return False
                End If
            End If
            Return True
        Catch ex As System.Exception
            Return True
        End Try
    End Function
End Class
