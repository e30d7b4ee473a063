' Moves one end of a connection polyline onto the entity ToLine while working leg by leg along the
' X and Y axes. UpdateConnectionEnd is the entry point: it builds a temporary Line over the end
' leg, snaps or trims the end where that leg or its extension meets ToLine, and otherwise hands
' the end to the eight-argument ConnectLineToPoint, which bends it with added vertices. Both ask
' the entry in ConnectionsCollection keyed by the polyline's ObjectId, through
' CanSegmentRetractFreely, whether a leg may shrink freely and how far. GetSeg,
' GetSegInDirectionOfMovement and CanSegCompress find which segment a given end movement acts on,
' and CompressOtherSymbolPortLine pulls vertices near the opposite end back to Clearance from it.
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Partial Public Class Connections

    ''' <summary>
    ''' Brings the chosen end of ConLine onto ToLine. If the end already touches ToLine it is
    ''' trimmed or snapped; otherwise the end leg is extended to meet ToLine; only when that
    ''' extension misses ToLine entirely is the end routed by the eight-argument ConnectLineToPoint.
    ''' ConLine needs at least two vertices and must be open for write, since vertices are set,
    ''' inserted and removed in place.
    ''' </summary>
    Private Sub UpdateConnectionEnd(ByVal ConLine As Polyline, ByVal ToLine As Polyline, ByVal isStartPoint As Boolean)
        Dim oTol As New Tolerance(0.00001, 0.00001)
        ' For the start, EndVertIndex is 0 so inserted vertices go in front; for the end it is
        ' NumberOfVertices, one past the last index, so AddVertexAt appends. Example with 5
        ' vertices and the end chosen: PointIndex 4, SecPointIndex 3, EndVertIndex 5,
        ' SecSegVertIndex 2.
        Dim PointIndex, SecPointIndex, EndVertIndex, SecSegVertIndex As Integer
        If isStartPoint Then
            PointIndex = 0
            SecPointIndex = 1
            EndVertIndex = 0
            SecSegVertIndex = 2
        Else
            PointIndex = ConLine.NumberOfVertices - 1
            SecPointIndex = PointIndex - 1
            EndVertIndex = PointIndex + 1
            SecSegVertIndex = SecPointIndex - 1
        End If
        Dim PointToMove As Point3d = ConLine.GetPoint3dAt(PointIndex)
        ' Closest point on ToLine itself, without extension; it only tests whether the end already
        ' lies on ToLine and is the target passed to ConnectLineToPoint.
        Dim DestinationPoint As Point3d = ToLine.GetClosestPointTo(PointToMove, False)
        Dim oInterPoints As New Point3dCollection
        ' Zero GS markers for both operands of IntersectWith, so no subentity is selected.
        Dim oResInt As IntPtr = CType(Nothing, IntPtr)
        ' Temporary Line that is not in a database, running from the end vertex inward to its
        ' neighbour: StartPoint is the end being moved and EndPoint the neighbour.
        Dim EndSegment As New Line(ConLine.GetPoint3dAt(PointIndex), ConLine.GetPoint3dAt(SecPointIndex))
        If PointToMove.IsEqualTo(DestinationPoint, oTol) Then
            Dim FirstPoint As Point3d = ConLine.GetPoint3dAt(SecPointIndex)
            Dim FirstDestinationPoint As Point3d = ToLine.GetClosestPointTo(FirstPoint, False)
            ' If the neighbour also lies on ToLine, the whole end leg runs along ToLine, so the
            ' end vertex is dropped and the neighbour becomes the end. With only two vertices
            ' nothing is removed and the intersection branch runs instead. The neighbour test uses
            ' the global tolerance, tighter than oTol.
            If FirstPoint.IsEqualTo(FirstDestinationPoint) And ConLine.NumberOfVertices > 2 Then
                ConLine.RemoveVertexAt(PointIndex)
            Else
                ' Only a single hit lying within both the leg and ToLine is accepted, and it
                ' replaces the end only when it differs from the end under the global tolerance.
                EndSegment.IntersectWith(ToLine, Intersect.OnBothOperands, oInterPoints, oResInt, oResInt)
                If oInterPoints.Count = 1 Then
                    If Not PointToMove.IsEqualTo(oInterPoints(0)) Then
                        ConLine.SetPointAt(PointIndex, New Point2d(oInterPoints(0).X, oInterPoints(0).Y))
                    End If
                End If
            End If
        Else
            ' The end is off ToLine: the leg is extended in both directions while ToLine is not,
            ' so hits can lie beyond the end, on the leg, or behind the neighbour.
            EndSegment.IntersectWith(ToLine, Intersect.ExtendThis, oInterPoints, oResInt, oResInt)
            If oInterPoints.Count > 0 Then
                Dim BestInters As Point3d = oInterPoints(0)
                If oInterPoints.Count = 1 Then
                    BestInters = oInterPoints(0)
                Else
                    ' With several hits one is picked by side. DirectionOfMov points from the
                    ' neighbour out to the end; a hit lying that way from the neighbour counts as
                    ' ahead, and the nearest ahead hit to the neighbour wins. Hits on the other
                    ' side count only until an ahead hit is found. Hits at ToLine's start or end
                    ' point are skipped, so if all are skipped the first hit stays. Distances
                    ' start at 1000000.0, so a hit that far or farther never replaces the first
                    ' one.
                    Dim NewMovementDirection As Vector3d
                    Dim DirectionOfMov As Vector3d
                    DirectionOfMov = ConLine.GetPoint3dAt(SecPointIndex).GetVectorTo(ConLine.GetPoint3dAt(PointIndex)).GetNormal
                    Dim nearestBehindDistance As Double = 1000000.0
                    Dim nearestAheadDistance As Double = 1000000.0
                    Dim aheadHitFound As Boolean = False
                    For i = 0 To oInterPoints.Count - 1
                        Dim tempIntersectionPoint As Point3d = oInterPoints(i)
                        If tempIntersectionPoint.IsEqualTo(ToLine.StartPoint) Then Continue For
                        If tempIntersectionPoint.IsEqualTo(ToLine.EndPoint) Then Continue For
                        NewMovementDirection = ConLine.GetPoint3dAt(SecPointIndex).GetVectorTo(tempIntersectionPoint).GetNormal
                        If DirectionOfMov.IsCodirectionalTo(NewMovementDirection) Then 'we pass behind the point (next)
                            If EndSegment.EndPoint.DistanceTo(tempIntersectionPoint) < nearestAheadDistance Then
                                nearestAheadDistance = EndSegment.EndPoint.DistanceTo(tempIntersectionPoint)
                                BestInters = tempIntersectionPoint
                                aheadHitFound = True
                            End If
                        Else
                            If Not aheadHitFound Then
                                If EndSegment.EndPoint.DistanceTo(tempIntersectionPoint) < nearestBehindDistance Then
                                    nearestBehindDistance = EndSegment.EndPoint.DistanceTo(tempIntersectionPoint)
                                    BestInters = tempIntersectionPoint
                                End If
                            End If
                        End If
                    Next
                End If
                ' The end moves straight to the hit when the hit is on the outward extension: at
                ' least a leg length from the neighbour and nearer the end than the neighbour.
                ' Example: neighbour (0,0), end (10,0), hit (15,0) gives 15 >= 10 and 5 < 15, so
                ' the end moves. A hit at (4,0) or (-3,0) would shorten or reverse the leg, so it
                ' goes to the retract checks.
                If BestInters.DistanceTo(EndSegment.EndPoint) >= EndSegment.Length And BestInters.DistanceTo(EndSegment.StartPoint) < BestInters.DistanceTo(EndSegment.EndPoint) Then
                    ConLine.SetPointAt(PointIndex, New Point2d(BestInters.X, BestInters.Y))
                Else
                    Dim prevLength As Double
                    Dim finalDestination As Point3d
                    ' The leg would shorten, so CanSegmentRetractFreely on this connection
                    ' decides. The values it leaves in finalDestination and prevLength are used
                    ' below when it returns False.
                    If ConnectionsCollection(ConLine.ObjectId).CanSegmentRetractFreely(finalDestination, prevLength, EndSegment) Then
                        ConLine.SetPointAt(PointIndex, New Point2d(BestInters.X, BestInters.Y))
                    Else
                        ' The leg is not free to shrink, but the end may still move to the hit
                        ' when that is no farther than prevLength from the current end.
                        If EndSegment.StartPoint.DistanceTo(BestInters) <= prevLength Then
                            ConLine.SetPointAt(PointIndex, New Point2d(BestInters.X, BestInters.Y))
                        Else
                            ' Otherwise the end stops at finalDestination, and a two-vertex jog
                            ' offset by SpaceBetweenLines across the leg carries the connection to
                            ' the hit's coordinate along the leg.
                            ConLine.SetPointAt(PointIndex, New Point2d(finalDestination.X, finalDestination.Y))
                            Dim projectedEndPoint As Point3d
                            ' For a horizontal leg the probe point is at BestInters.X,
                            ' SpaceBetweenLines above finalDestination. When the probe lies
                            ' exactly on ToLine the jog goes above, otherwise below. The equality
                            ' test is exact, with no tolerance.
                            If EndSegment.StartPoint.GetVectorTo(EndSegment.EndPoint).IsParallelTo(Vector3d.XAxis) Then
                                projectedEndPoint = New Point3d(BestInters.X, finalDestination.Y + SpaceBetweenLines, 0)
                                If projectedEndPoint.Equals(ToLine.GetClosestPointTo(projectedEndPoint, False)) Then
                                    projectedEndPoint = New Point3d(finalDestination.X, finalDestination.Y + SpaceBetweenLines, 0)
                                    ' Insertion order keeps the vertex sequence. At the start both
                                    ' inserts go to index 0, so the second becomes the new start:
                                    ' (BestInters.X, jogY), (finalDestination.X, jogY),
                                    ' finalDestination. At the end both are appended:
                                    ' finalDestination, (finalDestination.X, jogY), (BestInters.X,
                                    ' jogY).
                                    ConLine.AddVertexAt(EndVertIndex, New Point2d(projectedEndPoint.X, projectedEndPoint.Y), 0, 0, 0)
                                    ConLine.AddVertexAt(If(isStartPoint, EndVertIndex, EndVertIndex + 1), New Point2d(BestInters.X, projectedEndPoint.Y), 0, 0, 0)
                                Else
                                    projectedEndPoint = New Point3d(finalDestination.X, finalDestination.Y - SpaceBetweenLines, 0)
                                    ConLine.AddVertexAt(EndVertIndex, New Point2d(projectedEndPoint.X, projectedEndPoint.Y), 0, 0, 0)
                                    ConLine.AddVertexAt(If(isStartPoint, EndVertIndex, EndVertIndex + 1), New Point2d(BestInters.X, projectedEndPoint.Y), 0, 0, 0)
                                End If
                            Else
                                ' A vertical leg uses the same choice with the offset along X and
                                ' the probe at BestInters.Y. The jog ends at finalDestination.X
                                ' plus or minus SpaceBetweenLines, at height BestInters.Y.
                                projectedEndPoint = New Point3d(finalDestination.X + SpaceBetweenLines, BestInters.Y, 0)
                                If projectedEndPoint.Equals(ToLine.GetClosestPointTo(projectedEndPoint, False)) Then
                                    projectedEndPoint = New Point3d(finalDestination.X + SpaceBetweenLines, finalDestination.Y, 0)
                                    ConLine.AddVertexAt(EndVertIndex, New Point2d(projectedEndPoint.X, projectedEndPoint.Y), 0, 0, 0)
                                    ConLine.AddVertexAt(If(isStartPoint, EndVertIndex, EndVertIndex + 1), New Point2d(projectedEndPoint.X, BestInters.Y), 0, 0, 0)
                                Else
                                    projectedEndPoint = New Point3d(finalDestination.X - SpaceBetweenLines, finalDestination.Y, 0)
                                    ConLine.AddVertexAt(EndVertIndex, New Point2d(projectedEndPoint.X, projectedEndPoint.Y), 0, 0, 0)
                                    ConLine.AddVertexAt(If(isStartPoint, EndVertIndex, EndVertIndex + 1), New Point2d(projectedEndPoint.X, BestInters.Y), 0, 0, 0)
                                End If
                            End If
                        End If
                    End If
                End If
            Else
                ' No hit at all, e.g. the leg is parallel to ToLine: the end is bent toward
                ' DestinationPoint. PointIndex is passed as the vertex to move, EndVertIndex as
                ' the insertion index, and SecPointIndex and SecSegVertIndex describe the second
                ' leg.
                ConnectLineToPoint(ConLine, EndSegment, PointToMove, DestinationPoint, PointIndex, EndVertIndex, SecPointIndex, SecSegVertIndex)
            End If
        End If
        ' The temporary Line is never added to a database, so it is released here.
        EndSegment.Dispose()
    End Sub

    ''' <summary>
    ''' Moves one end to DestinationPoint and places the vertex next to it at PrevLength from it, on the axis the
    ''' first leg had. Vertex EndVertIndex keeps its other coordinate, so the leg after it stays
    ''' axis-aligned.
    ''' </summary>
    Private Sub ConnectLineToPoint(ByVal ConLine As Polyline, ByVal PrevLength As Double, ByVal DestinationPoint As Point3d, ByVal EndVertIndex As Integer, ByVal isStartPoint As Boolean)
        Dim DirectionVector As New Vector3d
        ' ConLinePoint is read before any vertex moves, so the coordinate kept for vertex
        ' EndVertIndex is its original one.
        Dim ConLinePoint As Point2d = ConLine.GetPoint2dAt(EndVertIndex)
        If isStartPoint Then
            DirectionVector = ConLine.GetPoint3dAt(0).GetVectorTo(ConLine.GetPoint3dAt(1)).GetNormal
            ConLine.StartPoint = DestinationPoint
            ' The neighbour is placed against the original leg direction. Example:
            ' DestinationPoint (5,5), PrevLength 2 and a first leg pointing +X give vertex 1 at
            ' (3,5) and vertex EndVertIndex at (3, its old Y). A leg not codirectional with any
            ' axis matches no case, and only the end moves.
            If DirectionVector.IsCodirectionalTo(Vector3d.YAxis.Negate) Then
                ConLine.SetPointAt(1, New Point2d(DestinationPoint.X, DestinationPoint.Y + PrevLength))
                ConLine.SetPointAt(EndVertIndex, New Point2d(ConLinePoint.X, DestinationPoint.Y + PrevLength))
            ElseIf DirectionVector.IsCodirectionalTo(Vector3d.YAxis) Then
                ConLine.SetPointAt(1, New Point2d(DestinationPoint.X, DestinationPoint.Y - PrevLength))
                ConLine.SetPointAt(EndVertIndex, New Point2d(ConLinePoint.X, DestinationPoint.Y - PrevLength))
            ElseIf DirectionVector.IsCodirectionalTo(Vector3d.XAxis.Negate) Then
                ConLine.SetPointAt(1, New Point2d(DestinationPoint.X + PrevLength, DestinationPoint.Y))
                ConLine.SetPointAt(EndVertIndex, New Point2d(DestinationPoint.X + PrevLength, ConLinePoint.Y))
            ElseIf DirectionVector.IsCodirectionalTo(Vector3d.XAxis) Then
                ConLine.SetPointAt(1, New Point2d(DestinationPoint.X - PrevLength, DestinationPoint.Y))
                ConLine.SetPointAt(EndVertIndex, New Point2d(DestinationPoint.X - PrevLength, ConLinePoint.Y))
            End If
        Else
            ' For the end, the direction runs from the last vertex back to its neighbour, so the
            ' same sign rule applies to vertex NumberOfVertices - 2.
            DirectionVector = ConLine.GetPoint3dAt(ConLine.NumberOfVertices - 1).GetVectorTo(ConLine.GetPoint3dAt(ConLine.NumberOfVertices - 2)).GetNormal
            ConLine.EndPoint = DestinationPoint
            If DirectionVector.IsCodirectionalTo(Vector3d.YAxis.Negate) Then
                ConLine.SetPointAt(ConLine.NumberOfVertices - 2, New Point2d(DestinationPoint.X, DestinationPoint.Y + PrevLength))
                ConLine.SetPointAt(EndVertIndex, New Point2d(ConLinePoint.X, DestinationPoint.Y + PrevLength))
            ElseIf DirectionVector.IsCodirectionalTo(Vector3d.YAxis) Then
                ConLine.SetPointAt(ConLine.NumberOfVertices - 2, New Point2d(DestinationPoint.X, DestinationPoint.Y - PrevLength))
                ConLine.SetPointAt(EndVertIndex, New Point2d(ConLinePoint.X, DestinationPoint.Y - PrevLength))
            ElseIf DirectionVector.IsCodirectionalTo(Vector3d.XAxis.Negate) Then
                ConLine.SetPointAt(ConLine.NumberOfVertices - 2, New Point2d(DestinationPoint.X + PrevLength, DestinationPoint.Y))
                ConLine.SetPointAt(EndVertIndex, New Point2d(DestinationPoint.X + PrevLength, ConLinePoint.Y))
            ElseIf DirectionVector.IsCodirectionalTo(Vector3d.XAxis) Then
                ConLine.SetPointAt(ConLine.NumberOfVertices - 2, New Point2d(DestinationPoint.X - PrevLength, DestinationPoint.Y))
                ConLine.SetPointAt(EndVertIndex, New Point2d(DestinationPoint.X - PrevLength, ConLinePoint.Y))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Routes an end whose extended leg misses ToLine. EndVertIndex is the vertex being moved,
    ''' NewVertIndex is where new vertices go (0 or one past the last), PrvVertIndex is its
    ''' neighbour, and SecSegVertIndex is the far end of the second leg. dirVector runs from the end
    ''' toward the neighbour, and only whether it is parallel to X is used.
    ''' </summary>
    Private Sub ConnectLineToPoint(ByVal ConLine As Polyline, ByVal endSegment As Line, ByVal PointToMove As Point3d, ByVal DestinationPoint As Point3d, ByVal EndVertIndex As Integer, ByVal NewVertIndex As Integer, ByVal PrvVertIndex As Integer, ByVal SecSegVertIndex As Integer)
        Dim dirVector As Vector3d = endSegment.StartPoint.GetVectorTo(endSegment.EndPoint).GetNormal
        ' With two vertices the end slides along its own axis until it lines up with
        ' DestinationPoint, and DestinationPoint is then added as the new end, forming an L.
        ' Example: (0,0)-(10,0) with end (10,0) and destination (15,3) becomes (0,0), (15,0),
        ' (15,3).
        If ConLine.NumberOfVertices = 2 Then
            If dirVector.IsParallelTo(Vector3d.XAxis) Then
                ConLine.SetPointAt(EndVertIndex, New Point2d(DestinationPoint.X, PointToMove.Y))
            Else
                ConLine.SetPointAt(EndVertIndex, New Point2d(PointToMove.X, DestinationPoint.Y))
            End If
            ConLine.AddVertexAt(NewVertIndex, New Point2d(DestinationPoint.X, DestinationPoint.Y), 0, 0, 0)
        Else
            Dim finalDestination As Point3d
            Dim prevLength As Double
            ' The end leg may retract freely; next the code checks whether the second leg, from
            ' PrvVertIndex to SecSegVertIndex, may as well.
            If ConnectionsCollection(ConLine.ObjectId).CanSegmentRetractFreely(finalDestination, prevLength, endSegment) Then
                Dim PrvPoint As Point3d = ConLine.GetPoint3dAt(PrvVertIndex)
                Dim secSegment As New Line(ConLine.GetPoint3dAt(PrvVertIndex), ConLine.GetPoint3dAt(SecSegVertIndex))
                Dim secfinalDestination As Point3d
                Dim secprevLength As Double
                If ConnectionsCollection(ConLine.ObjectId).CanSegmentRetractFreely(secfinalDestination, secprevLength, secSegment) Then
                    ' Both legs are free: the whole end leg shifts across so it passes through
                    ' DestinationPoint. The neighbour keeps its coordinate along the end leg's
                    ' axis, the second leg stretches or shrinks to match, and no vertex is added.
                    If dirVector.IsParallelTo(Vector3d.XAxis) Then
                        ConLine.SetPointAt(PrvVertIndex, New Point2d(PrvPoint.X, DestinationPoint.Y))
                        ConLine.SetPointAt(EndVertIndex, New Point2d(DestinationPoint.X, DestinationPoint.Y))
                    Else
                        ConLine.SetPointAt(PrvVertIndex, New Point2d(DestinationPoint.X, PrvPoint.Y))
                        ConLine.SetPointAt(EndVertIndex, New Point2d(DestinationPoint.X, DestinationPoint.Y))
                    End If
                Else
                    Dim BestInters As Point3d
                    ' The second leg is limited: DestinationPoint is projected onto the second
                    ' leg's line through the neighbour. If the projection is at least as far from
                    ' SecSegVertIndex as secfinalDestination is, the full shift is still taken.
                    ' Otherwise the neighbour stops at secfinalDestination, the end leg is shifted
                    ' to meet it, and DestinationPoint is added as a new end vertex.
                    BestInters = GetProjectedPoint(PrvPoint, DestinationPoint, secSegment.StartPoint.GetVectorTo(secSegment.EndPoint).GetNormal)
                    If secSegment.EndPoint.DistanceTo(BestInters) >= secSegment.EndPoint.DistanceTo(secfinalDestination) Then
                        If dirVector.IsParallelTo(Vector3d.XAxis) Then
                            ConLine.SetPointAt(PrvVertIndex, New Point2d(PrvPoint.X, DestinationPoint.Y))
                            ConLine.SetPointAt(EndVertIndex, New Point2d(DestinationPoint.X, DestinationPoint.Y))
                        Else
                            ConLine.SetPointAt(PrvVertIndex, New Point2d(DestinationPoint.X, PrvPoint.Y))
                            ConLine.SetPointAt(EndVertIndex, New Point2d(DestinationPoint.X, DestinationPoint.Y))
                        End If
                    Else
                        If dirVector.IsParallelTo(Vector3d.XAxis) Then
                            ConLine.SetPointAt(PrvVertIndex, New Point2d(secfinalDestination.X, secfinalDestination.Y))
                            ConLine.SetPointAt(EndVertIndex, New Point2d(DestinationPoint.X, secfinalDestination.Y))
                        Else
                            ConLine.SetPointAt(PrvVertIndex, New Point2d(secfinalDestination.X, secfinalDestination.Y))
                            ConLine.SetPointAt(EndVertIndex, New Point2d(secfinalDestination.X, DestinationPoint.Y))
                        End If
                        ConLine.AddVertexAt(NewVertIndex, New Point2d(DestinationPoint.X, DestinationPoint.Y), 0, 0, 0)
                    End If
                End If
                secSegment.Dispose()
            Else
                Dim BestInters As Point3d
                ' The end leg is not free: BestInters is the point on the end leg's line that
                ' lines up with DestinationPoint. If reaching it moves the end by no more than
                ' prevLength, the end goes there and DestinationPoint is added beyond it as an L.
                If dirVector.IsParallelTo(Vector3d.XAxis) Then
                    BestInters = New Point3d(DestinationPoint.X, PointToMove.Y, 0)
                Else
                    BestInters = New Point3d(PointToMove.X, DestinationPoint.Y, 0)
                End If
                If BestInters.DistanceTo(PointToMove) <= prevLength Then
                    ConLine.SetPointAt(EndVertIndex, New Point2d(BestInters.X, BestInters.Y))
                    ConLine.AddVertexAt(NewVertIndex, New Point2d(DestinationPoint.X, DestinationPoint.Y), 0, 0, 0)
                Else
                    'connect free segment
                    If dirVector.IsParallelTo(Vector3d.XAxis) Then
                        BestInters = New Point3d(PointToMove.X, DestinationPoint.Y, 0)
                    Else
                        BestInters = New Point3d(DestinationPoint.X, PointToMove.Y, 0)
                    End If
                    ' Too far: the existing end vertex stays put and two vertices are added, first
                    ' a perpendicular corner lined up with DestinationPoint, then DestinationPoint
                    ' itself. At the start both insert at 0, so DestinationPoint comes first and
                    ' the corner second; at the end they are appended as corner, then
                    ' DestinationPoint.
                    ConLine.AddVertexAt(NewVertIndex, New Point2d(BestInters.X, BestInters.Y), 0, 0, 0)
                    If NewVertIndex = 0 Then
                        ConLine.AddVertexAt(NewVertIndex, New Point2d(DestinationPoint.X, DestinationPoint.Y), 0, 0, 0)
                    Else
                        ConLine.AddVertexAt(NewVertIndex + 1, New Point2d(DestinationPoint.X, DestinationPoint.Y), 0, 0, 0)
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Orthogonal projection of PointToProject onto the line through OriginPoint along Direction.
    ''' temp is the dot product of Direction with the offset, and the result is OriginPoint plus
    ''' Direction scaled by temp. Direction must be unit length, as the caller's GetNormal makes it;
    ''' a longer vector scales the result by its squared length. Example: origin (0,0,0), Direction
    ''' (1,0,0) and point (3,4,0) give temp 3 and the result (3,0,0).
    ''' </summary>
    Private Function GetProjectedPoint(ByVal OriginPoint As Point3d, ByVal PointToProject As Point3d, ByVal Direction As Vector3d) As Point3d
        Dim temp As Double
        temp = (Direction.X * (PointToProject.X - OriginPoint.X)) + (Direction.Y * (PointToProject.Y - OriginPoint.Y)) + (Direction.Z * (PointToProject.Z - OriginPoint.Z))
        GetProjectedPoint = New Point3d((Direction.X * temp) + OriginPoint.X, (Direction.Y * temp) + OriginPoint.Y, (Direction.Z * temp) + OriginPoint.Z)
    End Function

    ''' <summary>
    ''' Returns the index of the segment that moving the chosen end to NewLocation acts on. The move
    ''' vector is taken from the current end. When it is axis-parallel it is matched directly;
    ''' otherwise its X and Y parts are matched separately and one result is kept. The matched index
    ''' is then shifted by one segment.
    ''' </summary>
    Private Function GetSeg(ByVal ConLine As Polyline, ByVal NewLocation As Point3d, ByVal isStartPoint As Boolean) As Integer
        Dim prjVector, prjVectorX, prjVectorY As Vector3d
        Dim SegmentStartPoint, SegmentEndPt As Point3d
        Dim toleranz As New Tolerance(0.01, 0.01)
        Dim segInMovementDirectionX, segInMovementDirectionY, MovementDirection, MovementSegment As Integer
        segInMovementDirectionX = 0
        segInMovementDirectionY = 0
        If isStartPoint Then
            SegmentStartPoint = ConLine.GetPoint3dAt(0)
            prjVector = SegmentStartPoint.GetVectorTo(NewLocation)
            If prjVector.IsParallelTo(Vector3d.XAxis, toleranz) Or prjVector.IsParallelTo(Vector3d.YAxis, toleranz) Then
                MovementDirection = GetSegInDirectionOfMovement(ConLine, prjVector, toleranz, True)
            Else
                prjVectorX = New Point3d(SegmentStartPoint.X, 0, 0).GetVectorTo(New Point3d(NewLocation.X, 0, 0))
                segInMovementDirectionX = GetSegInDirectionOfMovement(ConLine, prjVectorX, toleranz, True)
                prjVectorY = New Point3d(0, SegmentStartPoint.Y, 0).GetVectorTo(New Point3d(0, NewLocation.Y, 0))
                segInMovementDirectionY = GetSegInDirectionOfMovement(ConLine, prjVectorY, toleranz, True)
                ' GetSegInDirectionOfMovement returns 0 for no match, so keeping the larger index
                ' lets any match beat a miss.
                If segInMovementDirectionX > segInMovementDirectionY Then
                    MovementDirection = segInMovementDirectionX
                Else
                    MovementDirection = segInMovementDirectionY
                End If
            End If
            ' The result steps one segment past the match, except when the match equals the last
            ' vertex index, or when it is 0 on a two-vertex polyline. Example: with 4 vertices, a
            ' match at 1 gives segment 2.
            If MovementDirection = ConLine.NumberOfVertices - 1 Then
                MovementSegment = MovementDirection
            ElseIf MovementDirection = 0 And ConLine.NumberOfVertices = 2 Then
                MovementSegment = MovementDirection
            Else
                MovementSegment = MovementDirection + 1
            End If
        Else
            SegmentEndPt = ConLine.GetPoint3dAt(ConLine.NumberOfVertices - 1)
            prjVector = SegmentEndPt.GetVectorTo(NewLocation)
            If prjVector.IsParallelTo(Vector3d.XAxis) Or prjVector.IsParallelTo(Vector3d.YAxis) Then
                MovementDirection = GetSegInDirectionOfMovement(ConLine, prjVector, toleranz, False)
            Else
                prjVectorX = New Point3d(SegmentEndPt.X, 0, 0).GetVectorTo(New Point3d(NewLocation.X, 0, 0))
                segInMovementDirectionX = GetSegInDirectionOfMovement(ConLine, prjVectorX, toleranz, False)
                prjVectorY = New Point3d(0, SegmentEndPt.Y, 0).GetVectorTo(New Point3d(0, NewLocation.Y, 0))
                segInMovementDirectionY = GetSegInDirectionOfMovement(ConLine, prjVectorY, toleranz, False)
                ' From the end, a match is a vertex index of at least 1 and a miss is 0, so taking
                ' the smaller lets a 0 from either axis decide.
                If segInMovementDirectionX < segInMovementDirectionY Then
                    MovementDirection = segInMovementDirectionX
                Else
                    MovementDirection = segInMovementDirectionY
                End If
            End If
            ' The result steps one back toward the start unless it is already 0. Example: a match
            ' at 3 gives segment 2.
            If MovementDirection = 0 Then
                MovementSegment = MovementDirection
            Else
                MovementSegment = MovementDirection - 1
            End If
        End If
        GetSeg = MovementSegment
    End Function

    ''' <summary>
    ''' Walks the segments from the chosen end inward and returns the first one parallel to
    ''' MovementDirection, as the index of its vertex nearer that end. A segment pointing against
    ''' the movement is returned at once. One pointing with the movement is returned too, except the
    ''' outermost segment, which counts only if CanSegCompress returns True. Returns 0 when nothing
    ''' matches, the same value as a match at the first segment from the start.
    ''' </summary>
    Private Function GetSegInDirectionOfMovement(ByVal ConLine As Polyline, ByVal MovementDirection As Vector3d, ByVal oTol As Tolerance, ByVal isStartPoint As Boolean) As Integer
        Dim VertexBeginPoint, VertexEndPoint As Point3d
        Dim DirectionVector As Vector3d
        If isStartPoint Then
            For i = 0 To ConLine.NumberOfVertices - 2
                VertexBeginPoint = ConLine.GetPoint3dAt(i)
                VertexEndPoint = ConLine.GetPoint3dAt(i + 1)
                DirectionVector = VertexBeginPoint.GetVectorTo(VertexEndPoint).GetNormal
                If DirectionVector.IsParallelTo(MovementDirection, oTol) Then
                    If DirectionVector.IsCodirectionalTo(MovementDirection, oTol) Then
                        If i = 0 Then
                            If CanSegCompress(VertexBeginPoint, VertexEndPoint, oTol, MovementDirection) Then
                                Return i
                            End If
                        Else
                            Return i
                        End If
                    Else
                        Return i
                    End If
                End If
            Next
        Else
            For i = ConLine.NumberOfVertices - 1 To 1 Step -1
                VertexBeginPoint = ConLine.GetPoint3dAt(i)
                VertexEndPoint = ConLine.GetPoint3dAt(i - 1)
                DirectionVector = VertexBeginPoint.GetVectorTo(VertexEndPoint).GetNormal
                If DirectionVector.IsParallelTo(MovementDirection, oTol) Then
                    If DirectionVector.IsCodirectionalTo(MovementDirection, oTol) Then
                        If i = ConLine.NumberOfVertices - 1 Then
                            If CanSegCompress(VertexBeginPoint, VertexEndPoint, oTol, MovementDirection) Then
                                Return i
                            End If
                        Else
                            Return i
                        End If
                    Else
                        Return i
                    End If
                End If
            Next
        End If
        Return 0
    End Function

    ''' <summary>
    ''' Pulls the vertices near the end opposite the moved one back to Clearance from that end. With
    ''' IsStartPoint, PortEndPoint is ConLine.EndPoint and vertices NumberOfVertices - 3 and - 4 are
    ''' adjusted; otherwise PortEndPoint is the start and vertices 2 and 3 are adjusted. ConLine
    ''' needs at least four vertices for these indices.
    ''' </summary>
    Private Sub CompressOtherSymbolPortLine(ByVal stPoint As Point3d, ByVal endPoint As Point3d, ByVal oTol As Tolerance, ByVal ConLine As Polyline, ByVal MovementDirection As Vector3d, ByVal IsStartPoint As Boolean)
        Dim PortEndPoint As Point3d
        Dim CompressPoint, TestPt As Point2d
        If IsStartPoint Then
            PortEndPoint = ConLine.EndPoint
            TestPt = ConLine.GetPoint2dAt(ConLine.NumberOfVertices - 4)
        Else
            PortEndPoint = ConLine.StartPoint
            TestPt = ConLine.GetPoint2dAt(3)
        End If
        CompressPoint = If(IsStartPoint, ConLine.GetPoint2dAt(ConLine.NumberOfVertices - 3), ConLine.GetPoint2dAt(2))
        Dim NewMovementDirection As Vector3d = stPoint.GetVectorTo(endPoint).GetNormal
        ' This applies only when stPoint to endPoint points the same way as MovementDirection.
        ' CompressPoint goes Clearance short of PortEndPoint, against the movement, and TestPt
        ' takes CompressPoint's coordinate on that axis while keeping its other one. Example:
        ' movement +X, PortEndPoint (20,5) and Clearance 2 give CompressPoint (18,5) and TestPt
        ' (18, old Y).
        If NewMovementDirection.IsCodirectionalTo(MovementDirection, oTol) Then 'compress
            If MovementDirection.IsCodirectionalTo(Vector3d.XAxis, oTol) Then
                CompressPoint = New Point2d(PortEndPoint.X - Clearance, PortEndPoint.Y)
                TestPt = New Point2d(CompressPoint.X, TestPt.Y)
            ElseIf MovementDirection.IsCodirectionalTo(Vector3d.XAxis.Negate, oTol) Then
                CompressPoint = New Point2d(PortEndPoint.X + Clearance, PortEndPoint.Y)
                TestPt = New Point2d(CompressPoint.X, TestPt.Y)
            ElseIf MovementDirection.IsCodirectionalTo(Vector3d.YAxis, oTol) Then
                CompressPoint = New Point2d(PortEndPoint.X, PortEndPoint.Y - Clearance)
                TestPt = New Point2d(TestPt.X, CompressPoint.Y)
            ElseIf MovementDirection.IsCodirectionalTo(Vector3d.YAxis.Negate, oTol) Then
                CompressPoint = New Point2d(PortEndPoint.X, PortEndPoint.Y + Clearance)
                TestPt = New Point2d(TestPt.X, CompressPoint.Y)
            End If
        End If
        ' Both points are written back in every case; when the test above failed they hold the
        ' vertices' own values, so nothing changes.
        If IsStartPoint Then
            ConLine.SetPointAt(ConLine.NumberOfVertices - 3, CompressPoint)
            ConLine.SetPointAt(ConLine.NumberOfVertices - 4, TestPt)
        Else
            ConLine.SetPointAt(2, CompressPoint)
            ConLine.SetPointAt(3, TestPt)
        End If
    End Sub

    ''' <summary>
    ''' Returns False only when the segment stPoint to endPoint points the same way as
    ''' MovementDirection along X or Y and its length is no more than the movement's component on
    ''' that axis; every other case returns True. MovementDirection is a displacement, not a unit
    ''' vector, so its length matters. Example: a 5-long segment along +X gives False for movement
    ''' (8,0,0) and True for (3,0,0).
    ''' </summary>
    Private Function CanSegCompress(ByVal stPoint As Point3d, ByVal endPoint As Point3d, ByVal oTol As Tolerance, ByVal MovementDirection As Vector3d) As Boolean
        Dim NewMovementDirection As Vector3d = stPoint.GetVectorTo(endPoint).GetNormal
        If NewMovementDirection.IsCodirectionalTo(MovementDirection, oTol) Then 'compress
            If MovementDirection.IsParallelTo(Vector3d.XAxis, oTol) Then
                If Math.Abs(stPoint.DistanceTo(endPoint)) <= Math.Abs(MovementDirection.X) Then
                    MovementDirection = New Vector3d(MovementDirection.X - stPoint.DistanceTo(endPoint), MovementDirection.Y, MovementDirection.Z)
                    Return False
                End If
            ElseIf MovementDirection.IsParallelTo(Vector3d.YAxis, oTol) Then
                If Math.Abs(stPoint.DistanceTo(endPoint)) <= Math.Abs(MovementDirection.Y) Then
                    MovementDirection = New Vector3d(MovementDirection.X, MovementDirection.Y - stPoint.DistanceTo(endPoint), MovementDirection.Z)
                    Return False
                End If
            End If
        End If
        Return True
    End Function

End Class
